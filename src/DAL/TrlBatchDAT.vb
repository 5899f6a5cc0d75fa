Imports System.Data.SqlClient
Imports MyDBTools

Namespace Global.DB.TrlBatch.DAT

    ''' <summary>
    ''' The flag chooses which of the two queries CashDtl2.GetSelectDT builds.
    ''' </summary>
    Public Class EnumFun
        Public Enum enuGetDataFlag
            None
            ''' <summary>Travel records with their plan and outlay names, linked to the batch rows.</summary>
            JoinOulName
        End Enum
    End Class

    ''' <summary>SQL pieces of a travel record (actPayVisa PV): its key, as cashDtl2.csmSourKeys holds it, and its payment P.</summary>
    Friend Module TrlSql
        ''' <summary>
        ''' Builds a travel record's key as text of thirteen parts joined by ':', with two fixed
        ''' zeros before acmNoPrv; LTRIM turns each number into text so that + concatenates.
        ''' ReLoadCashDtl2Data stores this text in csmSourKeys, and the other queries find a
        ''' record's batch row by string equality with it, so every use goes through this one
        ''' constant. For example 115, 20, 1, 0, 0, 0, 0, 115, 3, 1 and acmNoPrv 18 give
        ''' "115:20:1:0:0:0:0:115:3:1:0:0:18".
        ''' </summary>
        Friend Const ActKeys As String = "LTRIM(PV.acmYear)+':'+LTRIM(PV.acmNo)+':'+LTRIM(PV.acvNo)+':'+LTRIM(PV.acmNo1)+':'+LTRIM(PV.acvNo1)" _
            & "+':'+LTRIM(PV.acmNo2)+':'+LTRIM(PV.acvNo2)+':'+LTRIM(PV.acpPayYear)+':'+LTRIM(PV.acpPayNo)+':'+LTRIM(PV.acvSubNo)+':0:0:'+LTRIM(PV.acmNoPrv)"
        ''' <summary>
        ''' The payment is looked up under acmNoPrv when the record has one and under acmNo
        ''' otherwise. The leading and trailing spaces let the text sit between other SQL pieces.
        ''' </summary>
        Friend Const JoinPay As String = " JOIN actPay P ON P.acmYear=PV.acmYear AND P.acmNo=ISNULL(PV.acmNoPrv, PV.acmNo)" _
            & " AND P.acpPayYear=PV.acpPayYear AND P.acpPayNo=PV.acpPayNo "

        Friend Function YearNoParams(ByVal parYear As Integer, ByVal parNo As Integer, Optional ByVal parParams As DBBaseTool.ParameterCollection = Nothing) As DBBaseTool.ParameterCollection
            Dim objParam As New DBBaseTool.ParameterCollection
            If parParams IsNot Nothing Then objParam.AddRange(parParams)
            objParam.Add(DBSQLTool.GetSqlParameter("@parCsmYear", parYear, SqlDbType.SmallInt))
            objParam.Add(DBSQLTool.GetSqlParameter("@parCsmNo", parNo, SqlDbType.Int))
            Return objParam
        End Function
    End Module

    Namespace DataModule
        Public Class cashMain2
            Public Class TableDBParameter
                Public Shared Function csmBatchNo(ByVal parValue As String) As SqlParameter
                    ' The fixed name @parCsmBatchNo is the one that ReLoadCashDtl2Data's SQL
                    ' refers to.
                    Return DBSQLTool.GetSqlParameter("@parCsmBatchNo", parValue, SqlDbType.VarChar)
                End Function

                Public Shared Function csmPassFlag(ByVal parValue As String) As SqlParameter
                    Return DBSQLTool.GetSqlParameter("@parCsmPassFlag", parValue, SqlDbType.Char)
                End Function
            End Class
        End Class
    End Namespace

    Namespace DAL
        Public Class CashMain2
            ''' <summary>Batches of the year: parCsmNo 0 = all, -1 = none. parWhereTxt starts with " And".</summary>
            Public Shared Function GetSelectDT(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer,
                    Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parWhereTxt As String = Nothing,
                    Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parDBParameterCollection As DBBaseTool.ParameterCollection = Nothing,
                    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
                ' csmNo 0 drops the number test, and any other value, -1 included, filters on it.
                ' A Nothing or empty parOrderTxt leaves out ORDER BY.
                Dim strSql As String = If(parSelectTxt, "SELECT *") & " FROM cashMain2 WHERE csmYear=@parCsmYear" _
                    & If(parCsmNo = 0, "", " AND csmNo=@parCsmNo") & parWhereTxt _
                    & If(parOrderTxt & "" = "", "", " ORDER BY " & parOrderTxt)
                Return DBSQLTool.GetDBTable(strSql, YearNoParams(parCsmYear, parCsmNo, parDBParameterCollection), parSqlCn, parSqlTrans)
            End Function
        End Class

        Public Class CashDtl2
            ''' <summary>Without JoinOulName the batch's cashDtl2 rows. With it the travel records of the year in batch parCsmNo
            ''' (-1 = none), and, when a search condition is given (even an empty one), also those in no batch yet.</summary>
            Public Shared Function GetSelectDT(ByVal parAcmYear As Integer, ByVal parCsmNo As Integer,
                    Optional ByVal parSelectTxt As String = Nothing, Optional ByVal parSearchCondition As String = Nothing,
                    Optional ByVal parOrderTxt As String = Nothing, Optional ByVal parGetDataFlag As EnumFun.enuGetDataFlag = EnumFun.enuGetDataFlag.None,
                    Optional ByVal parDBParameterCollection As DBBaseTool.ParameterCollection = Nothing,
                    Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing) As DataTable
                Dim strSql As String
                ' JoinOulName wraps derived table T around a query. Each travel record comes with
                ' its main row M, its payment P, its plan and outlay names when found, and its
                ' batch row when one exists. Because the batch row is LEFT joined, a record in no
                ' batch has csmNo NULL.
                If parGetDataFlag = EnumFun.enuGetDataFlag.JoinOulName Then
                    ' parSearchCondition is appended as it stands, so it must start with " AND"
                    ' and use T's column names. The default order csdNo, actKeys puts unbatched
                    ' records first, because SQL Server sorts a NULL csdNo before numbers. For
                    ' example year 115, batch 7 and "" give batch 7's records plus every unbatched
                    ' record of 115, but none from another batch.
                    strSql = If(parSelectTxt, "SELECT *") & " FROM (SELECT PV.acmYear, PV.acmNo, PV.acvNo, PV.acmNo1, PV.acvNo1, PV.acmNo2, PV.acvNo2," _
                        & " PV.acpPayYear, PV.acpPayNo, PV.acvSubNo, PV.acmNoPrv, " & ActKeys & " AS actKeys," _
                        & " M.acmWordNum, M.acmWorkUnitNo, M.acmWorkUserNo, PV.acvBgtDepCode, PV.acvPlanCode, PV.acvOutlayCode," _
                        & " P.acpTrlEmpName AS AcpTrlEmpName, P.acdTrlDate, P.acdTrlEDate, PL.plnPlanName AS PlanName, OU.oulOutlayName AS OulName," _
                        & " PV.acvMoney, PV.acvMemo, CD2.csmYear, CD2.csmNo, CD2.csdNo, CD2.csmSourKeys, CD2.csmOrderFlag, CD2.csmPassFlag, CD2.csmRejectFlag" _
                        & " FROM actPayVisa PV JOIN actMain M ON M.acmYear=PV.acmYear AND M.acmNo=PV.acmNo" & JoinPay _
                        & " LEFT JOIN plans PL ON PL.codCodeVer=PV.acmYear AND PL.plnPlanCode=PV.acvPlanCode" _
                        & " LEFT JOIN outlays OU ON OU.codCodeVer=PV.acmYear AND OU.plnPlanCode=PV.acvPlanCode AND OU.oulOutlayCode=PV.acvOutlayCode" _
                        & " LEFT JOIN cashDtl2 CD2 ON CD2.csmYear=PV.acmYear AND CD2.csmSourKeys=" & ActKeys & ") T" _
                        & " WHERE acmYear=@parCsmYear AND " & If(parSearchCondition Is Nothing, "csmNo=@parCsmNo", "(csmNo=@parCsmNo OR csmNo IS NULL)") _
                        & parSearchCondition & " ORDER BY " & If(parOrderTxt, "csdNo, actKeys")
                Else
                    ' This form returns only the batch's own cashDtl2 rows, sorted by csdNo unless
                    ' parOrderTxt says otherwise.
                    strSql = If(parSelectTxt, "SELECT *") & " FROM cashDtl2 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo" _
                        & parSearchCondition & " ORDER BY " & If(parOrderTxt, "csdNo")
                End If
                ' parAcmYear becomes @parCsmYear, which is compared with acmYear in T and with
                ' csmYear in cashDtl2.
                Return DBSQLTool.GetDBTable(strSql, YearNoParams(parAcmYear, parCsmNo, parDBParameterCollection), parSqlCn, parSqlTrans)
            End Function

            ''' <summary>No rows, the columns of the travel records.</summary>
            Public Shared Function GetEmptyDT() As DataTable
                ' Year 0 and batch -1 with no search condition filter on acmYear=0 AND csmNo=-1.
                ' The table still carries every JoinOulName column, so callers get its shape.
                Return GetSelectDT(0, -1, parGetDataFlag:=EnumFun.enuGetDataFlag.JoinOulName)
            End Function
        End Class
    End Namespace

    Public Class BatchFun
        ''' <summary>csmCnt/csmMoney of the batch = count/sum of its rows' money.</summary>
        Public Shared Sub UpdteCashMain2DataCntAndMoney(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' Both values come from subqueries on the batch's rows, so run this after
            ' ReLoadCashDtl2Data in the same transaction. No rows give csmCnt 0 and, through
            ' ISNULL, csmMoney 0; rows of 100 and 50.5 give 2 and 150.5.
            DBSQLTool.GetDBExec("UPDATE cashMain2 SET" _
                & " csmCnt=(SELECT COUNT(*) FROM cashDtl2 D WHERE D.csmYear=@parCsmYear AND D.csmNo=@parCsmNo)," _
                & " csmMoney=(SELECT ISNULL(SUM(D.csdMoney), 0) FROM cashDtl2 D WHERE D.csmYear=@parCsmYear AND D.csmNo=@parCsmNo)" _
                & " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo", YearNoParams(parCsmYear, parCsmNo), parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>Writes each row's csmPassFlag/csmRejectFlag.</summary>
        Public Shared Sub UpdateCashDtl2AccPassFlag(ByVal parDT As DataTable, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            ' Each row needs the columns csmYear, csmNo, csdNo, csmPassFlag and csmRejectFlag, as
            ' the travel-record table of CashDtl2.GetSelectDT has, and one UPDATE is sent per row.
            ' Without the caller's connection or transaction, each UPDATE commits on its own, so a
            ' failure midway leaves the earlier rows written.
            For Each objRow As DataRow In parDT.Rows
                Dim objParam As New DBBaseTool.ParameterCollection
                objParam.Add(DBSQLTool.GetSqlParameter("@parPassFlag", objRow("csmPassFlag"), SqlDbType.Char))
                objParam.Add(DBSQLTool.GetSqlParameter("@parRejectFlag", objRow("csmRejectFlag"), SqlDbType.Char))
                objParam.Add(DBSQLTool.GetSqlParameter("@parCsdNo", objRow("csdNo"), SqlDbType.Int))
                ' A row with DBNull csdNo (a record in no batch) matches nothing, because
                ' csdNo=NULL is never true. A DBNull csmYear or csmNo cannot convert to Integer
                ' for YearNoParams and throws.
                DBSQLTool.GetDBExec("UPDATE cashDtl2 SET csmPassFlag=@parPassFlag, csmRejectFlag=@parRejectFlag" _
                    & " WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo AND csdNo=@parCsdNo",
                    YearNoParams(objRow("csmYear"), objRow("csmNo"), objParam), parSqlCn, parSqlTrans)
            Next
        End Sub

        ''' <summary>Writes the header's pass flag, date ("" = none), user, time and memo.</summary>
        Public Shared Sub UpdateCashMain2AccPassFlag(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parPassFlag As String, ByVal parPassDate As String,
                ByVal parPassUser As String, ByVal parPassDTime As String, ByVal parPassMemo As String,
                Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim objParam As New DBBaseTool.ParameterCollection
            objParam.Add(DBSQLTool.GetSqlParameter("@parPassFlag", parPassFlag, SqlDbType.Char))
            ' Nothing or "" becomes NULL. CObj makes both branches Object; without it the If would
            ' be typed Date, and Nothing would become Date's default value instead of DBNull.
            ' Other text is read by CDate in the current culture and throws when it is not a date.
            objParam.Add(DBSQLTool.GetSqlParameter("@parPassDate", If(parPassDate = "", Nothing, CObj(CDate(parPassDate))), SqlDbType.DateTime))
            objParam.Add(DBSQLTool.GetSqlParameter("@parPassUser", parPassUser, SqlDbType.VarChar))
            objParam.Add(DBSQLTool.GetSqlParameter("@parPassDTime", parPassDTime, SqlDbType.VarChar))
            objParam.Add(DBSQLTool.GetSqlParameter("@parPassMemo", parPassMemo, SqlDbType.VarChar))
            DBSQLTool.GetDBExec("UPDATE cashMain2 SET csmPassFlag=@parPassFlag, csmPassDate=@parPassDate, csmPassUser=@parPassUser," _
                & " csmPassDTime=@parPassDTime, csmPassMemo=@parPassMemo WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo",
                YearNoParams(parCsmYear, parCsmNo, objParam), parSqlCn, parSqlTrans)
        End Sub

        ''' <summary>Rebuilds the batch's rows from the travel records whose payment carries the batch number.</summary>
        Public Shared Sub ReLoadCashDtl2Data(ByVal parCsmYear As Integer, ByVal parCsmNo As Integer, ByVal parCsmBatchNo As String, Optional ByVal parSqlCn As SqlConnection = Nothing, Optional ByVal parSqlTrans As SqlTransaction = Nothing)
            Dim objParam As New DBBaseTool.ParameterCollection
            objParam.Add(DataModule.cashMain2.TableDBParameter.csmBatchNo(parCsmBatchNo))
            ' The delete and the insert go in one command text. The insert takes the records of
            ' year csmYear whose payment's acpGroupNo equals the batch number. It numbers them 1
            ' to n by FK_DetailNo, acmNo, acvNo and acvSubNo into both csdNo and csmOrderFlag, and
            ' stores ActKeys in csmSourKeys so the other queries can find them again. Without a
            ' transaction, the delete stays done if the insert fails. Follow with
            ' UpdteCashMain2DataCntAndMoney to refresh the header.
            DBSQLTool.GetDBExec("DELETE FROM cashDtl2 WHERE csmYear=@parCsmYear AND csmNo=@parCsmNo;" _
                & " INSERT INTO cashDtl2 (csmYear, csmNo, csdNo, csmSourKeys, csmOrderFlag, csdMoney)" _
                & " SELECT @parCsmYear, @parCsmNo, ROW_NUMBER() OVER (ORDER BY PV.FK_DetailNo, PV.acmNo, PV.acvNo, PV.acvSubNo), " & ActKeys _
                & ", ROW_NUMBER() OVER (ORDER BY PV.FK_DetailNo, PV.acmNo, PV.acvNo, PV.acvSubNo), PV.acvMoney" _
                & " FROM actPayVisa PV" & JoinPay & " WHERE PV.acmYear=@parCsmYear AND P.acpGroupNo=@parCsmBatchNo",
                YearNoParams(parCsmYear, parCsmNo, objParam), parSqlCn, parSqlTrans)
        End Sub
    End Class
End Namespace
