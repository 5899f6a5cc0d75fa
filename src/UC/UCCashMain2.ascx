<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="UCCashMain2.ascx.vb" Inherits="UI.TrlBatch.Web.UC.UCCashMain2" %>
<table>
    <tr><td>批號</td><td><asp:Label ID="LBCsmBatchNo" runat="server" /></td>
        <td>類別</td><td><asp:TextBox ID="TBCsmKind" runat="server" Columns="6" /></td></tr>
    <tr><td>起日</td><td><asp:TextBox ID="TBCsmSDate" runat="server" Columns="10" /></td>
        <td>迄日</td><td><asp:TextBox ID="TBCsmEDate" runat="server" Columns="10" /></td></tr>
    <tr><td>說明</td><td colspan="3"><asp:TextBox ID="TBCsmMemo" runat="server" Columns="50" /></td></tr>
    <tr><td>筆數</td><td><asp:Label ID="LBCsmCnt" runat="server" /></td>
        <td>金額</td><td><asp:Label ID="LBCsmMoney" runat="server" /></td></tr>
</table>
