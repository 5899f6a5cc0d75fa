Imports System.Data.SqlClient

Namespace Global.ToolsFun

    Public Class WebDDListFun
        ''' <summary>Items from the table: value from the first column, text from the second; kmFlag adds a blank first item.</summary>
        Public Shared Sub SetItems(ByVal parDDL As ListControl, ByVal parDT As DataTable, Optional ByVal kmFlag As Boolean = False)
            parDDL.Items.Clear()
            If kmFlag Then parDDL.Items.Add(New ListItem("", ""))
            For Each objRow As DataRow In parDT.Rows
                ' Text comes from the last column and value from the first, so a two-column table
                ' gives the second and first columns, and a one-column table gives each item the
                ' same text and value. Appending "" turns DBNull into an empty string.
                parDDL.Items.Add(New ListItem(objRow(parDT.Columns.Count - 1) & "", objRow(0) & ""))
            Next
        End Sub

        Public Shared Function FindIdx(ByVal parItems As ListItemCollection, ByVal parValue As Object) As Integer
            ' A Nothing parValue becomes "", which matches the blank item that SetItems adds when
            ' kmFlag is set. When no item has the value, FindByValue gives Nothing and IndexOf
            ' returns -1.
            Return parItems.IndexOf(parItems.FindByValue(parValue & ""))
        End Function
    End Class

    Public Class MsDbFun
        ''' <summary>The next number of parNoCol in the year: the highest so far plus parInc.</summary>
        Public Shared Function GetDbTableYearInc(ByVal parTable As String, ByVal parYearCol As String, ByVal parYear As Integer, ByVal parNoCol As String, ByVal parInc As Integer, ByVal parFlag As Boolean, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Integer
            Dim objParam As New MyDBTools.DBBaseTool.ParameterCollection
            objParam.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            objParam.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parInc", parInc, SqlDbType.Int))
            ' Table and column names are spliced into the SQL text, so they must be plain names;
            ' only year and increment are parameters. A year without rows gives 0 plus parInc,
            ' e.g. 1; a highest number of 7 with parInc 1 gives 8.
            Return MyDBTools.DBSQLTool.GetDBVal("SELECT ISNULL(MAX(" & parNoCol & "), 0) + @parInc FROM " & parTable & " WHERE " & parYearCol & "=@parYear", objParam, parCn, parTrans)
        End Function

        Public Shared Sub CloseConn(ByRef parCn As SqlConnection)
            If parCn IsNot Nothing Then parCn.Close()
        End Sub
    End Class

    Public Class WebMsgFun
        Public Shared Sub Show(ByVal parMsg As String)
            MyWebTools.WebMsgBox.Show(parMsg)
        End Sub
    End Class
End Namespace
