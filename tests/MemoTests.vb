''' <summary>MIS_FormUpdateAcpMemo: a batch's payment memo.</summary>
Public Class MemoTests
    ''' <summary>
    ''' The query names batch 1 by year, number and batch number.
    ''' </summary>
    Private Const PagePath As String = "MIS_FormUpdateAcpMemo.aspx?csmYear=190&csmNo=1&csmBatchNo=1900001"

    Public Sub New()
        Db.Reset()
        ' Payments 1 and 4 begin with the batch memo "Trip" and payment 3 does not, so the save
        ' must handle both cases.
        Db.MakeBatch(1, "batch", "0", 1, 3, 4)
        Db.Rows("UPDATE actPay SET acpBatchMemo='Trip', acpMemo='Trip-Taipei' WHERE acmYear=190 AND acmNo IN (1, 4);
                 UPDATE actPay SET acpBatchMemo='Trip', acpMemo='Taichung' WHERE acmYear=190 AND acmNo=3;
                 UPDATE actMain SET acmBatchMemo='Trip', acmMemo='Trip-Taipei' WHERE acmYear=190")
    End Sub

    <Fact>
    Public Sub Opens_with_batch_number_and_payments_batch_memo()
        Dim objBrowser As Browser = Browser.SignIn()
        objBrowser.Get(PagePath)
        Assert.Contains(">1900001</span>", objBrowser.Html)
        Assert.Equal("Trip", Browser.Attr(Regex.Match(objBrowser.Html, "<input[^>]*TBBatchAcpMemo[^>]*>").Value, "value"))
    End Sub

    <Fact>
    Public Sub Save_replaces_the_old_batch_memo_prefix_and_keeps_other_memos_whole()
        Dim objBrowser As Browser = Browser.SignIn()
        objBrowser.Get(PagePath)
        ' "Trip-Taipei" has its "Trip" prefix replaced and becomes "Expo-Taipei", while "Taichung"
        ' lacks the prefix and gets "Expo" put in front whole. Payment 2, outside the batch, is
        ' untouched.
        objBrowser.Post("TBBatchAcpMemo=Expo", "BtnSave=x")
        Assert.Equal("更新成功。", objBrowser.Alerts())
        Assert.Equal({"1|Expo-Taipei|Expo", "2|memo2|", "3|ExpoTaichung|Expo", "4|Expo-Taipei|Expo"},
                     Db.Rows("SELECT acmNo, acpMemo, acpBatchMemo FROM actPay WHERE acmYear=190 ORDER BY acmNo"))
        ' Only vouchers of kind Other and Trl1 take the memo; voucher 4 is of another kind, voucher 2 is in no batch.
        Assert.Equal({"1|Expo-Taipei|Expo", "2|Trip-Taipei|Trip", "3|Expo-Taipei|Expo", "4|Trip-Taipei|Trip"},
                     Db.Rows("SELECT acmNo, acmMemo, acmBatchMemo FROM actMain WHERE acmYear=190 ORDER BY acmNo"))
    End Sub

    <Fact>
    Public Sub Without_sign_in_sends_to_login()
        ' A new Browser carries no sign-in cookie. HttpClient follows the redirect, so Url ends on
        ' the login page.
        Dim objBrowser As New Browser()
        objBrowser.Get(PagePath)
        Assert.Contains("Login.aspx", objBrowser.Url.AbsolutePath)
    End Sub
End Class
