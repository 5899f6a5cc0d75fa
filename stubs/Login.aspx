<%@ Page Language="vb" %>
<%-- Stand-in for the portal's sign-in, which is not here: any user name signs in; the accounting year (ROC) and month go into the session. --%>
<script runat="server">
    Protected Sub Page_Load(sender As Object, e As EventArgs)
        If Not IsPostBack Then
            TBYear.Text = Now.Year - 1911
            TBMonth.Text = Now.Month
        End If
    End Sub

    Protected Sub BtnLogin_Click(sender As Object, e As EventArgs)
        MySessionTools.SessionManager.Login_UserName = TBUserName.Text
        MySessionTools.SessionManager.Default_Year = Val(TBYear.Text)
        MySessionTools.SessionManager.Default_Month = Val(TBMonth.Text)
        FormsAuthentication.SetAuthCookie(TBUserName.Text, False)
        Response.Redirect(If(Request.QueryString("ReturnUrl"), "FrmBatchTrl.aspx"))
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>登入</title></head>
<body>
    <form id="form1" runat="server">
        使用者 <asp:TextBox ID="TBUserName" runat="server" /><br />
        會計年度 <asp:TextBox ID="TBYear" runat="server" /><br />
        月份 <asp:TextBox ID="TBMonth" runat="server" /><br />
        <asp:Button ID="BtnLogin" runat="server" Text="登入" OnClick="BtnLogin_Click" />
    </form>
</body>
</html>
