''' <summary>FrmChooseTrlData: choosing the travel records of batch 1. Record 1 is in batch 1, record 3 in
''' batch 2, records 2 and 4 in no batch.</summary>
Public Class ChooseTests
    Private ReadOnly objBrowser As Browser

    Public Sub New()
        Db.Reset()
        Db.MakeBatch(1, "one", "0", 1)
        Db.MakeBatch(2, "two", "0", 3)
        objBrowser = Browser.SignIn()
        ' Each test opens the chooser for batch 1 with a new SessionID value, so no two tests
        ' share one.
        objBrowser.Get("FrmChooseTrlData.aspx?csmYear=190&csmNo=1&SessionID=" & Guid.NewGuid().ToString())
    End Sub

    ''' <summary>Barcodes of a grid's rows with their csdNo and csmOrderFlag: "T1-11-1#1#1".</summary>
    Private Function Grid(ByVal strGrid As String) As String
        ' Skip(1) drops the header row.
        Dim strHtml As String = Regex.Match(objBrowser.Html, "<table[^>]*id=""" & strGrid & """.*?</table>", RegexOptions.Singleline).Value
        ' The barcode is the text from the ctl_AcmWordNum span to the ctl_acpPayNo span with its
        ' tags stripped. Candidate rows have no numbers, which gives "T2-12-2##".
        Return String.Join(" ", Regex.Matches(strHtml, "<tr.*?</tr>", RegexOptions.Singleline).Skip(1).Select(
            Function(r) Regex.Replace(Regex.Match(r.Value, "<span[^>]*ctl_AcmWordNum.*?ctl_acpPayNo[^>]*>[^<]*").Value, "<[^>]*>", "") _
                & "#" & Regex.Match(r.Value, "ctl_CsdNo[^>]*>([^<]*)").Groups(1).Value _
                & "#" & Browser.Attr(Regex.Match(r.Value, "<input[^>]*ctl_csmOrderFlag[^>]*>").Value, "value")))
    End Function

    ''' <summary>Ticks the row of the barcode in the grid.</summary>
    Private Function Tick(ByVal strGrid As String, ByVal strCode As String) As String
        ' The page splits a barcode over spans, so each "-" becomes a pattern that crosses a span
        ' boundary, and the lookahead keeps the match inside one row.
        Dim strRow As String = Regex.Match(objBrowser.Html, "<tr((?!</tr>).)*" & strCode.Replace("-", "</span>-<span[^>]*>"), RegexOptions.Singleline).Value
        ' The result is the tick box name in the given grid, ready to post as ticked.
        Return Browser.Attr(Regex.Match(strRow, "<input[^>]*" & strGrid & "[^>]*CBdgSelect[^>]*>").Value, "name") & "=on"
    End Function

    Private Sub Scan(ByVal strCode As String)
        objBrowser.Post("__EVENTTARGET=TBAcmWordBarCode", "TBAcmWordBarCode=" & strCode)
    End Sub

    <Fact>
    Public Sub Opens_with_the_batch_chosen_set()
        Assert.Equal("T1-11-1#1#1", Grid("DataGrid2"))
    End Sub

    <Fact>
    Public Sub Scan_adds_the_record_once_with_the_next_numbers()
        ' The second scan of the same code is ignored. The new row gets csdNo and order flag 2 and
        ' is listed first.
        Scan("T2-12-2")
        Scan("T2-12-2")
        Assert.Equal("T2-12-2#2#2 T1-11-1#1#1", Grid("DataGrid2"))
    End Sub

    <Fact>
    Public Sub Scan_rejects_short_unknown_and_other_batch_codes()
        ' A code with two parts is badly formed. Record 9 does not exist, and record 3 is rejected
        ' with the same not-found alert because it belongs to batch 2.
        Scan("T2-12")
        Assert.Contains("格式不正確", objBrowser.Alerts())
        Scan("T9-99-9")
        Assert.Contains("找不到編號為", objBrowser.Alerts())
        Scan("T3-13-3")
        Assert.Contains("找不到編號為", objBrowser.Alerts())
        Assert.Equal("T1-11-1#1#1", Grid("DataGrid2"))
    End Sub

    <Fact>
    Public Sub Filter_finds_free_candidates_by_each_field()
        ' The free candidates are records 2 and 4: record 1 is already chosen and record 3 belongs
        ' to batch 2. Every filter value below matches record 2 alone and is cleared again before
        ' the next.
        objBrowser.Post("__EVENTTARGET=RBSearch", "SearchMode=RBSearch")
        objBrowser.Post("BtnFilter=x")
        Assert.Equal("T2-12-2## T4-14-4##", Grid("DataGrid1"))
        For Each strField As String In {"DDLWorkDep=D2", "DDLBgtDep=D2", "TBAcmWorkUserNo=U2", "TBacmWordNum=T2", "DDLPlan=190:P2", "DDLOul=190:O2"}
            objBrowser.Post(strField, "BtnFilter=x")
            Assert.Equal("T2-12-2##", Grid("DataGrid1"))
            objBrowser.Post(strField.Split("="c)(0) & "=", "BtnFilter=x")
        Next
    End Sub

    <Fact>
    Public Sub Rows_move_between_the_grids()
        objBrowser.Post("__EVENTTARGET=RBSearch", "SearchMode=RBSearch")
        objBrowser.Post("BtnFilter=x")
        ' A moved row takes the next numbers, 2. Removing record 1 leaves record 4 at 2 without
        ' renumbering, and SelectedAll gives record 2 the number 3.
        objBrowser.Post(Tick("DataGrid1", "T4-14-4"), "Selected=x")
        Assert.Equal("T4-14-4#2#2 T1-11-1#1#1", Grid("DataGrid2"))
        Assert.Equal("T2-12-2##", Grid("DataGrid1"))
        objBrowser.Post(Tick("DataGrid2", "T1-11-1"), "Remove=x")
        Assert.Equal("T4-14-4#2#2", Grid("DataGrid2"))
        objBrowser.Post("SelectedAll=x")
        Assert.Equal("T2-12-2#3#3 T4-14-4#2#2 T1-11-1#1#1", Grid("DataGrid2"))
        objBrowser.Post("ReMoveAll=x")
        Assert.Equal("", Grid("DataGrid2"))
        ' Once the grid is empty, a scan starts numbering again at 1.
        objBrowser.Post("__EVENTTARGET=RBBarCode", "SearchMode=RBBarCode")
        Scan("T4-14-4")
        Assert.Equal("T4-14-4#1#1", Grid("DataGrid2"))
    End Sub
End Class
