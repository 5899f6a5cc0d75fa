' Lets the user collect cash-detail rows into a working selection, either by scanning a barcode or
' by running a manual filter. The selection table lives in Session under the key held in the
' hidden field TBSessionID and is bound to DataGrid2. Filter results are kept in ViewState under
' "objSourDT" and bound to DataGrid1. Select and SelectAll move checked or all rows from the
' candidate table into the selection, and Remove and ReMoveAll move them back, rebuilding each row
' from the grid's controls through GetDataRow. Every handler writes both tables back to Session or
' ViewState and rebinds the grids afterwards.
Imports System.Data.SqlClient

Imports MyExtensionsTools
Imports MyCoreTools
Imports MyWebTools
Imports MySessionTools
Imports MyDBTools
Imports ToolsFun
Imports InformationSecurityDefense

Public Class FrmChooseTrlData
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents RBBarCode As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents RBSearch As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents tManaulSearch As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLBgtDep As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBAcmWorkUserNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents TBacmWordNum As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents tBarCodeSearch As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents TBAcmWordBarCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents BtnFilter As Global.System.Web.UI.WebControls.Button
    Protected WithEvents savescrollpos As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents ReMoveAll As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Remove As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Selected As Global.System.Web.UI.WebControls.Button
    Protected WithEvents SelectedAll As Global.System.Web.UI.WebControls.Button
    Protected WithEvents TBSessionID As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnOK As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents DataGrid2 As Global.System.Web.UI.WebControls.DataGrid

    ''' <summary>
    ''' Page fields are not kept between requests, so Page_Load fills these three on every request,
    ''' postbacks included. intDefAcmYear drives the plan, barcode and filter queries, and
    ''' intCsmYear/intCsmNo come from the query string.
    ''' </summary>
    Dim intDefAcmYear As Integer
    Dim intCsmYear As Integer
    Dim intCsmNo As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        intDefAcmYear = SessionManager.Default_Year
        intCsmYear = CType(Request.QueryString("csmYear"), Integer)
        intCsmNo = CType(Request.QueryString("csmNo"), Integer)

        ' Only the first request builds the dropdowns and the selection table. On postback these
        ' come back through view state and Session.
        If Not IsPostBack Then
            ' Appending "" turns a missing query value into an empty string, so the empty check
            ' below can create a fresh key.
            Me.TBSessionID.Value = Request.QueryString("SessionID") & ""

            Me.RBBarCode.Checked = True

            ShowSearchControl()

            WebDDListFun.SetItems(DDLBgtDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , , , , , ), kmFlag:=True)
            WebDDListFun.SetItems(DDLWorkDep, DB.BasicData.DAT.BasicDataDT.GetDepDT(, , , , , , , ), kmFlag:=True)

            LoadPlanData()
            LoadOulData()
            ' A new GUID gives this page instance its own Session slot when the opener passed
            ' none. It must run before LoadGrid2Data, which reads and writes Session with this
            ' key.
            If Me.TBSessionID.Value = "" Then Me.TBSessionID.Value = Guid.NewGuid().ToString()
            LoadGrid2Data()

            Me.TBAcmWordBarCode.Focus()
        End If

    End Sub

#Region "共用函數"

    Protected Sub RBSearch_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RBSearch.CheckedChanged
        ShowSearchControl()
    End Sub

    Protected Sub RBBarCode_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RBBarCode.CheckedChanged
        ShowSearchControl()
    End Sub

    ''' <summary>
    ''' Barcode mode searches on TextChanged of the barcode box, so the filter button is shown only
    ''' in manual mode.
    ''' </summary>
    Private Sub ShowSearchControl()
        If Me.RBBarCode.Checked Then
            Me.tBarCodeSearch.Visible = True
            Me.tManaulSearch.Visible = False
            Me.BtnFilter.Visible = False
        Else
            Me.tBarCodeSearch.Visible = False
            Me.tManaulSearch.Visible = True
            Me.BtnFilter.Visible = True
        End If
    End Sub

    '載入計畫資料與設定值 
    Private Sub LoadPlanData()
        ' The year is stored in the 民國 calendar and adding 1911 gives the Western year. For
        ' example, 112 becomes "2023/12/31", the end date passed to the plan lookup.
        Dim strPayEndDate As String = CStr(intDefAcmYear + 1911) & "/12/31"
        Dim objPlanDT As DataTable
        '取當年度的計畫資料,傳入銷帳年度的民國年以取得正確的計畫資料
        objPlanDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanDT(parYear:=intDefAcmYear, _
        parDepCodeVer:=1, parEDate:=strPayEndDate, parDepCodeLen:=2)
        WebDDListFun.SetItems(DDLPlan, objPlanDT, kmFlag:=True)
    End Sub

    '載入工作計畫資料  parOulCode:  預設選取值
    Private Sub LoadOulData(Optional ByVal parOulCode As String = Nothing)
        Dim intPlanCodeVer As Integer = 0
        Dim strPlanCode As String = ""
        Dim aryKey() As String
        Dim objOulDT As DataTable

        ' Plan values have the form "version:code". For example, "112:05" gives version 112 and
        ' plan code "05". Any value that does not split into exactly two parts leaves version 0
        ' and an empty code.
        If DDLPlan.SelectedValue <> "" Then
            aryKey = DDLPlan.SelectedValue.Split(":")
            If UBound(aryKey) = 1 Then
                intPlanCodeVer = Val(aryKey(0))
                strPlanCode = aryKey(1)
            Else
                intPlanCodeVer = 0
                strPlanCode = ""
            End If
        End If

        Dim strOulEndDate As String = CStr(intDefAcmYear + 1911) & "/12/31"
        ' With no usable plan selected, the default year stands in as the code version for the
        ' outlay lookup.
        If intPlanCodeVer = 0 Then
            intPlanCodeVer = intDefAcmYear
        End If
        ' The Code column is built in SQL as version ':' outlay code. This matches the
        ' "version:code" format that BtnFilter_Click and the preselection below both parse.
        objOulDT = DB.LSBAct.DAT.BaseCodeDT.GetDepPlanOutlayDT( _
        " DISTINCT  LTRIM(STR(A.codCodeVer))+':'+A.oulOutlayCode as Code, A.oulOutlayCode+ '   '+ A.oulOutlayName as Name ", _
        parPlanCodeVer:=intPlanCodeVer, parPlanCode:=strPlanCode, parEDate:=strOulEndDate, parKmFlag:=True)
        WebDDListFun.SetItems(DDLOul, objOulDT, kmFlag:=False)

        ' No call in this page passes parOulCode, so the outlay list is loaded without a
        ' preselected item.
        If parOulCode <> Nothing Then
            ' By this point a zero version has already been replaced by the default year. The
            ' lookup key is therefore the version, a colon, then the outlay code, for example
            ' "112:A01".
            DDLOul.SelectedIndex = WebDDListFun.FindIdx(DDLOul.Items, IIf(intPlanCodeVer = 0, _
            CStr(intDefAcmYear) & ":" & parOulCode, CStr(intPlanCodeVer) & ":" & parOulCode))
        End If
    End Sub

    ''' <summary>
    ''' A barcode has the form word-no1-payno. For example, "A12-3-1" gives acmWordNum "A12", acmNo1
    ''' 3 and acpPayNo 1. Fewer than three dash-separated parts shows a format message, and parts
    ''' after the third are ignored.
    ''' </summary>
    Protected Sub TBAcmWordBarCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBAcmWordBarCode.TextChanged

        Dim objCashDT As DataTable
        Dim strSearchCondition As String = ""
        ' The condition only names parameters, and their values are bound from the barcode parts
        ' below.
        strSearchCondition &= " And acmWordNum=@parAcmWordNum AND acmNo1=@parAcmNo1 AND acpPayNo=@parAcpPayNo "

        Dim aryBarCode() As String = Me.TBAcmWordBarCode.Text.Split("-")
        If UBound(aryBarCode) < 2 Then
            WebMsgBox.Show("動支編號：" & Me.TBAcmWordBarCode.Text & " 格式不正確，請重新輸入。")
            GoTo GoPoint
        Else
            Try
                Dim objParam As New DBBaseTool.ParameterCollection
                objParam.Add(DBSQLTool.GetSqlParameter("@parAcmWordNum", Trim(aryBarCode(0)), SqlDbType.VarChar))
                ' acmNo1 and acpPayNo are sent as SmallInt. A non-numeric part fails during the
                ' query and lands in the Catch, which shows the message.
                objParam.Add(DBSQLTool.GetSqlParameter("@parAcmNo1", Trim(aryBarCode(1)), SqlDbType.SmallInt))
                objParam.Add(DBSQLTool.GetSqlParameter("@parAcpPayNo", Trim(aryBarCode(2)), SqlDbType.SmallInt))
                objCashDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT( _
                  parAcmYear:=intDefAcmYear, _
                  parCsmNo:=intCsmNo, _
                  parSearchCondition:=strSearchCondition, _
                  parGetDataFlag:=DB.TrlBatch.DAT.EnumFun.enuGetDataFlag.JoinOulName, _
                  parDBParameterCollection:=objParam)


                If objCashDT.Rows.Count = 0 Then
                    WebMsgBox.Show("找不到編號為：" & Me.TBAcmWordBarCode.Text & "的資料")

                    GoTo GoPoint
                End If

                Dim objTargetDT As DataTable
                ' The selection table is expected in Session here, because Page_Load always stores
                ' one through LoadGrid2Data.
                objTargetDT = CType(Session(Me.TBSessionID.Value), DataTable)
                Dim objViewRows() As DataRowView
                For Each objRow As DataRow In objCashDT.Rows
                    ' FindRows needs the view sorted on actKeys. The sort is reset on each pass
                    ' because the numbering branches below re-sort the same view.
                    objTargetDT.DefaultView.Sort = "actKeys"
                    objViewRows = objTargetDT.DefaultView.FindRows(objRow("actKeys"))
                    ' Rows already in the selection are skipped, so scanning the same barcode
                    ' twice does not duplicate it.
                    If objViewRows.Length = 0 Then  '找不到相同項次
                        objRow("csmYear") = intCsmYear
                        objRow("csmNo") = intCsmNo
                        objRow("csmSourKeys") = objRow("actKeys")
                        ' A missing or zero csdNo becomes the current highest csdNo in the
                        ' selection plus one. For example, a highest value of 4 gives 5, and an
                        ' empty selection gives 1.
                        If Val(objRow("csdNo") & "") = 0 Then
                            objTargetDT.DefaultView.Sort = "csdNo Desc"
                            If objTargetDT.DefaultView.Count > 0 Then
                                objRow("csdNo") = Val(objTargetDT.DefaultView(0)("csdNo") & "") + 1
                            Else
                                objRow("csdNo") = 1
                            End If
                        End If
                        ' csmOrderFlag is numbered the same way, as the current maximum plus one,
                        ' or 1 when the selection is empty.
                        If Val(objRow("csmOrderFlag") & "") = 0 Then
                            objTargetDT.DefaultView.Sort = "csmOrderFlag Desc"
                            objRow("csmOrderFlag") = If(objTargetDT.DefaultView.Count > 0, Val(objTargetDT.DefaultView(0)("csmOrderFlag") & "") + 1, 1)
                        End If

                        ' ImportRow is used because objRow belongs to the query result table, and
                        ' a row from another table cannot be added directly.
                        objTargetDT.ImportRow(objRow)
                    End If

                Next
                ' Imported rows are marked unchanged, so the stored table holds no pending row
                ' states.
                objTargetDT.AcceptChanges()
                Session(Me.TBSessionID.Value) = objTargetDT
                BindGrid2Data()

            Catch ex As Exception
                WebMsgBox.Show(ex.Message())
            End Try

        End If


' Every path lands here, including a bad format, no match and an exception. The box is always
' cleared and refocused for the next scan.
GoPoint:
        Me.TBAcmWordBarCode.Text = ""
        Me.TBAcmWordBarCode.Focus()

    End Sub

    ''' <summary>
    ''' Loads candidates for the query-string year and csmNo. When csmNo is 0, -1 is passed in its
    ''' place.
    ''' </summary>
    Private Sub LoadGrid1Data()
        Dim objSourDT As DataTable
        objSourDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT( _
          parAcmYear:=intCsmYear, _
          parCsmNo:=IIf(intCsmNo = 0, -1, intCsmNo), _
          parGetDataFlag:=DB.TrlBatch.DAT.EnumFun.enuGetDataFlag.JoinOulName)
        Me.ViewState("objSourDT") = objSourDT
        BindGrid1Data()
    End Sub

    Private Sub BindGrid1Data()
        Dim objSourDT As DataTable
        ' The grid is bound to the table returned by XSSHtmlEncode_DT. The handlers later rebuild
        ' rows from the values rendered in this grid's controls.
        objSourDT = Defense_XSS.XSSHtmlEncode_DT(CType(Me.ViewState("objSourDT"), DataTable), 0)
        With Me.DataGrid1
            .DataSource = objSourDT
            .DataBind()
        End With

    End Sub

    '載入已選擇紀錄
    Private Sub LoadGrid2Data()
        ' An existing Session table under this key is reused. A key passed in by the opener
        ' therefore keeps earlier selections instead of reloading them from the database.
        Dim objTargetDT As DataTable
        If Me.TBSessionID.Value <> "" Then
            objTargetDT = CType(Session(Me.TBSessionID.Value), DataTable)
        End If
        ' With no stored table, the selection starts from the database rows for this csm. When
        ' csmNo is 0, -1 is passed in its place.
        If objTargetDT Is Nothing Then
            objTargetDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT( _
            parAcmYear:=intCsmYear, _
            parCsmNo:=IIf(intCsmNo = 0, -1, intCsmNo), _
           parGetDataFlag:=DB.TrlBatch.DAT.EnumFun.enuGetDataFlag.JoinOulName)
        End If
        Session(Me.TBSessionID.Value) = objTargetDT
        BindGrid2Data()
    End Sub

    Private Sub BindGrid2Data()
        Dim objTargetDT As DataTable
        objTargetDT = CType(Session(Me.TBSessionID.Value), DataTable)
        ' Shows the newest numbered rows first. It also resets any sort left on the view by the
        ' add and move code.
        objTargetDT.DefaultView.Sort = " csdNo Desc "
        With Me.DataGrid2
            .DataSource = objTargetDT.DefaultView
            .DataBind()
        End With

    End Sub


#End Region

    ''' <summary>
    ''' Moves every DataGrid2 row whose actKeys is still in the selection back into the candidate
    ''' table, whether or not its checkbox is ticked.
    ''' </summary>
    Protected Sub ReMoveAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReMoveAll.Click
        Dim objTargetDT As DataTable = CType(Session(Me.TBSessionID.Value), DataTable)
        Dim objSourDT As DataTable = CType(Me.ViewState("objSourDT"), DataTable)
        '選取checkBox
        Dim objCheckbox As CheckBox
        '選取的項次代號
        Dim strKeys As String = ""

        ' When no filter has run yet, ViewState holds no candidate table, so an empty table from
        ' GetEmptyDT supplies the schema for the moved rows.
        If objSourDT Is Nothing Then
            objSourDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetEmptyDT()
        End If

        For Each objItem As DataGridItem In Me.DataGrid2.Items
            objCheckbox = CType(MyWebTools.ObjCtrlTool.FindCtrl(objItem, "CBdgSelect"), CheckBox)
            strKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(objItem, "ctl_ActKeys")
            If strKeys <> "" Then
                ' Single quotes are doubled so the key stays a valid RowFilter literal. For
                ' example, O'B becomes 'O''B'.
                objTargetDT.DefaultView.RowFilter = " actKeys='" & strKeys.Replace("'", "''") & "'"

                If objTargetDT.DefaultView.Count > 0 Then
                    Dim objTargetRow As DataRow
                    objTargetRow = objSourDT.NewRow
                    ' The moved row is rebuilt from the grid item's controls rather than copied
                    ' from the table. A zero csdNo or order flag is numbered from the selection
                    ' table.
                    GetDataRow(objItem, objTargetRow, objTargetDT)
                    ' With the filter applied, index 0 is the row matching this key, so only that
                    ' row is deleted from the selection.
                    objTargetDT.DefaultView.Delete(0)
                    objSourDT.Rows.Add(objTargetRow)

                End If
            End If

        Next

        ' The filter is cleared so that the Session copy and later binds see every remaining row.
        objTargetDT.DefaultView.RowFilter = ""
        objTargetDT.AcceptChanges()
        Session(Me.TBSessionID.Value) = objTargetDT
        objSourDT.AcceptChanges()
        Me.ViewState("objSourDT") = objSourDT
        BindGrid1Data()
        BindGrid2Data()
    End Sub

    ''' <summary>
    ''' Same move as ReMoveAll_Click, limited to DataGrid2 rows whose CBdgSelect checkbox is ticked.
    ''' </summary>
    Protected Sub Remove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Remove.Click
        Dim objTargetDT As DataTable = CType(Session(Me.TBSessionID.Value), DataTable)
        Dim objSourDT As DataTable = CType(Me.ViewState("objSourDT"), DataTable)
        '選取checkBox
        Dim objCheckbox As CheckBox
        '選取的項次代號
        Dim strKeys As String = ""

        If objSourDT Is Nothing Then
            objSourDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetEmptyDT()
        End If

        For Each objItem As DataGridItem In Me.DataGrid2.Items
            objCheckbox = CType(MyWebTools.ObjCtrlTool.FindCtrl(objItem, "CBdgSelect"), CheckBox)

            If objCheckbox IsNot Nothing AndAlso _
            objCheckbox.Checked = True Then
                strKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(objItem, "ctl_ActKeys")
                If strKeys <> "" Then
                    objTargetDT.DefaultView.RowFilter = " actKeys='" & strKeys.Replace("'", "''") & "'"

                    If objTargetDT.DefaultView.Count > 0 Then
                        Dim objTargetRow As DataRow
                        objTargetRow = objSourDT.NewRow
                        GetDataRow(objItem, objTargetRow, objTargetDT)
                        objTargetDT.DefaultView.Delete(0)
                        objSourDT.Rows.Add(objTargetRow)

                    End If
                End If
            End If
        Next
        objTargetDT.DefaultView.RowFilter = ""

        objSourDT.AcceptChanges()
        Me.ViewState("objSourDT") = objSourDT
        objTargetDT.AcceptChanges()
        Session(Me.TBSessionID.Value) = objTargetDT
        BindGrid1Data()
        BindGrid2Data()
    End Sub

    ''' <summary>
    ''' Moves the checked DataGrid1 rows from the candidate table into the selection table.
    ''' </summary>
    Protected Sub Select_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Selected.Click
        '取得被選取的值加入datagrid2中
        Dim objTargetDT As DataTable = CType(Session(Me.TBSessionID.Value), DataTable)
        Dim objSourDT As DataTable = CType(Me.ViewState("objSourDT"), DataTable)
        '選取checkBox
        Dim objCheckbox As CheckBox
        '選取的項次代號
        Dim strKeys As String = ""
        ' If Session has lost the selection table, an empty table with the same schema receives
        ' the rows.
        If objTargetDT Is Nothing Then
            objTargetDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetEmptyDT()
        End If

        For Each objItem As DataGridItem In Me.DataGrid1.Items
            objCheckbox = CType(MyWebTools.ObjCtrlTool.FindCtrl(objItem, "CBdgSelect"), CheckBox)
            If objCheckbox IsNot Nothing AndAlso objCheckbox.Checked = True Then

                strKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(objItem, "ctl_ActKeys")
                If strKeys <> "" Then
                    objSourDT.DefaultView.RowFilter = " actKeys='" & strKeys.Replace("'", "''") & "'"

                    If objSourDT.DefaultView.Count > 0 Then
                        Dim objTargetRow As DataRow
                        objTargetRow = objTargetDT.NewRow
                        ' Numbering is taken from the selection table. For example, if the highest
                        ' csdNo there is 7, a row shown with csdNo 0 is added as 8.
                        GetDataRow(objItem, objTargetRow, objTargetDT)
                        ' The candidate's filtered view holds only the matching row, so Delete(0)
                        ' removes exactly the row being moved.
                        objSourDT.DefaultView.Delete(0)
                        objTargetDT.Rows.Add(objTargetRow)

                    End If
                End If
            End If

        Next

        ' Session and ViewState are updated and the grids rebound only when a candidate table
        ' exists.
        If objSourDT IsNot Nothing Then
            objSourDT.DefaultView.RowFilter = ""
            objSourDT.AcceptChanges()
            If objTargetDT IsNot Nothing Then objTargetDT.AcceptChanges()
            Session(Me.TBSessionID.Value) = objTargetDT
            Me.ViewState("objSourDT") = objSourDT
            BindGrid1Data()
            BindGrid2Data()
        End If
    End Sub


    ''' <summary>
    ''' Moves every DataGrid1 row that is still in the candidate table into the selection, ignoring
    ''' the checkboxes.
    ''' </summary>
    Protected Sub SelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SelectedAll.Click
        '取得被選取的值加入datagrid2中
        Dim objTargetDT As DataTable = CType(Session(Me.TBSessionID.Value), DataTable)
        Dim objSourDT As DataTable = CType(Me.ViewState("objSourDT"), DataTable)
        '選取checkBox
        Dim objCheckbox As CheckBox
        '選取的項次代號
        Dim strKeys As String = ""
        If objTargetDT Is Nothing Then
            objTargetDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetEmptyDT()
        End If

        For Each objItem As DataGridItem In Me.DataGrid1.Items

            objCheckbox = CType(MyWebTools.ObjCtrlTool.FindCtrl(objItem, "CBdgSelect"), CheckBox)

            strKeys = MyWebTools.ObjCtrlTool.GetCtrlVal(objItem, "ctl_ActKeys")
            If strKeys <> "" Then
                objSourDT.DefaultView.RowFilter = " actKeys='" & strKeys.Replace("'", "''") & "'"

                If objSourDT.DefaultView.Count > 0 Then
                    Dim objTargetRow As DataRow
                    objTargetRow = objTargetDT.NewRow
                    GetDataRow(objItem, objTargetRow, objTargetDT)
                    objSourDT.DefaultView.Delete(0)
                    objTargetDT.Rows.Add(objTargetRow)
                End If
            End If

        Next

        If objSourDT IsNot Nothing Then
            objTargetDT.AcceptChanges()
            Session(Me.TBSessionID.Value) = objTargetDT
            objSourDT.AcceptChanges()
            Me.ViewState("objSourDT") = objSourDT
            BindGrid1Data()
            BindGrid2Data()
        End If
    End Sub

    ''' <summary>
    ''' Fills a row from a grid item's controls, looked up by control ID. csmYear and csmNo come
    ''' from the query string. Unlike the three-argument overload, a zero csdNo or order flag is
    ''' kept as read, and the two date columns are not set.
    ''' </summary>
    Private Sub GetDataRow(ByRef parDataGridItem As DataGridItem, ByRef parRow As DataRow)
        parRow("csmYear") = intCsmYear
        parRow("csmNo") = intCsmNo
        parRow("csdNo") = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_CsdNo"))
        parRow("csmSourKeys") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_CsmSourKeys")
        parRow("actKeys") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_ActKeys")
        ' When a row has no source key, its own actKeys serves as csmSourKeys.
        If parRow("csmSourKeys") & "" = "" Then parRow("csmSourKeys") = parRow("actKeys")
        parRow("acmWordNum") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_AcmWordNum")
        parRow("acmNo1") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_acmNo1")
        parRow("acpPayNo") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_acpPayNo")
        parRow("csmOrderFlag") = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_csmOrderFlag"))
        parRow("AcpTrlEmpName") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcpTrlEmpName")
        parRow("PlanName") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgPlanName")
        parRow("OulName") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgOulName")
        parRow("acvMoney") = MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcvMoney"))
        parRow("acvMemo") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcvMemo")
    End Sub

    ''' <summary>
    ''' Fills the row the same way as the two-argument overload. It also replaces a zero csdNo or
    ''' csmOrderFlag with the maximum found in objTargetDT plus one, or 1 when that table is empty,
    ''' and copies the two date labels.
    ''' </summary>
    Private Sub GetDataRow(ByRef parDataGridItem As DataGridItem, ByRef parRow As DataRow, ByRef objTargetDT As DataTable)
        parRow("csmYear") = intCsmYear
        parRow("csmNo") = intCsmNo
        parRow("csdNo") = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_CsdNo"))
        If parRow("csdNo") = 0 Then
            ' Re-sorting here changes objTargetDT's DefaultView. BindGrid2Data sets its own sort
            ' before binding, so the grid order is unaffected.
            objTargetDT.DefaultView.Sort = "csdNo Desc"
            If objTargetDT.DefaultView.Count > 0 Then
                parRow("csdNo") = Val(objTargetDT.DefaultView(0)("csdNo") & "") + 1
            Else
                parRow("csdNo") = 1
            End If
        End If
        parRow("csmSourKeys") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_CsmSourKeys")
        parRow("actKeys") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_ActKeys")
        If parRow("csmSourKeys") & "" = "" Then parRow("csmSourKeys") = parRow("actKeys")
        parRow("acmWordNum") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_AcmWordNum")
        parRow("acmNo1") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_acmNo1")
        parRow("acpPayNo") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_acpPayNo")
        parRow("csmOrderFlag") = MyExtensionsTools.ExtenNum.ToMyInteger(MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "ctl_csmOrderFlag"))
        If parRow("csmOrderFlag") = 0 Then
            objTargetDT.DefaultView.Sort = "csmOrderFlag Desc"
            If objTargetDT.DefaultView.Count > 0 Then
                parRow("csmOrderFlag") = Val(objTargetDT.DefaultView(0)("csmOrderFlag") & "") + 1
            Else
                parRow("csmOrderFlag") = 1
            End If
        End If

        parRow("AcpTrlEmpName") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcpTrlEmpName")
        parRow("acdTrlDate") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcdTrlDate")
        parRow("acdTrlEDate") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcdTrlEDate")
        parRow("PlanName") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgPlanName")
        parRow("OulName") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgOulName")
        parRow("acvMoney") = MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcvMoney"))
        parRow("acvMemo") = MyWebTools.ObjCtrlTool.GetCtrlVal(parDataGridItem, "LBdgAcvMemo")

    End Sub

    Protected Sub BtnFilter_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnFilter.Click
        Dim objCashDT As DataTable
        Dim strSearchCondition As String = ""
        Dim objParam As New DBBaseTool.ParameterCollection

        If DDLWorkDep.SelectedValue <> Nothing Then
            strSearchCondition &= " And acmWorkUnitNo=@parWorkDepCode " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parWorkDepCode", DDLWorkDep.SelectedValue, SqlDbType.VarChar))
        End If

        ' In VB, comparing a string with Nothing treats Nothing as an empty string, so this check
        ' means the box is not blank.
        If TBAcmWorkUserNo.Text.Trim <> Nothing Then
            strSearchCondition &= " And acmWorkUserNo=@paraAmWorkUserNo " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@paraAmWorkUserNo", TBAcmWorkUserNo.Text, SqlDbType.VarChar))
        End If

        If DDLBgtDep.SelectedValue <> Nothing Then
            strSearchCondition &= " And acvBgtDepCode=@parBgtDepCode " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parBgtDepCode", DDLBgtDep.SelectedValue, SqlDbType.VarChar))
        End If

        Dim strPlanCode As String
        Dim strOULCode As String

        ' Only the code after the colon is matched, as a prefix with LIKE. For example, "112:05"
        ' searches acvPlanCode Like "05%".
        If DDLPlan.SelectedValue <> Nothing Then

            Dim strCode As String = DDLPlan.SelectedValue
            If strCode.IndexOf(":") >= 0 Then
                strPlanCode = strCode.Split(":")(0)
                strCode = strCode.Split(":")(1)
            End If

            strSearchCondition &= " And acvPlanCode Like @parAcvPlanCode " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parAcvPlanCode", strCode & "%", SqlDbType.VarChar))
        End If

        ' The outlay value is handled the same way, so "112:A01" searches acvOutlayCode Like
        ' "A01%".
        If DDLOul.SelectedValue <> Nothing Then
            strOULCode = DDLOul.SelectedValue
            If strOULCode.IndexOf(":") >= 0 Then
                strPlanCode = strOULCode.Split(":")(0)
                strOULCode = strOULCode.Split(":")(1)
            End If


            strSearchCondition &= " And acvOutlayCode Like @parAcvOutlayCode " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parAcvOutlayCode", strOULCode & "%", SqlDbType.VarChar))
        End If

        If TBacmWordNum.Text <> Nothing Then
            strSearchCondition &= " And acmWordNum=@parAcmWordNum " & vbCrLf
            objParam.Add(DBSQLTool.GetSqlParameter("@parAcmWordNum", TBacmWordNum.Text, SqlDbType.VarChar))
        End If

        ' The search uses the default year and the query-string csmNo, the same as the barcode
        ' lookup.
        Try
            objCashDT = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT( _
            parAcmYear:=intDefAcmYear, _
            parCsmNo:=intCsmNo, _
            parSearchCondition:=strSearchCondition, _
            parGetDataFlag:=DB.TrlBatch.DAT.EnumFun.enuGetDataFlag.JoinOulName, _
            parDBParameterCollection:=objParam)

            Dim objTargetDT As DataTable
            objTargetDT = CType(Session(Me.TBSessionID.Value), DataTable)
            ' The loop runs backwards so that removing a row does not shift the indexes still to
            ' be visited. Rows already in the selection are dropped from the results.
            For i As Integer = objCashDT.Rows.Count - 1 To 0 Step -1
                Dim objViewRows() As DataRowView
                objTargetDT.DefaultView.Sort = "actKeys"
                objViewRows = objTargetDT.DefaultView.FindRows(objCashDT.Rows(i)("actKeys"))
                If objViewRows.Length > 0 Then
                    objCashDT.Rows.Remove(objCashDT.Rows(i))
                End If
            Next
            objCashDT.AcceptChanges()
            ' The filtered result replaces the candidate table, so earlier candidates that were
            ' never selected are discarded.
            Me.ViewState("objSourDT") = objCashDT
            BindGrid1Data()

        Catch ex As Exception
            WebMsgBox.Show(ex.Message())
        End Try
    End Sub
End Class
