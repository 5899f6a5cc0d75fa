<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="UCCashDtl2.ascx.vb" Inherits="UI.TrlBatch.Web.UC.UCCashDtl2" %>
<asp:DataGrid ID="DGCashDtl2" runat="server" AutoGenerateColumns="False" DataKeyField="csdNo">
    <Columns>
        <asp:TemplateColumn HeaderText="核撥"><ItemTemplate><asp:CheckBox ID="CBdgSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="csdNo" HeaderText="項次" />
        <asp:TemplateColumn HeaderText="動支編號"><ItemTemplate><%# Eval("acmWordNum") %>-<%# Eval("acmNo1") %>-<%# Eval("acpPayNo") %></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="AcpTrlEmpName" HeaderText="出差人" />
        <asp:BoundColumn DataField="acdTrlDate" HeaderText="出差起日" DataFormatString="{0:yyyy/MM/dd}" />
        <asp:BoundColumn DataField="acdTrlEDate" HeaderText="出差迄日" DataFormatString="{0:yyyy/MM/dd}" />
        <asp:BoundColumn DataField="PlanName" HeaderText="計畫" />
        <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
        <asp:BoundColumn DataField="acvMoney" HeaderText="金額" DataFormatString="{0:#,0}" />
        <asp:BoundColumn DataField="acvMemo" HeaderText="摘要" />
        <asp:BoundColumn DataField="csmPassFlag" HeaderText="已核撥" />
    </Columns>
</asp:DataGrid>
