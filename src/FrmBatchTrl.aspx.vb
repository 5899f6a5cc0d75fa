Imports System.Web.UI.WebControls
Imports MyCoreTools

Partial Public Class FrmBatchTrl 
    
    Inherits MyCoreTools.MyBasePage

    ''' <summary>
    ''' Set by BindGrid1Data and MoveToCurrentData after they assign a DataSource. PreRender then
    ''' calls DataBind once and clears the flag, so several rebind requests in one postback produce
    ''' a single bind.
    ''' </summary>
    Dim BindFlag As Boolean = False
    ''' <summary>
    ''' Reloaded from the session default year on every Page_Load. It is the year used for every
    ''' grid query, save, delete and pass update on this page.
    ''' </summary>
    Private intDefYear As Integer
    ''' <summary>
    ''' Page_Load points these aliases at the two user controls before any control event handler
    ''' runs. Every other method reaches the main and detail controls only through these fields.
    ''' </summary>
    Dim objUCCashMain2 As UC.UCCashMain2
    Dim objUCCashDtl2 As UC.UCCashDtl2
    ''' <summary>
    ''' A plain field, so it starts empty on every request. BtnSave_Click sets it to the saved batch
    ''' number, and LoadGrid1Data then adds an Or clause on that batch when it rebinds later in the
    ''' same postback.
    ''' </summary>
    Dim strLoadMe As String = ""
    ''' <summary>
    ''' Set by BtnSave_Click to the csmNo just saved. PreRender uses it to move the grid to that row
    ''' and then resets it to 0, so the jump happens once.
    ''' </summary>
    Dim intAddCsmNo As Integer

    ''' <summary>
    ''' Sets base-page flags during Init, before any Load or event code runs.
    ''' </summary>
    Private Sub FrmBatchTrl_Init(sender As Object, e As EventArgs) Handles Me.Init
        Me.CheckAuthentication = True               '登入之後才可以執行
        Me.CheckSession = True                      'session有值時才能執行
        Me.AddMetaNoCache = True
    End Sub

    Private Sub FrmBatchTrl_InitComplete(sender As Object, e As EventArgs) Handles Me.InitComplete

    End Sub

    ''' <summary>
    ''' On the first request this attaches client-side confirm dialogs, sets the default filters and
    ''' queues the first grid bind. SetAllCtrlVariable runs on every request, so the user controls
    ''' get their key and PageAction before any button handler reads them.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        intDefYear = MySessionTools.SessionManager.Default_Year
        objUCCashMain2 = UCCashMain21
        objUCCashDtl2 = UCCashDtl21
        If IsPostBack Then

        Else
            ' Two confirm prompts in a row: returning false from either one stops the postback.
            BtnDelete.Attributes.Add("onclick", "if(confirm('是否確定刪除本筆資料?')) return confirm('確定要永久刪除本筆資料?'); else return false;")
            btnReLoad.Attributes.Add("onclick", "if(confirm('是否要更新本批號的差取清單內容?')) return confirm('確定要更新本批清單?'); else return false;")
            btnEditDetail.Attributes.Add("onclick", "fnCallEditDtlPage();")
            ' Calls the client-side DisableAfterSubmit first, then posts back explicitly through
            ' the reference that GetPostBackEventReference builds for BtnSave.
            BtnSave.Attributes.Add("onclick", "DisableAfterSubmit();" & GetPostBackEventReference(BtnSave) & ";")
            ' Uses the session month as an index, not a value, so it relies on the order of the
            ' items in the month list.
            DDLSortMonth.SelectedIndex = MySessionTools.SessionManager.Default_Month
            DDLSortPassFlag.SelectedIndex = 1
            BindGrid1Data()
            BtnSaveStatus()
        End If
        SetAllCtrlVariable()
    End Sub

    ''' <summary>
    ''' Runs after all control events. It chooses the selected grid row and reloads the pass fields
    ''' according to the PageAction the handlers left behind, then pushes the resulting key into the
    ''' user controls.
    ''' </summary>
    Private Sub FrmBatchTrl_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        If BindFlag Then
            DataGrid1.DataBind()
            BindFlag = False
        End If

        Dim intCsmYear As Integer, intCsmNo As Integer
        ' A search rebinds with the current filters. ClearGrid1Index left SelectedIndex at -1, and
        ' CheckGrid1IndexValide inside GetGridPKVal turns it into 0, so the first row is marked
        ' and loaded.
        If PageAction = EnumFun.PageAction.btnSearch Then
            BindGrid1Data()
            PageAction = EnumFun.PageAction.None
            DataGrid1.DataBind()
            If DataGrid1.Items.Count > 0 Then
                GetGridPKVal(intCsmYear, intCsmNo)
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V"
                GetCurrentData(intCsmYear, intCsmNo)
            Else
            End If
            BtnSaveStatus()
        ElseIf PageAction = EnumFun.PageAction.btnDetailPass Then
            If DataGrid1.Items.Count > 0 Then
                GetGridPKVal(intCsmYear, intCsmNo)
                GetCurrentData(intCsmYear, intCsmNo)
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V" '紀錄該筆資料
            Else
                TxtClear()
                CBAccPassFlag.Enabled = False
            End If

        ElseIf PageAction <> EnumFun.PageAction.WithIn _
               AndAlso PageAction <> EnumFun.PageAction.Edit Then '不置中
            If DataGrid1.Items.Count > 0 Then
                '新增
                If intAddCsmNo > 0 Then
                    ' The BindFlag check at the top of this method has already run, so the
                    ' DataSource and page set by MoveToCurrentData are bound explicitly on the
                    ' next line.
                    MoveToCurrentData(intAddCsmNo)
                    DataGrid1.DataBind()
                    intAddCsmNo = 0
                Else
                    GetGridPKVal(intCsmYear, intCsmNo)
                    GetCurrentData(intCsmYear, intCsmNo)
                End If
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V" '紀錄該筆資料
            Else
                TxtClear()
                CBAccPassFlag.Enabled = False
            End If
            PageAction = EnumFun.PageAction.None
            BtnSaveStatus()
        Else
            If DataGrid1.Items.Count > 0 Then
                CheckGrid1IndexValide()
                DataGrid1.Items(DataGrid1.SelectedIndex).Cells(0).Text = "V" '紀錄該筆資料
            Else
            End If
        End If
        ' A second call after the handlers have run, so the user controls receive the key of the
        ' row selected above and any Add or Modify set during this postback.
        SetAllCtrlVariable()
    End Sub

    ''' <summary>
    ''' Adjusts button states after PreRender. Blocks later in this method overwrite earlier ones
    ''' for the same buttons.
    ''' </summary>
    Private Sub FrmBatchTrl_PreRenderComplete(sender As Object, e As EventArgs) Handles Me.PreRenderComplete


        If PageAction <> EnumFun.PageAction.WithIn _
        AndAlso PageAction <> EnumFun.PageAction.Edit Then
            ' When mode is not "2", a record whose pass checkbox is ticked cannot be edited,
            ' deleted or reloaded.
            If objParamBox.Item("mod") <> "2" Then

                If CBAccPassFlag.Checked Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                    btnReLoad.Enabled = False
                Else
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                End If
            End If
        End If

        ' Builds the query-string tail passed to the client functions. For example, csmYear 5 and
        ' csmNo 12 give "&csmYear=5&csmNo=12&SessionID=<guid>&csmBatchNo=<batch>".
        Dim strEditDtlUrl As String, intDtlCsmYear As Integer, intDtlCsmNo As Integer
        intDtlCsmYear = objUCCashMain2.csmYear
        intDtlCsmNo = objUCCashMain2.csmNo
        strEditDtlUrl = "&csmYear=" & intDtlCsmYear & "&csmNo=" & intDtlCsmNo & "&SessionID=" & TBSessionID.Value _
            & "&csmBatchNo=" & objUCCashMain2.csmBatchNo
        ' Re-registered on every request with the current keys, replacing the parameterless
        ' handler added in Page_Load.
        btnEditDetail.Attributes.Add("onclick", "fnCallEditDtlPage('" & strEditDtlUrl & "');")
        BtnPrint.Attributes.Add("onclick", "fnCallReportMenu('" & strEditDtlUrl & "');")

        ' In detail-pass mode the button states set by btnDetailPass_Click are left untouched.
        If PageAction = EnumFun.PageAction.btnDetailPass Then
        Else
            If PageAction <> EnumFun.PageAction.WithIn _
            AndAlso PageAction <> EnumFun.PageAction.Edit Then
                ' A csmNo of 0 or less means no record is loaded. Because this block runs after
                ' the pass-flag block, its settings replace that block's settings for BtnEdit and
                ' BtnDelete.
                If objUCCashMain2.csmNo <= 0 Then
                    BtnEdit.Enabled = False
                    BtnDelete.Enabled = False
                    BtnPrint.Disabled = True
                Else
                    BtnEdit.Enabled = True
                    BtnDelete.Enabled = True
                    BtnPrint.Disabled = False
                End If
            End If
        End If


    End Sub

    '取得Grid1 的PK
    Private Sub GetGridPKVal(ByRef parCsmYear As Integer, ByRef parCsmNo As Integer)
        ' Both keys stay 0 when the grid has no rows.
        parCsmYear = 0 : parCsmNo = 0
        CheckGrid1IndexValide()
        If DataGrid1.Items.Count > 0 Then
            ' Reads the key from the control named ctl_csmYear inside the selected row, after the
            ' index has been clamped into range.
            parCsmYear = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "ctl_csmYear")
            parCsmNo = MyWebTools.ObjCtrlTool.GetCtrlVal(DataGrid1.Items(DataGrid1.SelectedIndex), "ctl_csmNo")
        End If
    End Sub
    ''' <summary>
    ''' Chooses the key by PageAction. Add uses csmNo 0, WithIn and Edit keep the main control's own
    ''' csmNo, and anything else takes the selected grid row. It then maps Add to WithIn and Modify
    ''' to Edit, so AddData and EditData run only on the postback of the button click.
    ''' </summary>
    Private Sub SetAllCtrlVariable() '這裡設definYear和CsmNo,因為要顯示的關係
        Dim intCsmYear As Integer = 0, intCsmNo As Integer = 0
        '取得PK值
        If PageAction = EnumFun.PageAction.Add Then
            intCsmYear = MySessionTools.SessionManager.Default_Year
            intCsmNo = 0
        ElseIf PageAction = EnumFun.PageAction.WithIn _
               OrElse PageAction = EnumFun.PageAction.Edit Then
            intCsmYear = MySessionTools.SessionManager.Default_Year
            intCsmNo = objUCCashMain2.csmNo
        Else
            '差旅整批
            GetGridPKVal(intCsmYear, intCsmNo)
        End If
        '差旅整批 Main設定
        With objUCCashMain2
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            .csmYear = intDefYear
            .csmNo = intCsmNo
            If PageAction = EnumFun.PageAction.Add Then
                .AddData()
            ElseIf PageAction = EnumFun.PageAction.Modify Then
                .EditData()
            End If
        End With
        '差旅整批 明細表Dtl設定
        With objUCCashDtl2
            .PageParamsBox = objParamBox
            .PageAction = PageAction
            ' Set after the main control has received its csmNo, so this order must be kept.
            .csmNo = objUCCashMain2.csmNo
            ' The GUID in TBSessionID names the Session slot that btnEditDetail_Click reads the
            ' detail table from.
            .SessionID = TBSessionID.Value
            If PageAction = EnumFun.PageAction.Add Then
                .AddData()
            ElseIf PageAction = EnumFun.PageAction.Modify Then
                .EditData()
            End If
        End With

        If PageAction = EnumFun.PageAction.Add Then
            PageAction = EnumFun.PageAction.WithIn
        ElseIf PageAction = EnumFun.PageAction.Modify Then
            PageAction = EnumFun.PageAction.Edit
        End If

    End Sub

    ''' <summary>
    ''' Passes the key to LoadPassData, which fills the pass checkbox, the pass date and the
    ''' tooltip.
    ''' </summary>
    Private Sub GetCurrentData(Optional ByVal parCsmYear As Integer = -1 _
         , Optional ByVal parCsmNo As Integer = 0 _
         , Optional ByVal parCsmBatchNo As String = Nothing _
         , Optional ByVal parWhereTxt As String = Nothing _
         , Optional ByVal parOrderTxt As String = Nothing _
        )
        LoadPassData(parCsmYear, parCsmNo, parCsmBatchNo)

    End Sub
    '將查詢值移至  parCsmNo or parCsmBatchNo=parCsmBatchNo 該筆資料
    Private Sub MoveToCurrentData(Optional ByVal parCsmNo As Integer = -1 _
         , Optional ByVal parCsmBatchNo As String = Nothing _
         , Optional ByVal parWhereTxt As String = Nothing _
         , Optional ByVal parOrderTxt As String = Nothing _
        )
        ' Loads the whole filtered list, sorts its DefaultView by csmNo or batch number descending
        ' and uses Find to get the row's position. That position becomes a page and a row: with
        ' PageSize 10, position 23 gives page 2, row 3.
        Dim dt As DataTable, i As Integer = -1
        dt = LoadGrid1Data(, , , parWhereTxt, parOrderTxt)
        If dt.Rows.Count > 0 Then
            If parCsmNo > 0 Then
                dt.DefaultView.Sort = "csmNo Desc"
                i = dt.DefaultView.Find(parCsmNo)
            ElseIf parCsmBatchNo <> Nothing Then
                dt.DefaultView.Sort = " csmBatchNo Desc "
                i = dt.DefaultView.Find(parCsmBatchNo)
            End If
        End If
        ' i stays -1 when the list is empty, no key was given, or the key is not in the filtered
        ' list.
        If i > -1 Then
            With DataGrid1
                ' Binding a DataTable uses its DefaultView, so the grid shows rows in the same
                ' order that Find used.
                .DataSource = dt
                .SelectedIndex = i Mod (DataGrid1.PageSize)
                .CurrentPageIndex = i \ (DataGrid1.PageSize)
                BindFlag = True
            End With
        Else
            MyWebTools.WebMsgBox.Show("來源資料被過濾，無法移到該筆資料。")
        End If


    End Sub
    '尋找批號 
    Protected Sub TBSearchSql_TextChanged(sender As Object, e As EventArgs) Handles TBSearchSql.TextChanged
        ' Looks up the batch's month and pass flag, sets both filter lists to match and clears the
        ' memo filter. This keeps the batch inside the filtered list before MoveToCurrentData
        ' searches for it.
        If Trim(TBSearchSql.Text) <> "" Then
            Dim dt As DataTable, strWhereTxt As String = ""
            Dim strSelectTxt As String = ""
            Dim objParam As New MyDBTools.DBBaseTool.ParameterCollection
            strSelectTxt = " Select Month(csmSDate) As csmMonth, csmPassFlag "
            strWhereTxt += " And csmBatchNo=@parCsmBatchNo "
            objParam.Add(DB.TrlBatch.DAT.DataModule.cashMain2.TableDBParameter.csmBatchNo(Trim(TBSearchSql.Text)))
            dt = DB.TrlBatch.DAT.DAL.CashMain2.GetSelectDT(intDefYear, 0, strSelectTxt, strWhereTxt, , objParam)
            If dt.Rows.Count > 0 Then
                ctl_WhereSql.Value = ""
                DDLSortMonth.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortMonth.Items, dt.Rows(0).Item("csmMonth"))
                ' Appending "" before Val turns a DBNull flag into 0.
                DDLSortPassFlag.SelectedIndex = ToolsFun.WebDDListFun.FindIdx(DDLSortPassFlag.Items, Val(dt.Rows(0).Item("csmPassFlag") & ""))
                MoveToCurrentData(, TBSearchSql.Text)
            Else
                MyWebTools.WebMsgBox.Show("找不到該筆資料。")
            End If

        End If
        ' Always puts the prompt text back into the box, whether or not the search succeeded.
        TBSearchSql.Text = "尋找批號"
    End Sub

    '讀取明細表決定是否核撥 將資料FillUI 可自行替換連線
    Private Sub LoadPassData(Optional ByVal parCsmYear As Integer = -1 _
            , Optional ByVal parCsmNo As Integer = 0 _
            , Optional ByVal parCsmBatchNo As String = Nothing _
            )
        ' When no row matches, the pass controls keep their earlier values; this method clears
        ' nothing.
        Dim dt As DataTable
        Dim intCsmYear As Integer, intCsmNo As Integer
        intCsmYear = parCsmYear
        If parCsmNo = 0 Then
            intCsmNo = -1
        Else
            intCsmNo = parCsmNo
        End If
        dt = DB.TrlBatch.DAT.DAL.CashMain2.GetSelectDT(intCsmYear, intCsmNo)  '設參數值所以資料基本上只會有一筆
        If dt.Rows.Count > 0 Then
            ' Writes to the controls by name. The date is converted for display, the flag is
            ' turned into a Boolean, and the tooltip is built as "pass time│user".
            MyWebTools.ObjCtrlTool.SetCtrlVal("ctl_csmPassDate", MyExtensionsTools.ExtenDate.ToMyChineseDate(dt.Rows(0).Item("csmPassDate").ToString))
            MyWebTools.ObjCtrlTool.SetCtrlVal("CBAccPassFlag", MyExtensionsTools.ExtenBoolean.ToMyBoolean(dt.Rows(0).Item("csmPassFlag").ToString))
            MyWebTools.ObjCtrlTool.SetCtrlToolTip("CBAccPassFlag", dt.Rows(0).Item("csmPassDTime") & "│" _
                                                  & dt.Rows(0).Item("csmPassUser"))

        End If
    End Sub

    ''' <summary>
    ''' Only assigns the DataSource and sets BindFlag; the actual DataBind happens in PreRender.
    ''' </summary>
    Private Sub BindGrid1Data() '綁定資料
        Dim dt As DataTable
        dt = LoadGrid1Data()
        DataGrid1.DataSource = dt
        BindFlag = True
    End Sub

    ''' <summary>
    ''' Builds the grid query from the batch number, pass-flag, month and memo filters. Only an
    ''' ordering that exactly matches a sortable column plus " ASC" or " DESC" is taken from
    ''' ctl_OrderSql; anything else falls back to csmBatchNo Desc.
    ''' </summary>
    Private Function LoadGrid1Data(Optional ByVal parCsmNo As Integer = 0 _
                                   , Optional ByVal parCsmBatchNo As String = Nothing _
                                   , Optional ByVal parSelectTxt As String = Nothing _
                                   , Optional ByVal parWhereTxt As String = Nothing _
                                   , Optional ByVal parOrderTxt As String = Nothing _
                                   ) As DataTable
        Dim dt As DataTable
        Dim strSelectTxt As String
        strSelectTxt =
            " Select 
       csmYear, csmNo, csmSDate, csmEDate
       , csmMemo, csmCnt, csmMoney 
       , csmBatchNo, csmKind, csmPassDate 
       , csmPassDTime, csmPassFlag 
       , csmPassMemo, csmPassUser 
       , MONTH(csmSDate) AS csmMonth 
"

        Dim strWhereTxt As String = ""
        Dim objParam As New MyDBTools.DBBaseTool.ParameterCollection
        If parCsmBatchNo <> Nothing Then
            strWhereTxt += " And csmBatchNo=@parCsmBatchNo "
            objParam.Add(DB.TrlBatch.DAT.DataModule.cashMain2.TableDBParameter.csmBatchNo(parCsmBatchNo))
        End If
        If DDLSortPassFlag.SelectedValue <> Nothing Then
            ' ISNULL makes rows with no flag match the value '0'.
            strWhereTxt += " AND ISNULL(csmPassFlag,'0') =@parCsmPassFlag"
            objParam.Add(DB.TrlBatch.DAT.DataModule.cashMain2.TableDBParameter.csmPassFlag(InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(DDLSortPassFlag.SelectedValue)))
        End If
        If DDLSortMonth.SelectedValue <> "" Then
            strWhereTxt += " AND Month(csmSDate) =@parMonth"
            objParam.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parMonth", InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(DDLSortMonth.SelectedValue), SqlDbType.SmallInt))
        End If
        If ctl_WhereSql.Value <> "" Then
            ' Wrapping the value in % turns the LIKE into a substring match on csmMemo.
            parWhereTxt += " And csmMemo Like @parWhereSql "
            objParam.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parWhereSql", "%" & InformationSecurityDefense.Defense_XSS.XSSHtmlEncodeV1(ctl_WhereSql.Value) & "%", SqlDbType.NVarChar))
        End If
        parWhereTxt += strWhereTxt
        If strLoadMe <> "" Then
            ' Joined with Or after the other conditions, so the batch just saved can be listed
            ' even when the month, flag or memo filters would leave it out.
            parWhereTxt += " Or csmBatchNo =@parLoadCsmBatchNo " & vbCrLf
            objParam.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parLoadCsmBatchNo", strLoadMe, SqlDbType.VarChar))
        End If

        ' For example, "csmSDate DESC" is used only if some column has the SortExpression
        ' csmSDate; any other text is not accepted as an ordering.
        For Each objCol As DataGridColumn In DataGrid1.Columns '只接受欄位的排序
            If parOrderTxt & "" = "" AndAlso objCol.SortExpression <> "" AndAlso (ctl_OrderSql.Value = objCol.SortExpression & " ASC" OrElse ctl_OrderSql.Value = objCol.SortExpression & " DESC") Then parOrderTxt = ctl_OrderSql.Value
        Next
        If parOrderTxt & "" = "" Then
            parOrderTxt = " csmBatchNo Desc "
        End If
        dt = DB.TrlBatch.DAT.DAL.CashMain2.GetSelectDT(intDefYear, parCsmNo, strSelectTxt, parWhereTxt, parOrderTxt, objParam)
        Return dt
    End Function

    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        ' Makes the pager cell span 10 columns.
        If e.Item.ItemType = ListItemType.Pager Then
            CType(e.Item.Controls(0), System.Web.UI.WebControls.TableCell).Attributes.Add("colspan", 10)
        End If
    End Sub
    '繫結
    Protected Sub DataGrid1_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        ' Only data rows are reformatted; header, footer and pager rows are skipped.
        If e.Item.ItemType = ListItemType.AlternatingItem _
            Or e.Item.ItemType = ListItemType.Item _
            Or e.Item.ItemType = ListItemType.SelectedItem Then
            Dim strValue As String = ""
            strValue = MyWebTools.ObjCtrlTool.GetCtrlVal(e.Item, "ctl_csmSDate")
            MyWebTools.ObjCtrlTool.SetCtrlVal(e.Item, "ctl_csmSDate", MyExtensionsTools.ExtenDate.ToMyChineseDate(strValue))
        End If

    End Sub
    '點選Grid1 
    Protected Sub DataGrid1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged
        ' While a record is being added, edited or searched, a click on another row is undone by
        ' restoring the index that GetCurrentIndex saved in ViewState.
        If PageAction = EnumFun.PageAction.WithIn _
             OrElse PageAction = EnumFun.PageAction.Edit _
             OrElse PageAction = EnumFun.PageAction.btnSearch Then
            DataGrid1.SelectedIndex() = ViewState("intRecNo")
        End If
    End Sub
    '換頁  增修刪查取消 跳轉頁數設上一次PageCount()
    Protected Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        ' Paging is ignored in the editing states. Otherwise the grid rebinds and the new page is
        ' clamped: with 3 pages, a request for page index 5 becomes 2.
        If PageAction = EnumFun.PageAction.WithIn _
             OrElse PageAction = EnumFun.PageAction.Edit _
             OrElse PageAction = EnumFun.PageAction.btnSearch Then
        Else
            BindGrid1Data()
            ' Binding here first makes PageCount reflect the current data before the new page
            ' index is checked.
            DataGrid1.DataBind()
            If DataGrid1.PageCount - 1 >= e.NewPageIndex Then
                DataGrid1.CurrentPageIndex() = e.NewPageIndex
            Else
                DataGrid1.CurrentPageIndex() = DataGrid1.PageCount - 1
            End If
        End If
    End Sub
    '排序
    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        ' Clicking the column that is already sorted ascending switches it to DESC. Any other
        ' case, including a first sort or a new column, gives ASC.
        Dim intIdx As Integer, strOrder As String, strHead As String
        If ctl_OrderSql.Value Is Nothing OrElse ctl_OrderSql.Value = "" Then
            strOrder = e.SortExpression & " ASC"
            strHead = "▲"
        Else
            If ctl_OrderSql.Value.IndexOf(e.SortExpression) >= 0 Then
                If ctl_OrderSql.Value.IndexOf("ASC") > 0 Then
                    strOrder = e.SortExpression & " DESC"
                    strHead = "▼"
                Else
                    strOrder = e.SortExpression & " ASC"
                    strHead = "▲"
                End If
            Else
                strOrder = e.SortExpression & " ASC"
                strHead = "▲"
            End If
        End If
        'Sort時會移除標頭上的字所以所有標頭一起設定
        For intIdx = 0 To DataGrid1.Columns.Count - 1
            ' Arrows are removed from every header and then added only to the sorted column, so
            ' just one arrow is ever shown.
            DataGrid1.Columns(intIdx).HeaderText = Replace(DataGrid1.Columns(intIdx).HeaderText, "▼", "")
            DataGrid1.Columns(intIdx).HeaderText = Replace(DataGrid1.Columns(intIdx).HeaderText, "▲", "")
            If DataGrid1.Columns(intIdx).SortExpression = e.SortExpression Then
                DataGrid1.Columns(intIdx).HeaderText += strHead
            End If
        Next
        ' Stored in the hidden field that LoadGrid1Data checks against its list of sortable
        ' columns.
        ctl_OrderSql.Value = strOrder
        BindGrid1Data()
    End Sub
    '取得datagrid index
    Private Sub GetCurrentIndex()
        ' Saved so DataGrid1_SelectedIndexChanged can restore the row while editing.
        ViewState("intPageNo") = DataGrid1.CurrentPageIndex
        ViewState("intRecNo") = DataGrid1.SelectedIndex
    End Sub
    Private Sub ClearGrid1Index() '將grid設回最上面
        DataGrid1.CurrentPageIndex() = 0
        DataGrid1.SelectedIndex = -1
    End Sub
    ''' <summary>
    ''' Assumes the first control in cell 0 of each row is a LinkButton. The links stay enabled only
    ''' outside WithIn, Edit and btnSearch.
    ''' </summary>
    Private Sub DisableGrid1LinkBtn() '當選取資料列時，仍然可以取消，更新，將資料列restore
        Dim intIdx As Integer
        With DataGrid1
            Dim blnDoFlag As Boolean = False
            If PageAction = EnumFun.PageAction.WithIn _
                 OrElse PageAction = EnumFun.PageAction.Edit _
                  OrElse PageAction = EnumFun.PageAction.btnSearch Then
                blnDoFlag = False
            Else
                blnDoFlag = True
            End If
            For intIdx = 0 To .Items.Count - 1
                CType(.Items(intIdx).Cells(0).Controls(0), LinkButton).Enabled = blnDoFlag
            Next
        End With
    End Sub
    '當datagrid的資料項為零時 disable表頭的排序即從index開始
    Private Sub DisableGrid1Caption(ByVal parStatus As Boolean, Optional ByVal parBColIndex As Integer = 1)
        Dim i As Integer
        With DataGrid1
            With .Controls(0).Controls(1)
                For i = parBColIndex To .Controls.Count - 1
                    Try
                        CType(.Controls(i).Controls(0), LinkButton).Enabled = False
                    Catch ex As Exception

                    End Try
                Next
            End With
        End With
    End Sub
    '確定grid的datasource有值
    Private Sub CheckGrid1IndexValide()
        ' For example, with 5 rows an index of 7 becomes 4 and -1 becomes 0. With no rows the
        ' index is set to -1.
        If DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
            DataGrid1.SelectedIndex = DataGrid1.Items.Count - 1
        ElseIf DataGrid1.SelectedIndex < 0 Then
            DataGrid1.SelectedIndex = 0
        End If
    End Sub
    '新增狀態
    Private Sub BtnAddStatus()
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        BtnSearch.Enabled = False
        BtnPrint.Disabled = True
        btnEditDetail.Enabled = True
        btnDetailPass.Enabled = False
        If objParamBox.Get_Mode = "2" Then
            CBAccPassFlag.Enabled = True
            ctl_csmPassDate.Enabled = True
            CBAccPassFlag.AutoPostBack = False
        Else
            CBAccPassFlag.AutoPostBack = False

            ctl_csmPassDate.Enabled = False
        End If

        btnReLoad.Enabled = False
        GetCurrentIndex() '記住當時的 index
    End Sub
    '更新狀態
    Private Sub BtnSaveStatus()
        BtnAdd.Enabled = True
        BtnEdit.Enabled = True
        BtnDelete.Enabled = True
        BtnSave.Enabled = False
        BtnCancel.Enabled = False
        BtnSearch.Enabled = True
        BtnPrint.Disabled = False
        btnEditDetail.Enabled = False
        If objParamBox.Get_Mode = "2" Then
            ctl_csmPassDate.Enabled = True
            CBAccPassFlag.Enabled = True
            CBAccPassFlag.AutoPostBack = True
            btnDetailPass.Enabled = True
        Else
            ctl_csmPassDate.Enabled = False
            CBAccPassFlag.Enabled = False
            CBAccPassFlag.AutoPostBack = False
            btnDetailPass.Enabled = False
        End If
        btnReLoad.Enabled = True
    End Sub
    '清空TextBox資料
    Private Sub TxtClear(Optional ByVal parReSetFlag As Boolean = False)
        ' Does nothing unless parReSetFlag is True. In WithIn under mode "2" the record starts as
        ' passed with today's date; otherwise both fields are cleared.
        If parReSetFlag Then
            If PageAction = EnumFun.PageAction.WithIn AndAlso objParamBox.Get_Mode = "2" Then
                CBAccPassFlag.Checked = True
                ctl_csmPassDate.Text = MyExtensionsTools.ExtenDate.ToMyChineseDate(Now.Date.ToShortDateString)
            Else
                CBAccPassFlag.Checked = False
                ctl_csmPassDate.Text = ""
            End If
        Else

        End If
    End Sub
    '新增
    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        PageAction = EnumFun.PageAction.Add
        BtnAddStatus()
        TxtClear(True)
        ' A new GUID gives the new record its own Session slot for the detail table.
        TBSessionID.Value = System.Guid.NewGuid().ToString
        SetAllCtrlVariable()
        GetCurrentIndex() '記住當時的 index
        ' Runs after SetAllCtrlVariable has changed Add to WithIn, so the row links are disabled.
        DisableGrid1LinkBtn()
    End Sub
    '修改
    Private Sub BtnEdit_Click(sender As Object, e As EventArgs) Handles BtnEdit.Click
        ' Requires a selected row that is within the current page's items.
        If DataGrid1.Items.Count > 0 Then
            If DataGrid1.SelectedIndex < 0 _
             Or DataGrid1.SelectedIndex > DataGrid1.Items.Count - 1 Then
                MyWebTools.WebMsgBox.Show("請點選一筆資料。")
            Else
                PageAction = EnumFun.PageAction.Modify
                BtnAddStatus()
                TBSessionID.Value = System.Guid.NewGuid().ToString
                DisableGrid1LinkBtn()
                SetAllCtrlVariable()
            End If
        Else
            MyWebTools.WebMsgBox.Show("請點選一筆資料。")
        End If
    End Sub
    '取消
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' Leaves detail-pass mode, rebinds the grid, restores the browsing toolbar and drops the
        ' Session detail table.
        PageAction = EnumFun.PageAction.Cancel
        DisableGrid1LinkBtn()

        ctl_DtlPassFlag.Value = "0"
        BindGrid1Data() 'grid重新拿資料
        BtnSaveStatus()
        ClearSessionDT()
    End Sub
    '儲存
    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' With ctl_DtlPassFlag "1", every detail row is marked as passed and the pass flag and
        ' totals are written. Otherwise the record is saved as an add or an edit.
        Dim strCheckResult As String
        If ctl_DtlPassFlag.Value = "1" Then
            Dim dt As DataTable = objUCCashDtl2.GetDataSource
            For Each dr As DataRow In dt.Rows
                dr("csmPassFlag") = "1"
            Next

            '更新付款通知單核備日期與旗號
            AccPassProcess(dt)
            DB.TrlBatch.DAT.BatchFun.UpdteCashMain2DataCntAndMoney(intDefYear, objUCCashMain2.csmNo)
            ctl_DtlPassFlag.Value = "0"
            BtnSaveStatus()
            DisableGrid1LinkBtn()
        Else
            DisableGrid1LinkBtn()
            strCheckResult = CheckAllInputData()
            If strCheckResult = "OK" Then
                If PageAction = EnumFun.PageAction.Edit Then '修改 
                    ' A result of "N" leaves the page in editing mode so the user can retry; the
                    ' error has already been shown.
                    If UpdateEditData() = "N" Then
                        Exit Sub
                    End If
                    ' These values make the next rebind include this batch, and let PreRender move
                    ' the grid to the saved row.
                    intAddCsmNo = objUCCashMain2.csmNo
                    strLoadMe = objUCCashMain2.csmBatchNo
                ElseIf PageAction = EnumFun.PageAction.WithIn Then '新增
                    If UpdateAddData() = "N" Then
                        Exit Sub
                    End If
                    intAddCsmNo = objUCCashMain2.csmNo
                    strLoadMe = objUCCashMain2.csmBatchNo
                    ClearGrid1Index()

                End If
                ' OKBtn sends PreRender into its general branch, which performs the move to
                ' intAddCsmNo.
                PageAction = EnumFun.PageAction.OKBtn
                BindGrid1Data() 'Grid重新抓資料 ( 有配合主檔 )
                BtnSaveStatus()

                ClearSessionDT()
            Else
                ToolsFun.WebMsgFun.Show(strCheckResult)
            End If
        End If
    End Sub

    '刪除
    Private Sub BtnDelete_Click(sender As Object, e As EventArgs) Handles BtnDelete.Click
        If DataGrid1.Items.Count > 0 Then
            Dim strResult As String = "OK"
            If strResult <> "OK" Then
                MyWebTools.WebMsgBox.Show(strResult)
            Else
                UpdateDeleteData()
                ' If this was the only row on a later page, that page disappears after the delete.
                ' For example, page index 2 with 1 item becomes page index 1.
                If DataGrid1.CurrentPageIndex <> 0 And DataGrid1.Items.Count = 1 Then '若目前在第一頁以後時,因為刪除資料後,頁數減少一頁
                    DataGrid1.CurrentPageIndex -= 1
                End If
                BindGrid1Data()
                ClearSessionDT()
            End If
        Else
            MyWebTools.WebMsgBox.Show("無資料可刪除")
        End If
    End Sub

    '查詢
    Private Sub BtnSearch_Click(sender As Object, e As EventArgs) Handles BtnSearch.Click

        ' When a memo filter is set, the month list moves to its first item and the pass-flag list
        ' to its last. The rebind itself happens in PreRender under btnSearch.
        ViewState("strWorkStatus") = "search"
        ClearGrid1Index()
        If ctl_WhereSql.Value <> "" Then
            DDLSortMonth.SelectedIndex = 0
            DDLSortPassFlag.SelectedIndex = DDLSortPassFlag.Items.Count - 1
        End If
        PageAction = EnumFun.PageAction.btnSearch
        ClearGrid1Index()
    End Sub

    ''' <summary>
    ''' Reads the detail DataTable stored in Session under TBSessionID and copies its total and row
    ''' count to the main control. For example, acvMoney values 100, 250.5 and blank give 350.5 and
    ''' a count of 3, because Val of "" is 0.
    ''' </summary>
    Protected Sub btnEditDetail_Click(sender As Object, e As EventArgs) Handles btnEditDetail.Click
        '使用Session進行模擬單頭按儲存後取Session之Dtl資料
        If TBSessionID.Value <> "" Then
            Dim dt As DataTable = Session(TBSessionID.Value)
            Dim sumMoney As Double = 0
            For i As Integer = 0 To dt.Rows.Count - 1
                sumMoney += Val(dt.Rows(i).Item("acvMoney") & "")
            Next
            With objUCCashMain2
                .csmMoney = sumMoney
                .csmCnt = dt.Rows.Count
            End With
            objUCCashDtl2.GridDataSource = dt
        End If
    End Sub

    ''' <summary>
    ''' The Session entry is removed before the key is cleared, because the key is needed to find
    ''' it.
    ''' </summary>
    Private Sub ClearSessionDT()
        Session(TBSessionID.Value) = Nothing
        TBSessionID.Value = ""
    End Sub
    '檢查資料用 
    Private Function CheckAllInputData()

        Dim strMsg As String = "OK"
        If strMsg = "" Then strMsg = "OK"
        Return strMsg
    End Function

    ' '刪除資料 
    Private Sub UpdateDeleteData()
        Dim SqlCn As SqlClient.SqlConnection = Nothing, SqlTrans As SqlClient.SqlTransaction = Nothing, SqlCm As SqlClient.SqlCommand = Nothing
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(SqlCm, SqlTrans, SqlCn)

        Try

            ' Runs while the cashMain2 and cashdtl2 rows still exist, because both of its
            ' statements read those tables.
            SaveAcpGroupNoInActPay(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)
            objUCCashDtl2.DeleteData(SqlTrans)
            objUCCashMain2.DeleteData(SqlTrans)
            If blnTrans Then SqlTrans.Commit() '無論有無前後階全執行，未執行select語法不會送至資料庫執行
            ' Runs after the commit on its own connection, so a failure there cannot undo the
            ' delete; it reports errors as a message.
            SaveActPayeeData(intDefYear, objUCCashMain2.csmNo)
        Catch ex As Exception
            If blnTrans Then
                SqlTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            End If
            Throw ex
        Finally
            If blnTrans Then
                MyDBTools.DBSQLTool.CloseCn(SqlCn, SqlCm, SqlTrans)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Saves the detail before the main record, then updates actPay group numbers, the actPayVisa
    ''' detail numbers and the batch count and money, all in one transaction. The payee rebuild and
    ''' pass update follow the commit, and the result is returned as "Y" or "N".
    ''' </summary>
    Private Function UpdateEditData() As String
        Dim SqlCn As SqlClient.SqlConnection = Nothing, SqlTrans As SqlClient.SqlTransaction = Nothing, SqlCm As SqlClient.SqlCommand = Nothing
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(SqlCm, SqlTrans, SqlCn)
        Try
            With objUCCashDtl2
                .csmYear = intDefYear
                .csmNo = objUCCashMain2.csmNo
                .SaveData(SqlTrans)
            End With

            With objUCCashMain2
                .SaveData(SqlTrans)
            End With
            SaveAcpGroupNoInActPay(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)
            SaveCsmOrderFlagInPayVisa(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)

            DB.TrlBatch.DAT.BatchFun.UpdteCashMain2DataCntAndMoney(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)


            If blnTrans Then SqlTrans.Commit() '無論有無前後階全執行，未執行select語法不會送至資料庫執行
            SaveActPayeeData(intDefYear, objUCCashMain2.csmNo)
            AccPassProcess()

            Return "Y"
        Catch ex As Exception
            If blnTrans Then
                SqlTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            End If
            Return "N"
        Finally
            If blnTrans Then
                MyDBTools.DBSQLTool.CloseCn(SqlCn, SqlCm, SqlTrans)
            End If
        End Try
    End Function
    '寫入資料 
    Private Function UpdateAddData() As String
        Dim SqlCn As SqlClient.SqlConnection = Nothing, SqlTrans As SqlClient.SqlTransaction = Nothing, SqlCm As SqlClient.SqlCommand = Nothing
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(SqlCm, SqlTrans, SqlCn)
        Try
            With objUCCashDtl2
                .csmYear = intDefYear
                .csmNo = objUCCashMain2.csmNo
                .SaveData(SqlTrans)
            End With

            With objUCCashMain2
                .SaveData(SqlTrans)
            End With
            SaveAcpGroupNoInActPay(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)
            SaveCsmOrderFlagInPayVisa(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)

            DB.TrlBatch.DAT.BatchFun.UpdteCashMain2DataCntAndMoney(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)

            If blnTrans Then SqlTrans.Commit() '無論有無前後階全執行，未執行select語法不會送至資料庫執行
            SaveActPayeeData(intDefYear, objUCCashMain2.csmNo)
            AccPassProcess()
            Return "Y"
        Catch ex As Exception
            If blnTrans Then
                SqlTrans.Rollback()
                MyWebTools.WebMsgBox.Show(ex.Message)
            End If
            Return "N" '新增失敗，若在前端有鎖到新增資料，最後有可能會只剰下瀏覽
        Finally
            If blnTrans Then
                MyDBTools.DBSQLTool.CloseCn(SqlCn, SqlCm, SqlTrans)
            End If
        End Try
    End Function

    '整批與單筆資料差取至出差人員匯款編輯
    Private Sub SaveActPayeeData(parCsmYear As Integer, parCsmNo As Integer)
        Dim parAceYear As Integer, parAceNo As Integer
        If parCsmYear = 0 OrElse parCsmNo = 0 Then
            MyWebTools.WebMsgBox.Show("差旅整批系統號為零，無法將出差人員匯款資料轉入。")
            Exit Sub
        End If
        parAceYear = 0
        Dim SqlCn As SqlClient.SqlConnection = Nothing, SqlTrans As SqlClient.SqlTransaction = Nothing
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(SqlTrans, SqlCn)

        Try
            Dim dt As DataTable
            Dim strWhereTxt As String = " And aceDataSourCode=@parAceDataSourCode "
            Dim objParam As New MyDBTools.DBBaseTool.ParameterCollection
            objParam.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAceDataSourCode", parCsmYear & ":" & parCsmNo, SqlDbType.VarChar))
            dt = DB.ActPayee.DAT.DAL.ActPayeeMain.GetSelectDT(parCsmYear, 0, , strWhereTxt, , objParam, Nothing, SqlCn, SqlTrans)
            If dt.Rows.Count > 0 Then
                parAceYear = dt.Rows(0).Item("aceYear")
                parAceNo = dt.Rows(0).Item("aceNo")
            End If
            If parAceYear = 0 Then parAceYear = parCsmYear
            ' The new number is allocated inside the same transaction as the deletes and inserts.
            If parAceNo = 0 Then parAceNo = ToolsFun.MsDbFun.GetDbTableYearInc("actPayeeMain", "aceYear", intDefYear, "aceNo", 1, False, SqlCn, SqlTrans)
            DB.ActPayee.DAT.DAL.ActPayeeDtl.DeleteData(parAceYear, parAceNo, , SqlCn, SqlTrans)
            DB.ActPayee.DAT.DAL.ActPayeeMain.DeleteData(parAceYear, parAceNo, MySessionTools.SessionManager.Login_UserName, Format(Now, "yyyy/MM/dd HH:mm:ss"), , SqlCn, SqlTrans)
            DB.ActPayee.DAT.DAL.ActPayeeTrl.AutoSaveActPayeeDtl(intDefYear, parAceNo, parCsmYear, parCsmNo, SqlCn, SqlTrans)
            DB.ActPayee.DAT.DAL.ActPayeeTrl.AutoSaveActPayeeMain(intDefYear, parAceNo, parCsmYear, parCsmNo, SqlCn, SqlTrans)
            If blnTrans Then SqlTrans.Commit()
        Catch ex As Exception
            If blnTrans Then SqlTrans.Rollback()
            MyWebTools.WebMsgBox.Show(ex.Message)

        Finally
            If blnTrans Then
                MyDBTools.DBSQLTool.CloseCn(SqlCn, SqlTrans)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs two statements in one batch. The first blanks acpGroupNo on actPay rows that carry this
    ''' batch's number; the second writes the batch number onto actPay rows matched through
    ''' cashdtl2.csmSourKeys. Clearing first means rows no longer in the detail lose the number.
    ''' </summary>
    Private Sub SaveAcpGroupNoInActPay(parCsmYear As Integer, parCsmNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As New Text.StringBuilder
        strSql.Append("UPDATE actPay SET acpGroupNo = '' WHERE acmYear=@parCsmYear AND acpGroupNo=(SELECT csmBatchNo FROM cashMain2 WHERE cashMain2.csmYear=acmYear AND cashMain2.csmNo=@parCsmNo)")
        strSql.Append(" ; UPDATE actPay SET acpGroupNo =CM2.csmBatchNo" & vbCrLf)
        strSql.Append("  FROM cashdtl2 CD2 JOIN cashMain2 CM2 ON CM2.csmYear=CD2.csmYear AND CM2.csmNo=CD2.csmNo" & vbCrLf)
        ' csmSourKeys is compared with a text key built from actPayVisa columns joined by ':',
        ' with "0:0:" before acmNoPrv. The WHERE conditions on PV columns drop rows that have no
        ' visa match.
        strSql.Append("  LEFT JOIN actPayVisa PV ON cd2.csmSourKeys = " & vbCrLf)
        strSql.Append("  LTRIM(PV.acmYear)+':'+ LTRIM(PV.acmNo)+':'+LTRIM(PV.acvNo)" & vbCrLf)
        strSql.Append("  +':'+ LTRIM(PV.acmNo1)+':'+LTRIM(PV.acvNo1)" & vbCrLf)
        strSql.Append("  +':'+ LTRIM(PV.acmNo2)+':'+LTRIM(PV.acvNo2)" & vbCrLf)
        strSql.Append("  +':'+ LTRIM(PV.acpPayYear)+':'+ LTRIM(PV.acpPayNo)+':'+LTRIM(PV.acvSubNo)" & vbCrLf)
        strSql.Append("  +':0:0:'+ LTRIM(PV.acmNoPrv) " & vbCrLf)
        strSql.Append("  WHERE CD2.csmYear=@parCsmYear AND CD2.csmNo=@parCsmNo" & vbCrLf)
        ' acmNoPrv is used when it is not null, otherwise acmNo.
        strSql.Append("  AND actPay.acmYear=PV.acmYear AND actPay.acmNo =ISNULL(PV.acmNoPrv, PV.acmNo) AND actPay.acpPayYear=PV.acpPayYear AND actPay.acpPayNo=PV.acpPayNo" & vbCrLf)

        Dim Param As New MyDBTools.DBBaseTool.ParameterCollection
        Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
        Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
        ' Commit, rollback and close happen here only when CheckConnection returns True. The
        ' callers in this page pass their open transaction and commit it themselves.
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            MyDBTools.DBSQLTool.GetDBExec(strSql.ToString, Param, parSqlCn, parSqlTrans)
            If blnTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If blnTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If blnTrans Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlTrans)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Copies each detail row's csmOrderFlag into FK_DetailNo of the actPayVisa row whose composite
    ''' key matches csmSourKeys. Visa rows without a matching detail row are left unchanged.
    ''' </summary>
    Private Sub SaveCsmOrderFlagInPayVisa(parCsmYear As Integer, parCsmNo As Integer, Optional ByVal parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim strSql As String
        strSql = " Update actPayVisa Set FK_DetailNo= CD2.csmOrderFlag  " &
            " From cashDtl2 CD2 Join actPayVisa PV On 
              CD2.csmSourKeys = 
          LTRIM(PV.acmYear)  +':'+
         Ltrim(PV.acmNo      )+':'+
         Ltrim(PV.acvNo	  )+':'+
         Ltrim(PV.acmNo1	  )+':'+
         Ltrim(PV.acvNo1	  )+':'+
         Ltrim(PV.acmNo2	  )+':'+
         Ltrim(PV.acvNo2	  )+':'+
         Ltrim(PV.acpPayYear )+':'+
         Ltrim(PV.acpPayNo	  )+':'+
         Ltrim(PV.acvSubNo	  )+':'+
       '0:0:'+LTRIM(PV.acmNoPrv)
       Where CD2.csmYear=@parCsmYear And CD2.csmNo=@parCsmNo"

        Dim Param As New MyDBTools.DBBaseTool.ParameterCollection
        Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", parCsmYear, SqlDbType.SmallInt))
        Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmNo", parCsmNo, SqlDbType.Int))
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlTrans, parSqlCn)
        Try
            MyDBTools.DBSQLTool.GetDBExec(strSql, Param, parSqlCn, parSqlTrans)
            If blnTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            If blnTrans Then parSqlTrans.Rollback()
            Throw ex
        Finally
            If blnTrans Then
                MyDBTools.DBSQLTool.CloseCn(parSqlCn, parSqlTrans)
            End If
        End Try
    End Sub

    Protected Sub CBAccPassFlag_CheckedChanged(sender As Object, e As EventArgs) Handles CBAccPassFlag.CheckedChanged
        If PageAction <> EnumFun.PageAction.WithIn _
        AndAlso PageAction <> EnumFun.PageAction.Edit Then
            ' Runs only when the checkbox itself caused the postback, not when its changed state
            ' arrives with another control's postback.
            If CBAccPassFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBAccPassFlag.UniqueID Then
                AccPassProcess()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called with a table in detail-pass mode, which forces flag "1". Called without one, it uses
    ''' the checkbox state and reloads and resets the detail rows only when the checkbox caused the
    ''' postback; otherwise only the main record's flag and date are written.
    ''' </summary>
    Private Sub AccPassProcess(Optional ByRef parDT As DataTable = Nothing, Optional ByRef parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByRef parSqlCn As SqlClient.SqlConnection = Nothing, Optional ByRef parSqlTrans As SqlClient.SqlTransaction = Nothing)
        Dim dtpassdate As String
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(parSqlCm, parSqlTrans, parSqlCn)
        Try
            Dim intCsmYear As Integer
            Dim intCsmNo As Integer
            Dim passDTime As String
            Dim csmPassFlag As String
            Dim dt As DataTable
            intCsmYear = intDefYear
            intCsmNo = objUCCashMain2.csmNo
            passDTime = Format(Now, "yyyy/MM/dd HH:mm:ss")
            csmPassFlag = ""

            dt = parDT

            If dt Is Nothing Then
                csmPassFlag = MyTools.BooleanTool.BooleanToString(CBAccPassFlag.Checked)
                If CBAccPassFlag.Enabled AndAlso Request.Form("__EVENTTARGET") = CBAccPassFlag.UniqueID Then
                    dt = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT(intCsmYear, intCsmNo, , , , , , parSqlCm, parSqlCn, parSqlTrans)
                    For Each dr As DataRow In dt.Rows
                        dr("csmPassFlag") = csmPassFlag
                        ' The reject flag is reset to "0" on every detail row whose pass flag is
                        ' set this way.
                        dr("csmRejectFlag") = "0"
                    Next
                End If
            Else
                csmPassFlag = "1"
            End If
            '更新主檔檔頭核撥旗號、核撥日期
            If csmPassFlag = "1" Then
                dtpassdate = MyExtensionsTools.ExtenDate.ToMyWesternDate(ctl_csmPassDate.Text)
                ' A passed record with no date entered gets today's date; an unpassed record gets
                ' an empty date.
                If dtpassdate = "" Then dtpassdate = Now.Date.ToShortDateString

            Else
                dtpassdate = ""
            End If
            '更新明細檔核撥旗號
            If dt IsNot Nothing Then
                DB.TrlBatch.DAT.BatchFun.UpdateCashDtl2AccPassFlag(dt, parSqlCn, parSqlCm, parSqlTrans)
            End If
            '更新付款通知單核備日期與旗號
            DB.TrlBatch.DAT.BatchFun.UpdateCashMain2AccPassFlag(intCsmYear, intCsmNo, csmPassFlag, dtpassdate, MySessionTools.SessionManager.Login_UserName, passDTime, "", parSqlCn, parSqlCm, parSqlTrans)
            If blnTrans Then parSqlTrans.Commit()
        Catch ex As Exception
            ' With its own transaction the error is shown and rolled back; otherwise it is
            ' rethrown to the caller's handler.
            If blnTrans Then
                ToolsFun.WebMsgFun.Show(ex.Message)
                parSqlTrans.Rollback()
            Else
                Throw ex
            End If
        Finally

            If blnTrans Then
                parSqlCm.Dispose()
                ToolsFun.MsDbFun.CloseConn(parSqlCn)
            End If
        End Try
    End Sub

    '明細表核撥
    Protected Sub btnDetailPass_Click(sender As Object, e As EventArgs) Handles btnDetailPass.Click
        '本單位核銷設定為ctl_DtlPassFlag=1
        ctl_DtlPassFlag.Value = "1"
        ' Enters detail-pass mode. BtnSave_Click reads the hidden flag, and PreRender and
        ' PreRenderComplete handle the btnDetailPass PageAction.
        BtnAdd.Enabled = False
        BtnEdit.Enabled = False
        BtnDelete.Enabled = False
        BtnPrint.Disabled = True
        BtnSave.Enabled = True
        BtnCancel.Enabled = True
        btnDetailPass.Enabled = False
        CBAccPassFlag.Enabled = False
        btnReLoad.Enabled = False
        objUCCashDtl2.DtlPass = True
        PageAction = EnumFun.PageAction.btnDetailPass
    End Sub

    ''' <summary>
    ''' Changing a filter queues a rebind; PreRender then selects and loads a row from the new list.
    ''' </summary>
    Protected Sub DDLSortPassFlag_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortPassFlag.SelectedIndexChanged
        BindGrid1Data()
    End Sub

    Protected Sub DDLSortMonth_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DDLSortMonth.SelectedIndexChanged
        BindGrid1Data()
    End Sub

    Protected Sub btnReLoad_Click(sender As Object, e As EventArgs) Handles btnReLoad.Click
        ' Reloading the detail rows and recomputing the count and money share one transaction, so
        ' a failure in either step rolls back both.
        Dim SqlCn As SqlClient.SqlConnection = Nothing, SqlTrans As SqlClient.SqlTransaction = Nothing, SqlCm As SqlClient.SqlCommand = Nothing
        Dim blnTrans As Boolean = MyDBTools.DBSQLTool.CheckConnection(SqlCm, SqlTrans, SqlCn)
        Try

            DB.TrlBatch.DAT.BatchFun.ReLoadCashDtl2Data(intDefYear, objUCCashMain2.csmNo, objUCCashMain2.csmBatchNo, SqlCn, SqlTrans)
            DB.TrlBatch.DAT.BatchFun.UpdteCashMain2DataCntAndMoney(intDefYear, objUCCashMain2.csmNo, SqlCn, SqlTrans)
            SqlTrans.Commit()
        Catch ex As Exception
            SqlTrans.Rollback()
            MyWebTools.WebMsgBox.Show(ex.Message)
        Finally
            MyDBTools.DBSQLTool.CloseCn(SqlCn, SqlCm, SqlTrans)
        End Try

    End Sub
End Class
