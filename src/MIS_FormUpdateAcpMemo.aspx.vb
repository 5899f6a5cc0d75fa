' Lets a user rewrite the shared batch purpose text of the payments tied to one cash record,
' identified by year and number in the query string. Page_Load reads the keys into three fields on
' every request, postbacks included, so the save handler can use them. On first load,
' LoadAcpBatchMemo reads the current batch text into the textbox. On save, one SQL batch puts the
' new text in front of each linked actPay and actMain memo, in place of the old batch text, and
' stores it as the new batch text.
Imports InformationSecurityDefense
Imports System.Web
Public Class FrmUpdateAcpMemo
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Cash record year, number and batch label, filled from the query string on each request.
    ''' </summary>
    Dim intDefCsmYear As Integer
    Dim intDefCsmNo As Integer
    Dim strDefCsmBatchNo As String
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Val reads leading digits only and gives 0 for a missing or non-numeric value, e.g. "abc"
        ' becomes 0.
        intDefCsmYear = CInt(Val(Defense_XSS.XSSHtmlEncode(Request.QueryString("csmYear"), 0) & ""))
        ' A missing csmNo also becomes 0; unlike the year, it gets no default, so the queries then
        ' match csmNo = 0.
        intDefCsmNo = CInt(Val(HttpUtility.HtmlEncode(Request.QueryString("csmNo")) & ""))
        strDefCsmBatchNo = Defense_XSS.XSSHtmlEncode(Request.QueryString("csmBatchNo"), 0) & ""

        ' A year of 0 falls back to the session's default year.
        If intDefCsmYear = 0 Then
            intDefCsmYear = MySessionTools.SessionManager.Default_Year
        End If

        ' Loading only on the first request keeps the user's edited text on postback; reloading
        ' here would overwrite TBBatchAcpMemo before BtnSave_Click reads it.
        If IsPostBack = False Then
            '載入頁面資料值
            lbCsmBatchNo.Text = strDefCsmBatchNo
            TBBatchAcpMemo.Text = LoadAcpBatchMemo()
        End If
    End Sub
    '載入預設整批暫付款用途說明
    Private Function LoadAcpBatchMemo() As String

        '取出要更新的款項用途說明
        Dim strSQL_GetAcpBatchMemo As New System.Text.StringBuilder()
        ' DISTINCT returns one row when all linked payments share the same batch text; a NULL
        ' batch text is shown as an empty string.
        With strSQL_GetAcpBatchMemo
            .Append(vbCrLf)
            .Append(" SELECT Distinct" & vbCrLf)
            .Append("       IsNull(P.acpBatchMemo,'') As acpBatchMemo " & vbCrLf)

            .Append(" FROM cashDtl2 CD2 " & vbCrLf)
            .Append("   JOIN " & vbCrLf)
            ' csmSourKeys holds the actPayVisa key fields joined with ':' in this fixed order,
            ' with the literal 0:0 before acmNoPrv. Under SQL Server's default null handling, a
            ' NULL field makes the whole string NULL, so that row does not match.
            .Append("		actPayVisa PV ON PV.acmYear=@parCsmYear AND CD2.csmSourKeys=	  " & vbCrLf)
            .Append("		        LTRIM(PV.acmYear)+':'+ LTRIM(PV.acmNo)" & vbCrLf)
            .Append("						 +':'+LTRIM(PV.acvNo)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acmNo1)+':'+LTRIM(PV.acvNo1)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acmNo2)+':'+LTRIM(PV.acvNo2)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acpPayYear)+':'+ LTRIM(PV.acpPayNo)" & vbCrLf)
            .Append("						 +':'+LTRIM(PV.acvSubNo)" & vbCrLf)
            .Append("						 +':0:0:'+ LTRIM(PV.acmNoPrv) " & vbCrLf)
            .Append("		JOIN actPay P ON P.acmYear=@parCsmYear" & vbCrLf)
            ' The payment is found under acmNoPrv when it is set, otherwise under acmNo.
            .Append("					AND PV.acmYear=P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo)=P.acmNo" & vbCrLf)
            .Append("					AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo" & vbCrLf)

            .Append("  WHERE CD2.csmYear=@parCsmYear And CD2.csmNo=@parCsmNo " & vbCrLf)
        End With

        Dim objP As New MyDBTools.DBBaseTool.ParameterCollection
        ' The year is sent as SmallInt and the number as Int, so both must fit those ranges.
        objP.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", intDefCsmYear, SqlDbType.SmallInt))
        objP.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmNo", intDefCsmNo, SqlDbType.Int))
        Return CStr(MyDBTools.DBSQLTool.GetDBVal(strSQL_GetAcpBatchMemo.ToString(), objP))
    End Function
    Protected Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click


        Dim strSQL_UpdateAcpBatchMemo As New System.Text.StringBuilder()
        With strSQL_UpdateAcpBatchMemo
            .Append(" --更新ActPay資料表 " & Environment.NewLine)
            ' The new memo is the new batch text plus the old memo with the old batch text removed
            ' from its start. For example, memo "ABtravel", old batch "AB" and new "XY" give
            ' "XYtravel". A memo not starting with the old batch text keeps all of it: "travel"
            ' also gives "XYtravel". In the CASE, acpBatchMemo is still the old value, because SET
            ' expressions read the row before the update.
            .Append(" UPDATE actPay SET acpMemo = @parAcpBatchMemo + " & Environment.NewLine)
            .Append(" (CASE WHEN LEFT(acpMemo, LEN(acpBatchMemo))=acpBatchMemo " & Environment.NewLine)
            .Append(" 		THEN   RIGHT(acpMemo, LEN(acpMemo)-LEN(acpBatchMemo)) " & Environment.NewLine)
            .Append(" 		ELSE " & Environment.NewLine)
            .Append(" 			acpMemo " & Environment.NewLine)
            .Append(" END) " & Environment.NewLine)
            .Append(" , acpBatchMemo = @parAcpBatchMemo " & Environment.NewLine)
            .Append(" FROM cashDtl2 CD2 " & vbCrLf)
            .Append("   JOIN " & vbCrLf)
            .Append("		actPayVisa PV ON PV.acmYear=@parCsmYear AND CD2.csmSourKeys=	  " & vbCrLf)
            .Append("		        LTRIM(PV.acmYear)+':'+ LTRIM(PV.acmNo)" & vbCrLf)
            .Append("						 +':'+LTRIM(PV.acvNo)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acmNo1)+':'+LTRIM(PV.acvNo1)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acmNo2)+':'+LTRIM(PV.acvNo2)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acpPayYear)+':'+ LTRIM(PV.acpPayNo)" & vbCrLf)
            .Append("						 +':'+LTRIM(PV.acvSubNo)" & vbCrLf)
            .Append("						 +':0:0:'+ LTRIM(PV.acmNoPrv) " & vbCrLf)
            .Append("		JOIN actPay P ON P.acmYear=@parCsmYear" & vbCrLf)
            .Append("					AND PV.acmYear=P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo)=P.acmNo" & vbCrLf)
            .Append("					AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo" & vbCrLf)

            .Append("  WHERE CD2.csmYear=@parCsmYear And CD2.csmNo=@parCsmNo " & vbCrLf)

            ' actMain is updated the same way, only for main records of kind 'Other' or 'Trl1'
            ' that share acmYear and acmNo with a linked payment. The join does not read the memo
            ' columns changed by the first statement, so the order of the two statements does not
            ' change which rows match.
            .Append(" --更新actMain資料表 " & Environment.NewLine)
            .Append("; UPDATE actMain SET acmMemo = @parAcpBatchMemo +  " & Environment.NewLine)
            .Append(" (CASE WHEN LEFT(actMain.acmMemo, LEN(actMain.acmBatchMemo))=actMain.acmBatchMemo " & Environment.NewLine)
            .Append(" 		THEN  RIGHT(actMain.acmMemo, LEN(actMain.acmMemo)-LEN(actMain.acmBatchMemo)) " & Environment.NewLine)
            .Append(" 		ELSE " & Environment.NewLine)
            .Append(" 			actMain.acmMemo " & Environment.NewLine)
            .Append(" END) " & Environment.NewLine)
            .Append(" , acmBatchMemo = @parAcpBatchMemo " & Environment.NewLine)
            .Append(" FROM cashDtl2 CD2 " & vbCrLf)
            .Append("   JOIN " & vbCrLf)
            .Append("		actPayVisa PV ON PV.acmYear=@parCsmYear AND CD2.csmSourKeys=	  " & vbCrLf)
            .Append("		        LTRIM(PV.acmYear)+':'+ LTRIM(PV.acmNo)" & vbCrLf)
            .Append("						 +':'+LTRIM(PV.acvNo)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acmNo1)+':'+LTRIM(PV.acvNo1)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acmNo2)+':'+LTRIM(PV.acvNo2)" & vbCrLf)
            .Append("						 +':'+ LTRIM(PV.acpPayYear)+':'+ LTRIM(PV.acpPayNo)" & vbCrLf)
            .Append("						 +':'+LTRIM(PV.acvSubNo)" & vbCrLf)
            .Append("						 +':0:0:'+ LTRIM(PV.acmNoPrv) " & vbCrLf)
            .Append("		JOIN actPay P ON P.acmYear=@parCsmYear" & vbCrLf)
            .Append("					AND PV.acmYear=P.acmYear AND ISNULL(PV.acmNoPrv, PV.acmNo)=P.acmNo" & vbCrLf)
            .Append("					AND PV.acpPayYear=P.acpPayYear AND PV.acpPayNo=P.acpPayNo" & vbCrLf)

            .Append("  WHERE CD2.csmYear=@parCsmYear And CD2.csmNo=@parCsmNo " & vbCrLf)
            .Append("      AND actMain.acmYear=P.acmYear AND actMain.acmNo=P.acmNo " & Environment.NewLine)
            .Append("      AND actMain.acmKidNum In ('Other', 'Trl1') " & Environment.NewLine)
        End With

        Dim objP As New MyDBTools.DBBaseTool.ParameterCollection
        objP.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmYear", intDefCsmYear, SqlDbType.SmallInt))
        objP.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parCsmNo", intDefCsmNo, SqlDbType.Int))
        ' The textbox text is sent as-is; an empty box removes the old batch text from every
        ' matched memo.
        objP.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parAcpBatchMemo", TBBatchAcpMemo.Text, SqlDbType.NVarChar))

        ' Both statements run as one command; any database error is shown to the user as its
        ' message.
        Try
            MyDBTools.DBSQLTool.GetDBExec(strSQL_UpdateAcpBatchMemo.ToString(), objP)
            MyWebTools.WebMsgBox.Show("更新成功。")
        Catch ex As Exception
            MyWebTools.WebMsgBox.Show(ex.Message)
        End Try


    End Sub
End Class
