Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.MyDBTools

    Public Class DBBaseTool
        ''' <summary>The SqlParameters of one statement.</summary>
        Public Class ParameterCollection
            Inherits List(Of SqlParameter)
        End Class
    End Class

    Public Class DBSQLTool

        Public Shared ReadOnly Property ConnectionString As String
            Get
                ' Read from the TrlBatch entry on each use; without that entry the lookup gives
                ' Nothing and this line throws.
                Return ConfigurationManager.ConnectionStrings("TrlBatch").ConnectionString
            End Get
        End Property

        Public Shared Function GetSqlParameter(ByVal parName As String, ByVal parValue As Object, ByVal parType As SqlDbType) As SqlParameter
            Dim objParam As New SqlParameter(parName, parType)
            ' Nothing becomes DBNull.Value, because a parameter whose Value is Nothing is not sent
            ' to SQL Server at all. An empty string stays an empty string.
            objParam.Value = If(parValue, DBNull.Value)
            Return objParam
        End Function

        ''' <summary>True when a connection and a transaction were opened here: the caller commits and closes them.
        ''' False when the caller's are used.</summary>
        Public Shared Function CheckConnection(ByRef parCm As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            ' Follows the same rules as the two-argument overload, then binds a command (a new one
            ' when parCm is Nothing) to the resulting connection and transaction.
            Dim blnTrans As Boolean = CheckConnection(parTrans, parCn)
            If parCm Is Nothing Then parCm = New SqlCommand()
            parCm.Connection = parCn
            parCm.Transaction = parTrans
            Return blnTrans
        End Function

        Public Shared Function CheckConnection(ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            ' The caller's transaction wins and its connection is taken. An open connection
            ' without a transaction is used as it is, with no transaction. Otherwise a new
            ' connection and transaction are opened and True is returned, so the caller must
            ' commit and then call CloseCn.
            If parTrans IsNot Nothing Then
                parCn = parTrans.Connection
                Return False
            End If
            If parCn IsNot Nothing AndAlso parCn.State = ConnectionState.Open Then Return False
            parCn = New SqlConnection(ConnectionString)
            parCn.Open()
            parTrans = parCn.BeginTransaction()
            Return True
        End Function

        Public Shared Sub CloseCn(ByRef parCn As SqlConnection, ByRef parCm As SqlCommand, ByRef parTrans As SqlTransaction)
            If parCm IsNot Nothing Then parCm.Dispose()
            CloseCn(parCn, parTrans)
        End Sub

        Public Shared Sub CloseCn(ByRef parCn As SqlConnection, ByRef parTrans As SqlTransaction)
            ' Disposing a transaction that was never committed rolls it back, so calling CloseCn
            ' without Commit discards the work.
            If parTrans IsNot Nothing Then parTrans.Dispose()
            If parCn IsNot Nothing Then parCn.Close()
        End Sub

        ''' <summary>Runs parWork on a command of the caller's connection and transaction, or on a connection of its own.</summary>
        Private Shared Function RunCommand(ByVal parSql As String, ByVal parParams As DBBaseTool.ParameterCollection, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction, ByVal parWork As Func(Of SqlCommand, Object)) As Object
            ' A transaction brings its own connection. Only when there is no connection does this
            ' open one, without a transaction, so each statement commits alone, and the Finally
            ' closes it even when the work throws. A caller's connection stays open.
            If parTrans IsNot Nothing Then parCn = parTrans.Connection
            Dim blnOwn As Boolean = parCn Is Nothing
            If blnOwn Then
                parCn = New SqlConnection(ConnectionString)
                parCn.Open()
            End If
            Try
                Using objCm As New SqlCommand(parSql, parCn, parTrans)
                    If parParams IsNot Nothing Then
                        For Each objParam As SqlParameter In parParams
                            ' Each parameter is cloned because a SqlParameter can belong to only
                            ' one command's collection; the clones let one ParameterCollection
                            ' serve several statements.
                            objCm.Parameters.Add(CType(CType(objParam, ICloneable).Clone(), SqlParameter))
                        Next
                    End If
                    Return parWork(objCm)
                End Using
            Finally
                If blnOwn Then parCn.Close()
            End Try
        End Function

        Public Shared Function GetDBExec(ByVal parSql As String, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Integer
            Return RunCommand(parSql, parParams, parCn, parTrans, Function(objCm) objCm.ExecuteNonQuery())
        End Function

        Public Shared Function GetDBVal(ByVal parSql As String, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As Object
            ' ExecuteScalar gives the first column of the first row, or Nothing when there are no
            ' rows.
            Return RunCommand(parSql, parParams, parCn, parTrans, Function(objCm) objCm.ExecuteScalar())
        End Function

        Public Shared Function GetDBTable(ByVal parSql As String, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing, Optional ByVal parCn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Return RunCommand(parSql, parParams, parCn, parTrans,
                Function(objCm)
                    Dim objDT As New DataTable()
                    Using objDA As New SqlDataAdapter(objCm)
                        objDA.Fill(objDT)
                    End Using
                    Return objDT
                End Function)
        End Function
    End Class
End Namespace
