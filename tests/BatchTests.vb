''' <summary>FrmBatchTrl: the travel batches of the year. Batch 1 (memo alpha, not passed) holds record 1,
''' batch 2 (memo beta, passed) holds record 3; records 2 and 4 are in no batch.</summary>
Public Class BatchTests
    ''' <summary>
    ''' Each test gets a new class instance, so every test starts from the reset data below and has
    ''' its own signed-in session.
    ''' </summary>
    Private ReadOnly objBrowser As Browser

    Public Sub New()
        ' Reset runs first because it recreates the actPay rows that MakeBatch then tags with a
        ' batch number; the other order would lose the tags.
        Db.Reset()
        Db.MakeBatch(1, "alpha", "0", 1)
        Db.MakeBatch(2, "beta", "1", 3)
        objBrowser = Browser.SignIn()
    End Sub

    ''' <summary>Batch numbers in the list, the selected one marked with *.</summary>
    Private Function List() As String
        ' Only the DataGrid1 table is searched, so numbers in other tables never reach the list,
        ' and Singleline lets the lazy match run across lines.
        Dim strHtml As String = Regex.Match(objBrowser.Html, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
        ' Each match runs from a row start to that row's ctl_csmBatchNo cell, and the lookahead
        ' keeps it from crossing a </tr>. Group 2 is the number text, and a row with a cell
        ' reading exactly V gets a * appended, as in "1900012* 1900011".
        Return String.Join(" ", Regex.Matches(strHtml, "<tr((?!</tr>).)*ctl_csmBatchNo[^>]*>([^<]*)", RegexOptions.Singleline).Select(
            Function(m) m.Groups(2).Value & If(Regex.IsMatch(m.Value, "<td[^>]*>V</td>"), "*", "")))
    End Function

    ''' <summary>The select, column header or pager link whose text is given.</summary>
    Private Function Link(ByVal strText As String) As String
        ' The text goes into the pattern unescaped, so it must hold no regex metacharacters; with
        ' no matching link the result is a bare "__EVENTTARGET=".
        Return "__EVENTTARGET=" & Regex.Match(objBrowser.Html, "__doPostBack\(&#39;([^&]*)&#39;[^>]*>" & strText & "</a>").Groups(1).Value
    End Function

    Private Function Field(ByVal strID As String, Optional ByVal strAttr As String = "value") As String
        ' Returns Nothing when either the input or the attribute is absent, which the tests check
        ' with Assert.Null or NotNull on "checked" and "disabled".
        Return Browser.Attr(Regex.Match(objBrowser.Html, "<input[^>]*id=""" & strID & """[^>]*>").Value, strAttr)
    End Function

    Private Function Label(ByVal strID As String) As String
        ' Takes the text after the element's opening tag up to the next tag, or an empty string
        ' when the id is not found.
        Return Regex.Match(objBrowser.Html, "id=""" & strID & """[^>]*>([^<]*)").Groups(1).Value
    End Function

    ''' <summary>編輯明細: the chooser, opened with the page's parameters, scans the barcodes; its OK posts 編輯明細 back.</summary>
    Private Sub ChooseDetails(ParamArray aryCodes() As String)
        ' Visiting the chooser replaces Html and Url, so both are kept here and restored before
        ' the final Post, which must rebuild the batch page's form, not the chooser's.
        Dim strHtml As String = objBrowser.Html, objUrl As Uri = objBrowser.Url
        ' The chooser's query string is the single-quoted part of btnEditDetail's onclick.
        objBrowser.Get("FrmChooseTrlData.aspx?" & Regex.Match(Field("btnEditDetail", "onclick"), "'(.*)'").Groups(1).Value)
        For Each strCode As String In aryCodes
            objBrowser.Post("__EVENTTARGET=TBAcmWordBarCode", "TBAcmWordBarCode=" & strCode)
        Next
        objBrowser.Html = strHtml
        objBrowser.Url = objUrl
        objBrowser.Post("__EVENTTARGET=btnEditDetail")
    End Sub

    Private Function Batch(ByVal intNo As Integer) As String
        ' Gives one pipe-joined line, or Nothing when the batch row is gone; a null pass flag
        ' shows as an empty last field.
        Return Db.Value($"SELECT csmBatchNo || '|' || csmCnt || '|' || csmMoney || '|' || csmMemo || '|' || coalesce(csmPassFlag, '') FROM cashMain2 WHERE csmYear=190 AND csmNo={intNo}")
    End Function

    Private Function Details(ByVal intNo As Integer) As List(Of String)
        ' The last column is the detail's pass flag, empty while null, as the pass tests compare.
        Return Db.Rows($"SELECT csdNo, csmSourKeys, csmOrderFlag, csdMoney, coalesce(csmPassFlag, '') FROM cashDtl2 WHERE csmYear=190 AND csmNo={intNo} ORDER BY csdNo")
    End Function

    Private Function Remittance() As List(Of String)
        ' One line per payee detail, each repeating its header's source code and total.
        Return Db.Rows("SELECT aceDataSourCode, aceMoney, aedPayeeName, aedMoney FROM actPayeeMain JOIN actPayeeDtl USING (aceYear, aceNo) WHERE aceYear=190 ORDER BY aedNo")
    End Function

    <Fact>
    Public Sub List_filters_sorts_pages_and_selects()
        ' Batches 3 to 12 make eleven unpassed batches. At ten rows a page, with the passed batch
        ' 2 not shown, page 1 runs from 1900012 to 1900003 and page 2 holds only 1900001.
        For n As Integer = 3 To 12
            Db.MakeBatch(n, "m" & n, "0")
        Next
        objBrowser.Get("FrmBatchTrl.aspx")
        Assert.Equal("1900012* 1900011 1900010 1900009 1900008 1900007 1900006 1900005 1900004 1900003", List())
        objBrowser.Post(Link("2"))
        Assert.Equal("1900001*", List())
        ' Sorting by memo orders alpha, m10, m11, m12, m3 … m9, so the page-2 row becomes m9,
        ' batch 1900009, and the first row of the page stays selected.
        objBrowser.Post(Link("說明"))
        Assert.Equal("1900009*", List())
        objBrowser.Post(Link("1"))
        ' Pass flag 1 leaves only batch 2. Month 4 then empties the list because every batch here
        ' is of month 3.
        objBrowser.Post("DDLSortPassFlag=1", "__EVENTTARGET=DDLSortPassFlag")
        Assert.Equal("1900002*", List())
        objBrowser.Post("DDLSortMonth=4", "__EVENTTARGET=DDLSortMonth")
        Assert.Equal("", List())
        objBrowser.Post("DDLSortMonth=3", "DDLSortPassFlag=", "__EVENTTARGET=DDLSortMonth")
        ' The selected batch's header, its record's barcode and the ticked pass box (batch 2 is
        ' passed) all come up on the page.
        objBrowser.Post(Link("選"))
        Assert.Equal("1900002", Label("UCCashMain21_LBCsmBatchNo"))
        Assert.Contains("T3-13-3", objBrowser.Html)
        Assert.NotNull(Field("CBAccPassFlag", "checked"))
    End Sub

    <Fact>
    Public Sub Find_moves_the_list_and_its_filters_to_the_batch()
        ' Batch 2 moves to month 7, so finding it must switch the month filter to 7 and the pass
        ' filter to value 1, as the next asserts check.
        Db.Rows("UPDATE cashMain2 SET csmSDate='2101-07-01' WHERE csmYear=190 AND csmNo=2")
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post("__EVENTTARGET=TBSearchSql", "TBSearchSql=1900002")
        Assert.Equal("1900002*", List())
        Assert.Contains("<option selected=""selected"" value=""7"">", objBrowser.Html)
        Assert.Contains("<option selected=""selected"" value=""1"">已核撥", objBrowser.Html)
        objBrowser.Post("__EVENTTARGET=TBSearchSql", "TBSearchSql=1909999")
        Assert.Equal("找不到該筆資料。", objBrowser.Alerts())
    End Sub

    <Fact>
    Public Sub Query_lists_batches_of_every_month_and_pass_state_by_memo()
        ' The memo fragment finds batch 2 although both its month and its pass state lie outside
        ' the default filters.
        Db.Rows("UPDATE cashMain2 SET csmSDate='2101-07-01' WHERE csmYear=190 AND csmNo=2")
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post("ctl_WhereSql=bet", "BtnSearch=x")
        Assert.Equal("1900002*", List())
    End Sub

    <Fact>
    Public Sub Add_saves_the_batch_its_details_tags_and_remittance()
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post("BtnAdd=x")
        ' The new number follows the highest existing one, 1900002.
        Assert.Equal("1900003", Label("UCCashMain21_LBCsmBatchNo"))
        ChooseDetails("T2-12-2", "T4-14-4")
        ' Records 2 and 4 carry 200 and 400, so the count is 2 and the money 600.
        Assert.Equal("2|600", Label("UCCashMain21_LBCsmCnt") & "|" & Label("UCCashMain21_LBCsmMoney"))
        objBrowser.Post("UCCashMain21$TBCsmMemo=gamma", "BtnSave=x")
        Assert.Equal("1900003|2|600.00|gamma|0", Batch(3))
        Assert.Equal({"1|" & Db.Key(2) & "|1|200.00|", "2|" & Db.Key(4) & "|2|400.00|"}, Details(3))
        ' Each tagged payment's FK_DetailNo equals the csdNo of its detail row.
        Assert.Equal({"2|1900003|1", "4|1900003|2"}, Db.Rows("SELECT P.acmNo, acpGroupNo, FK_DetailNo FROM actPay P JOIN actPayVisa V USING (acmYear, acmNo) WHERE acmYear=190 AND acpGroupNo='1900003' ORDER BY 1"))
        ' One remittance header with the batch total, and one detail per traveller.
        Assert.Equal({"190:3|600.00|Amy|200.00", "190:3|600.00|Cat|400.00"}, Remittance())
        Assert.Equal("1900003* 1900001", List())
    End Sub

    <Fact>
    Public Sub Edit_saves_the_chosen_set_and_sums_the_remittance_by_traveller()
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post("BtnEdit=x")
        ' The chooser adds record 2 to batch 1's record 1. Both have the same traveller, so the
        ' remittance folds 100 + 200 into one 300 line.
        ChooseDetails("T2-12-2")
        objBrowser.Post("BtnSave=x")
        Assert.Equal("1900001|2|300.00|alpha|0", Batch(1))
        Assert.Equal({"190:1|300.00|Amy|300.00"}, Remittance())
        ' Month 4 empties the list, so Edit has no selected row and only alerts.
        objBrowser.Post("DDLSortMonth=4", "__EVENTTARGET=DDLSortMonth")
        objBrowser.Post("BtnEdit=x")
        Assert.Equal("請點選一筆資料。", objBrowser.Alerts())
        ' A batch saved from the second page of a sorted list comes up selected on its own page.
        For n As Integer = 3 To 12
            Db.MakeBatch(n, "m" & n, "0")
        Next
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post(Link("說明"))
        objBrowser.Post(Link("2"))
        objBrowser.Post("BtnEdit=x")
        objBrowser.Post("BtnSave=x")
        ' After the save the list is back in number order, descending, and 1900009 is fourth on
        ' page 1.
        Assert.StartsWith("1900012 1900011 1900010 1900009*", List())
    End Sub

    <Fact>
    Public Sub Delete_removes_header_details_and_remittance()
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post("BtnEdit=x")
        ' An edit saved with no changes still writes batch 1's remittance, which the delete must
        ' then remove.
        objBrowser.Post("BtnSave=x")
        Assert.Single(Remittance())
        objBrowser.Post("BtnDelete=x")
        Assert.Null(Batch(1))
        Assert.Empty(Details(1))
        Assert.Empty(Remittance())
        ' After the delete the list is empty: batch 2 is passed and filtered out.
        Assert.Equal("", List())
        ' A second delete has nothing selected and only alerts.
        objBrowser.Post("BtnDelete=x")
        Assert.Equal("無資料可刪除", objBrowser.Alerts())
    End Sub

    <Fact>
    Public Sub Cancel_leaves_adding_with_nothing_saved()
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post("BtnAdd=x")
        ChooseDetails("T2-12-2")
        objBrowser.Post("BtnCancel=x")
        Assert.Null(Batch(3))
        Assert.Equal("1900001", Label("UCCashMain21_LBCsmBatchNo"))
        ' Cancel returns to batch 1 and enables Add again.
        Assert.Null(Field("BtnAdd", "disabled"))
    End Sub

    <Fact>
    Public Sub Pass_of_the_whole_batch_and_back()
        Db.MakeBatch(3, "gamma", "0", 2, 4)
        objBrowser.Get("FrmBatchTrl.aspx?mod=2")
        ' The pass date is sent in the site's year/month/day form of the test year, and the stored
        ' pass user is the signed-in tester.
        objBrowser.Post("__EVENTTARGET=CBAccPassFlag", "CBAccPassFlag=on", "ctl_csmPassDate=190/03/25")
        Assert.Equal("1900003|2|600.00|gamma|1", Batch(3))
        Assert.Equal("2101-03-25|tester", Db.Value("SELECT to_char(csmPassDate, 'YYYY-MM-DD') || '|' || csmPassUser FROM cashMain2 WHERE csmYear=190 AND csmNo=3"))
        Assert.Equal({"1", "1"}, Details(3).Select(Function(r) r.Split("|"c)(4)))
        ' Leaving the checkbox out mimics an unticked box in a real form; header and details both
        ' fall back to 0.
        objBrowser.Post("__EVENTTARGET=CBAccPassFlag", "-CBAccPassFlag")
        Assert.Equal("1900003|2|600.00|gamma|0", Batch(3))
        Assert.Equal({"0", "0"}, Details(3).Select(Function(r) r.Split("|"c)(4)))
    End Sub

    <Fact>
    Public Sub Detail_pass_passes_only_the_ticked_rows_and_the_header()
        Db.MakeBatch(3, "gamma", "0", 2, 4)
        objBrowser.Get("FrmBatchTrl.aspx?mod=2")
        objBrowser.Post("btnDetailPass=x")
        ' Index 1 is the second row's tick box, so only record 4's detail is passed and record 2's
        ' stays null.
        Dim strTick As String = Browser.Attr(Regex.Matches(objBrowser.Html, "<input[^>]*CBdgSelect[^>]*>")(1).Value, "name")
        objBrowser.Post(strTick & "=on", "BtnSave=x")
        Assert.Equal({"", "1"}, Details(3).Select(Function(r) r.Split("|"c)(4)))
        Assert.Equal("1900003|2|600.00|gamma|1", Batch(3))
        ' Saving after a detail pass leaves that mode: the next batch added is saved.
        objBrowser.Post("BtnAdd=x")
        objBrowser.Post("BtnSave=x")
        Assert.NotNull(Batch(4))
    End Sub

    <Fact>
    Public Sub Reload_rebuilds_the_details_from_the_tagged_payments()
        ' Tagging record 2's payment with batch 1's number is the only change, so the reload must
        ' rebuild 1 and 2 from the tags: 100 + 200 = 300.
        Db.Rows("UPDATE actPay SET acpGroupNo='1900001' WHERE acmYear=190 AND acmNo=2")
        objBrowser.Get("FrmBatchTrl.aspx")
        objBrowser.Post("btnReLoad=x")
        Assert.Equal({"1|" & Db.Key(1) & "|1|100.00|", "2|" & Db.Key(2) & "|2|200.00|"}, Details(1))
        Assert.Equal("1900001|2|300.00|alpha|0", Batch(1))
    End Sub

    <Fact>
    Public Sub Print_opens_the_report_menu_for_the_selected_batch()
        objBrowser.Get("FrmBatchTrl.aspx")
        ' The report menu's query string is the quoted part of BtnPrint's onclick. Batch 1 is the
        ' selected row because batch 2 is filtered out.
        objBrowser.Get("ReportMenu.aspx?" & Regex.Match(Field("BtnPrint", "onclick"), "'(.*)'").Groups(1).Value)
        Assert.Contains(">1900001</span>", objBrowser.Html)
    End Sub
End Class
