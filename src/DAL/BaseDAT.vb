Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.ActPayee.DAT.DAL

    Public Class ActPayeeMain
        ''' <summary>Remittances of the year: parAceNo 0 = all. parWhereTxt starts with " And".</summary>
        Public Shared Function GetSelectDT(ByVal parAceYear As Integer, ByVal parAceNo As Integer,
                Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing,
                Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parDBParameterCollection As DBBaseTool.ParameterCollection = Nothing,
                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
            ' The statement is built from text. Nothing in parSelectTxt gives SELECT *, and aceNo
            ' 0 drops the aceNo test. Any parameter that parWhereTxt names must come in
            ' parDBParameterCollection. A Nothing or empty parOrderTxt leaves out ORDER BY,
            ' because & "" turns Nothing into "". For example year 115, aceNo 0 and order "aceNo"
            ' give SELECT * FROM actPayeeMain WHERE aceYear=@parAceYear ORDER BY aceNo.
            Dim strSql As String = If(parSelectTxt, "SELECT *") & " FROM actPayeeMain WHERE aceYear=@parAceYear" _
                & If(parAceNo = 0, "", " AND aceNo=@parAceNo") & parWhereTxt & If(parOrderTxt & "" = "", "", " ORDER BY " & parOrderTxt)
            Return DBSQLTool.GetDBTable(strSql, AceParams(parAceYear, parAceNo, parDBParameterCollection), parSqlCn, parSqlTrans)
        End Function

        ''' <summary>
        ''' Removes only the header row of the remittance. Its lines in actPayeeDtl are removed by
        ''' ActPayeeDtl.DeleteData, and passing the same parSqlTrans to both lets them commit or
        ''' roll back together.
        ''' </summary>
        Public Shared Sub DeleteData(ByVal parAceYear As Integer, ByVal parAceNo As Integer, ByVal parUserName As String, ByVal parDTime As String,
                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            DBSQLTool.GetDBExec("DELETE FROM actPayeeMain WHERE aceYear=@parAceYear AND aceNo=@parAceNo", AceParams(parAceYear, parAceNo), parSqlCn, parSqlTrans)
        End Sub

        Friend Shared Function AceParams(ByVal parAceYear As Integer, ByVal parAceNo As Integer, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing) As DBBaseTool.ParameterCollection
            Dim objParam As New DBBaseTool.ParameterCollection
            ' Only the references are copied. RunCommand clones each SqlParameter when it builds a
            ' command, so the same objects can go into several collections and statements.
            If parParams IsNot Nothing Then objParam.AddRange(parParams)
            objParam.Add(DBSQLTool.GetSqlParameter("@parAceYear", parAceYear, SqlDbType.SmallInt))
            objParam.Add(DBSQLTool.GetSqlParameter("@parAceNo", parAceNo, SqlDbType.Int))
            Return objParam
        End Function
    End Class

    Public Class ActPayeeDtl
        Public Shared Sub DeleteData(ByVal parAceYear As Integer, ByVal parAceNo As Integer,
                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' Deletes every line of the remittance, whatever its aedNo.
            DBSQLTool.GetDBExec("DELETE FROM actPayeeDtl WHERE aceYear=@parAceYear AND aceNo=@parAceNo", ActPayeeMain.AceParams(parAceYear, parAceNo), parSqlCn, parSqlTrans)
        End Sub
    End Class

    ''' <summary>The travellers' remittance of a travel batch.</summary>
    Public Class ActPayeeTrl
        ''' <summary>One line a traveller with the sum of that traveller's money in the batch.</summary>
        Public Shared Sub AutoSaveActPayeeDtl(ByVal parAceYear As Integer, ByVal parAceNo As Integer, ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' Each cashDtl2 row of the batch is matched to its travel record by comparing
            ' csmSourKeys with the key text that ActKeys builds from actPayVisa, then to its
            ' payment through JoinPay. Rows are grouped by traveller and numbered in name order.
            ' For example rows of 30 and 50 for traveller A and 100 for B give aedNo 1 A 80 and
            ' aedNo 2 B 100. Existing lines are not removed first. This must run before
            ' AutoSaveActPayeeMain, which sums these lines.
            DBSQLTool.GetDBExec("INSERT INTO actPayeeDtl (aceYear, aceNo, aedNo, aedPayeeName, aedMoney)" _
                & " SELECT @parAceYear, @parAceNo, ROW_NUMBER() OVER (ORDER BY P.acpTrlEmpName), P.acpTrlEmpName, SUM(CD2.csdMoney)" _
                & " FROM cashDtl2 CD2 JOIN actPayVisa PV ON PV.acmYear=CD2.csmYear AND CD2.csmSourKeys=" & DB.TrlBatch.DAT.ActKeys _
                & DB.TrlBatch.DAT.JoinPay & " WHERE CD2.csmYear=@parCsmYear AND CD2.csmNo=@parCsmNo GROUP BY P.acpTrlEmpName",
                DB.TrlBatch.DAT.YearNoParams(parCsmYear, parCsmNo, ActPayeeMain.AceParams(parAceYear, parAceNo)), parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>The main row, aceDataSourCode = "csmYear:csmNo", while the batch exists.</summary>
        Public Shared Sub AutoSaveActPayeeMain(ByVal parAceYear As Integer, ByVal parAceNo As Integer, ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim objParam As DBBaseTool.ParameterCollection = ActPayeeMain.AceParams(parAceYear, parAceNo)
            ' Batch year 115 and number 7 give the text "115:7".
            objParam.Add(DBSQLTool.GetSqlParameter("@parAceDataSourCode", parCsmYear & ":" & parCsmNo, SqlDbType.VarChar))
            ' The SELECT reads from cashMain2, so one header is inserted per matching batch row
            ' and none when the batch does not exist. aceMoney is the sum of the lines already in
            ' actPayeeDtl, or 0 through ISNULL when there are none; lines of 80 and 100 give 180.
            DBSQLTool.GetDBExec("INSERT INTO actPayeeMain (aceYear, aceNo, aceDataSourCode, aceMoney)" _
                & " SELECT @parAceYear, @parAceNo, @parAceDataSourCode, (SELECT ISNULL(SUM(aedMoney), 0) FROM actPayeeDtl WHERE aceYear=@parAceYear AND aceNo=@parAceNo)" _
                & " FROM cashMain2 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo",
                DB.TrlBatch.DAT.YearNoParams(parCsmYear, parCsmNo, objParam), parSqlCn, parSqlTrans)
        End Sub
    End Class
End Namespace

Namespace Global.DB.BasicData.DAT
    Public Class BasicDataDT
        ''' <summary>Departments: depCode, depName.</summary>
        Public Shared Function GetDepDT(Optional ByVal parDepCode As String = Nothing, Optional ByVal parSelectTxt As String = Nothing,
                Optional ByVal parWhereTxt As String = Nothing, Optional ByVal parOrderTxt As String = Nothing,
                Optional ByVal parDBParameterCollection As DBBaseTool.ParameterCollection = Nothing,
                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
            Dim objParam As New DBBaseTool.ParameterCollection
            If parDBParameterCollection IsNot Nothing Then objParam.AddRange(parDBParameterCollection)
            ' @parDepCode is always added. GetSqlParameter turns Nothing into DBNull, which makes
            ' the @parDepCode IS NULL test true, so every department is returned.
            objParam.Add(DBSQLTool.GetSqlParameter("@parDepCode", parDepCode, SqlDbType.VarChar))
            ' parWhereTxt is appended after the department test and should begin with " And". A
            ' Nothing parOrderTxt sorts by depCode.
            Return DBSQLTool.GetDBTable(If(parSelectTxt, "SELECT depCode, depName") & " FROM departments WHERE (@parDepCode IS NULL OR depCode=@parDepCode)" _
                & parWhereTxt & " ORDER BY " & If(parOrderTxt, "depCode"), objParam, parSqlCn, parSqlTrans)
        End Function
    End Class
End Namespace

Namespace Global.DB.LSBAct.DAT
    Public Class BaseCodeDT
        ''' <summary>Plans of the year: Code "version:planCode", Name.</summary>
        Public Shared Function GetDepPlanDT(ByVal parYear As Integer, ByVal parDepCodeVer As Integer, ByVal parEDate As String, ByVal parDepCodeLen As Integer) As DataTable
            Dim objParam As New DBBaseTool.ParameterCollection
            objParam.Add(DBSQLTool.GetSqlParameter("@parYear", parYear, SqlDbType.SmallInt))
            ' LTRIM turns the numeric version into text so that + joins rather than adds. Version
            ' 115 and plan A01 give Code "115:A01", and Name is "A01" followed by three spaces and
            ' the plan name.
            Return DBSQLTool.GetDBTable("SELECT LTRIM(codCodeVer)+':'+plnPlanCode AS Code, plnPlanCode+'   '+plnPlanName AS Name" _
                & " FROM plans WHERE codCodeVer=@parYear ORDER BY plnPlanCode", objParam)
        End Function

        ''' <summary>Outlays (alias A) of a plan version, of one plan when parPlanCode is given; parKmFlag adds a blank first row.</summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelectTxt As String, ByVal parPlanCodeVer As Integer, ByVal parPlanCode As String, ByVal parEDate As String, ByVal parKmFlag As Boolean) As DataTable
            Dim objParam As New DBBaseTool.ParameterCollection
            objParam.Add(DBSQLTool.GetSqlParameter("@parPlanCodeVer", parPlanCodeVer, SqlDbType.SmallInt))
            objParam.Add(DBSQLTool.GetSqlParameter("@parPlanCode", parPlanCode, SqlDbType.VarChar))
            ' parSelectTxt is required and must name its columns through alias A, and ORDER BY 1
            ' sorts on its first column. An empty or Nothing parPlanCode, through & "", lists the
            ' outlays of every plan of the version.
            Dim objDT As DataTable = DBSQLTool.GetDBTable("SELECT " & parSelectTxt & " FROM outlays A WHERE A.codCodeVer=@parPlanCodeVer" _
                & If(parPlanCode & "" = "", "", " AND A.plnPlanCode=@parPlanCode") & " ORDER BY 1", objParam)
            ' The blank row has every column DBNull and goes in at index 0. It exists only in the
            ' returned table, with row state Added.
            If parKmFlag Then objDT.Rows.InsertAt(objDT.NewRow(), 0)
            Return objDT
        End Function
    End Class
End Namespace
