Imports System.Data.SqlClient
Imports MyCoreTools
Imports MyDBTools

Namespace UC
    ''' <summary>Travel records of a batch (cashDtl2). While adding or editing, the set in Session(SessionID) that FrmChooseTrlData edits.</summary>
    Public Class UCCashDtl2
        Inherits UserControl

        ''' <summary>
        ''' Its DataKeys hold each row's csdNo, which GetDataSource uses to match grid rows to table
        ''' rows. Column 0 holds the CBdgSelect tick boxes and is shown only when DtlPass is set.
        ''' </summary>
        Protected WithEvents DGCashDtl2 As DataGrid

        Public Property PageParamsBox As ParamBox
        Public Property PageAction As EnumFun.PageAction
        ''' <summary>A tick box a row for this response; GetDataSource returns the rows ticked.</summary>
        Public Property DtlPass As Boolean

        Public Property csmYear As Integer
            Get
                ' The two-operand If falls back to the session's default year only while ViewState
                ' has no value, that is, before the first assignment.
                Return If(ViewState("csmYear"), MySessionTools.SessionManager.Default_Year)
            End Get
            Set(value As Integer)
                ViewState("csmYear") = value
            End Set
        End Property

        Public Property csmNo As Integer
            Get
                ' Val of an empty string is 0, so csmNo reads 0 until set.
                Return Val(ViewState("csmNo") & "")
            End Get
            Set(value As Integer)
                ViewState("csmNo") = value
            End Set
        End Property

        ''' <summary>
        ''' Key of the working DataTable in Session. Unset it is the empty string, so it must be
        ''' assigned before AddData, EditData, SaveData or a render in WithIn or Edit.
        ''' </summary>
        Public Property SessionID As String
            Get
                Return ViewState("SessionID") & ""
            End Get
            Set(value As String)
                ViewState("SessionID") = value
            End Set
        End Property

        Public WriteOnly Property GridDataSource As DataTable
            Set(value As DataTable)
                DGCashDtl2.DataSource = value
                DGCashDtl2.DataBind()
            End Set
        End Property

        Public Sub AddData()
            ' A new batch starts from whatever rows the database already holds for csmYear and
            ' csmNo, loaded exactly as for editing.
            EditData()
        End Sub

        Public Sub EditData()
            Session(SessionID) = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT(csmYear, csmNo, parGetDataFlag:=DB.TrlBatch.DAT.EnumFun.enuGetDataFlag.JoinOulName)
        End Sub

        ''' <summary>The batch's cashDtl2 rows that are ticked.</summary>
        Public Function GetDataSource() As DataTable
            ' Reloads the stored rows without JoinOulName rather than using the session set, so
            ' the result reflects the database plus the ticks shown.
            Dim objDT As DataTable = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT(csmYear, csmNo)
            For Each objItem As DataGridItem In DGCashDtl2.Items
                If Not CType(objItem.FindControl("CBdgSelect"), CheckBox).Checked Then
                    ' Deletes each table row whose grid row is unticked, matched by csdNo; e.g.
                    ' shown rows 1, 2, 3 with 2 unticked leave 1 and 3. Stored rows not shown in
                    ' the grid are kept.
                    For Each objRow As DataRow In objDT.Select("csdNo=" & DGCashDtl2.DataKeys(objItem.ItemIndex))
                        objRow.Delete()
                    Next
                End If
            Next
            ' Drops the deleted rows from the table, so the caller sees only the kept ones.
            objDT.AcceptChanges()
            Return objDT
        End Function

        ''' <summary>The batch's cashDtl2 rows become the session set, within the caller's transaction.</summary>
        Public Sub SaveData(ByVal parSqlTrans As SqlTransaction)
            Dim objDT As DataTable = Session(SessionID)
            ' No session set means nothing was loaded for editing, so the stored rows are left as
            ' they are.
            If objDT Is Nothing Then Return
            ' Delete then insert replaces the stored rows with the session set as a whole, and
            ' rows dropped from the set disappear. Both steps use parSqlTrans, so a rollback
            ' restores them.
            DeleteData(parSqlTrans)
            For Each objRow As DataRow In objDT.Rows
                Dim objParam As New DBBaseTool.ParameterCollection
                objParam.Add(DBSQLTool.GetSqlParameter("@parCsdNo", objRow("csdNo"), SqlDbType.Int))
                objParam.Add(DBSQLTool.GetSqlParameter("@parCsmSourKeys", objRow("csmSourKeys"), SqlDbType.VarChar))
                objParam.Add(DBSQLTool.GetSqlParameter("@parCsmOrderFlag", objRow("csmOrderFlag"), SqlDbType.Int))
                ' The session column acvMoney is stored as csdMoney.
                objParam.Add(DBSQLTool.GetSqlParameter("@parCsdMoney", objRow("acvMoney"), SqlDbType.Decimal))
                objParam.Add(DBSQLTool.GetSqlParameter("@parCsmPassFlag", objRow("csmPassFlag"), SqlDbType.Char))
                objParam.Add(DBSQLTool.GetSqlParameter("@parCsmRejectFlag", objRow("csmRejectFlag"), SqlDbType.Char))
                ' The year and batch parameters come from YearNoParams with this control's csmYear
                ' and csmNo. parSqlTrans must still be open, since its Connection is used.
                DBSQLTool.GetDBExec("INSERT INTO cashDtl2 (csmYear, csmNo, csdNo, csmSourKeys, csmOrderFlag, csdMoney, csmPassFlag, csmRejectFlag)" _
                    & " VALUES (@parCsmYear, @parCsmNo, @parCsdNo, @parCsmSourKeys, @parCsmOrderFlag, @parCsdMoney, @parCsmPassFlag, @parCsmRejectFlag)",
                    DB.TrlBatch.DAT.YearNoParams(csmYear, csmNo, objParam), parSqlTrans.Connection, parSqlTrans)
            Next
        End Sub

        Public Sub DeleteData(ByVal parSqlTrans As SqlTransaction)
            DBSQLTool.GetDBExec("DELETE FROM cashDtl2 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", DB.TrlBatch.DAT.YearNoParams(csmYear, csmNo), parSqlTrans.Connection, parSqlTrans)
        End Sub

        Private Sub UCCashDtl2_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
            If PageAction = EnumFun.PageAction.WithIn OrElse PageAction = EnumFun.PageAction.Edit Then
                ' In WithIn and Edit the grid shows the session set, so changes made there appear
                ' before saving; otherwise it shows the stored rows.
                GridDataSource = Session(SessionID)
            Else
                GridDataSource = DB.TrlBatch.DAT.DAL.CashDtl2.GetSelectDT(csmYear, csmNo, parGetDataFlag:=DB.TrlBatch.DAT.EnumFun.enuGetDataFlag.JoinOulName)
            End If
            DGCashDtl2.Columns(0).Visible = DtlPass
        End Sub
    End Class
End Namespace
