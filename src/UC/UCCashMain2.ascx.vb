Imports System.Data.SqlClient
Imports MyCoreTools
Imports MyDBTools

Namespace UC
    ''' <summary>Header of a travel batch (cashMain2): shows the batch csmYear/csmNo, or the fields being added or edited.</summary>
    Public Class UCCashMain2
        Inherits UserControl

        ''' <summary>
        ''' Holds the batch number shown to the user; csmBatchNo reads and writes this label, just
        ''' as csmCnt and csmMoney live in LBCsmCnt and LBCsmMoney.
        ''' </summary>
        Protected WithEvents LBCsmBatchNo As Label
        Protected WithEvents TBCsmKind As TextBox
        Protected WithEvents TBCsmSDate As TextBox
        Protected WithEvents TBCsmEDate As TextBox
        Protected WithEvents TBCsmMemo As TextBox
        Protected WithEvents LBCsmCnt As Label
        Protected WithEvents LBCsmMoney As Label

        Public Property PageParamsBox As ParamBox
        Public Property PageAction As EnumFun.PageAction

        Public Property csmYear As Integer
            Get
                ' 0 until assigned, since Val of an empty string is 0.
                Return Val(ViewState("csmYear") & "")
            End Get
            Set(value As Integer)
                ViewState("csmYear") = value
            End Set
        End Property

        Public Property csmNo As Integer
            Get
                Return Val(ViewState("csmNo") & "")
            End Get
            Set(value As Integer)
                ViewState("csmNo") = value
            End Set
        End Property

        Public Property csmBatchNo As String
            Get
                Return LBCsmBatchNo.Text
            End Get
            Set(value As String)
                LBCsmBatchNo.Text = value
            End Set
        End Property

        Public Property csmCnt As Integer
            Get
                Return Val(LBCsmCnt.Text)
            End Get
            Set(value As Integer)
                LBCsmCnt.Text = value
            End Set
        End Property

        Public Property csmMoney As Decimal
            Get
                Return MyExtensionsTools.ExtenNum.ToMyNumberNonFormat(LBCsmMoney.Text)
            End Get
            Set(value As Decimal)
                ' Shown with thousands separators and no decimals, so 12345.6 appears as "12,346".
                ' The getter reads back the shown text, not the value that was set.
                LBCsmMoney.Text = value.ToString("#,0")
            End Set
        End Property

        ''' <summary>A new batch: the next csmNo of the year and its batch number; saved only by SaveData.</summary>
        Public Sub AddData()
            ' csmYear must be set first. For example, a highest csmNo of 41 gives 42 and, for
            ' csmYear 2024, batch number "20240042". The number is read outside the save
            ' transaction and nothing is written until SaveData.
            csmNo = ToolsFun.MsDbFun.GetDbTableYearInc("cashMain2", "csmYear", csmYear, "csmNo", 1, False)
            csmBatchNo = csmYear & csmNo.ToString("0000")
            ' Both dates start at the first day of the session's default month; e.g. year 2024 and
            ' month 3 give "2024/03/01". Only the month is zero-padded.
            Dim strDate As String = MySessionTools.SessionManager.Default_Year & "/" & MySessionTools.SessionManager.Default_Month.ToString("00") & "/01"
            TBCsmSDate.Text = strDate
            TBCsmEDate.Text = strDate
            TBCsmMemo.Text = ""
            TBCsmKind.Text = ""
            csmCnt = 0
            csmMoney = 0
        End Sub

        Public Sub EditData()
            ' A csmNo of 0 or less is queried as -1. When no row comes back, a fresh row of the
            ' table's columns, all DBNull, is used instead, so every field is cleared and count
            ' and money become 0.
            Dim objDT As DataTable = DB.TrlBatch.DAT.DAL.CashMain2.GetSelectDT(csmYear, If(csmNo > 0, csmNo, -1))
            Dim objRow As DataRow = If(objDT.Rows.Count > 0, objDT.Rows(0), objDT.NewRow())
            csmBatchNo = objRow("csmBatchNo") & ""
            ' Stored dates are shown through ToMyChineseDate, and SaveData converts the text back
            ' with ToMyWesternDate.
            TBCsmSDate.Text = MyExtensionsTools.ExtenDate.ToMyChineseDate(objRow("csmSDate") & "")
            TBCsmEDate.Text = MyExtensionsTools.ExtenDate.ToMyChineseDate(objRow("csmEDate") & "")
            TBCsmMemo.Text = objRow("csmMemo") & ""
            TBCsmKind.Text = objRow("csmKind") & ""
            csmCnt = Val(objRow("csmCnt") & "")
            csmMoney = Val(objRow("csmMoney") & "")
        End Sub

        ''' <summary>Inserts the new batch or updates the one being edited, within the caller's transaction.</summary>
        Public Sub SaveData(ByVal parSqlTrans As SqlTransaction)
            Dim objParam As New DBBaseTool.ParameterCollection
            objParam.Add(DBSQLTool.GetSqlParameter("@parCsmBatchNo", csmBatchNo, SqlDbType.VarChar))
            ' CDate throws when the converted text is not a date, so a bad date stops the save
            ' before any SQL runs.
            objParam.Add(DBSQLTool.GetSqlParameter("@parCsmSDate", CDate(MyExtensionsTools.ExtenDate.ToMyWesternDate(TBCsmSDate.Text)), SqlDbType.DateTime))
            objParam.Add(DBSQLTool.GetSqlParameter("@parCsmEDate", CDate(MyExtensionsTools.ExtenDate.ToMyWesternDate(TBCsmEDate.Text)), SqlDbType.DateTime))
            objParam.Add(DBSQLTool.GetSqlParameter("@parCsmMemo", TBCsmMemo.Text, SqlDbType.NVarChar))
            objParam.Add(DBSQLTool.GetSqlParameter("@parCsmKind", TBCsmKind.Text, SqlDbType.VarChar))
            objParam = DB.TrlBatch.DAT.YearNoParams(csmYear, csmNo, objParam)
            ' WithIn inserts with count and money 0. Any other action updates only dates, memo and
            ' kind, leaving batch number, count and money as stored.
            If PageAction = EnumFun.PageAction.WithIn Then
                DBSQLTool.GetDBExec("INSERT INTO cashMain2 (csmYear, csmNo, csmBatchNo, csmSDate, csmEDate, csmMemo, csmKind, csmCnt, csmMoney)" _
                    & " VALUES (@parCsmYear, @parCsmNo, @parCsmBatchNo, @parCsmSDate, @parCsmEDate, @parCsmMemo, @parCsmKind, 0, 0)", objParam, parSqlTrans.Connection, parSqlTrans)
            Else
                DBSQLTool.GetDBExec("UPDATE cashMain2 SET csmSDate=@parCsmSDate, csmEDate=@parCsmEDate, csmMemo=@parCsmMemo, csmKind=@parCsmKind" _
                    & " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", objParam, parSqlTrans.Connection, parSqlTrans)
            End If
        End Sub

        Public Sub DeleteData(ByVal parSqlTrans As SqlTransaction)
            ' Removes only the header row; its cashDtl2 rows are deleted by UCCashDtl2.DeleteData.
            DBSQLTool.GetDBExec("DELETE FROM cashMain2 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", DB.TrlBatch.DAT.YearNoParams(csmYear, csmNo), parSqlTrans.Connection, parSqlTrans)
        End Sub

        Private Sub UCCashMain2_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
            Dim blnEdit As Boolean = PageAction = EnumFun.PageAction.WithIn OrElse PageAction = EnumFun.PageAction.Edit
            ' Outside WithIn and Edit the header is reloaded from the database on each render. In
            ' those two modes the fields keep what AddData, EditData or the user put there, so one
            ' of the two must run first; the boxes are editable only then.
            If Not blnEdit Then EditData()
            TBCsmSDate.Enabled = blnEdit
            TBCsmEDate.Enabled = blnEdit
            TBCsmMemo.Enabled = blnEdit
            TBCsmKind.Enabled = blnEdit
        End Sub
    End Class
End Namespace
