<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="MIS_FormUpdateAcpMemo.aspx.vb" Inherits="UI.TrlBatch.Web.FrmUpdateAcpMemo" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>整批暫付款用途說明</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr><td>批號</td><td><asp:Label ID="lbCsmBatchNo" runat="server" /></td></tr>
            <tr><td>用途說明</td><td><asp:TextBox ID="TBBatchAcpMemo" runat="server" Columns="60" /></td></tr>
        </table>
        <asp:Button ID="BtnSave" runat="server" Text="儲存" />
    </form>
</body>
</html>
