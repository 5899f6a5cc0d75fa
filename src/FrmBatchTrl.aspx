<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmBatchTrl.aspx.vb" Inherits="UI.TrlBatch.Web.FrmBatchTrl" %>
<%@ Register Src="UC/UCCashMain2.ascx" TagPrefix="uc" TagName="UCCashMain2" %>
<%@ Register Src="UC/UCCashDtl2.ascx" TagPrefix="uc" TagName="UCCashDtl2" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>差旅整批</title>
    <script type="text/javascript">
        // Opens the chooser of travel records for the batch; its OK button posts btnEditDetail back.
        function fnCallEditDtlPage(params) {
            window.open('FrmChooseTrlData.aspx?' + (params || ''), 'ChooseTrlData', 'width=1000,height=700,scrollbars=yes,resizable=yes');
        }
        function fnCallReportMenu(params) {
            window.open('ReportMenu.aspx?' + (params || ''), 'ReportMenu', 'width=600,height=400');
        }
        // Keeps a second click from saving twice while the first postback runs.
        function DisableAfterSubmit() {
            setTimeout(function () { document.getElementById('BtnSave').disabled = true; }, 0);
        }
        // 查詢: the batch-memo keyword that the list looks for in csmMemo.
        function fnAskWhereSql() {
            document.getElementById('ctl_WhereSql').value = prompt('批號說明包含：', '') || '';
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <input type="hidden" id="TBSessionID" runat="server" />
        <input type="hidden" id="ctl_WhereSql" runat="server" />
        <input type="hidden" id="ctl_OrderSql" runat="server" />
        <input type="hidden" id="ctl_DtlPassFlag" runat="server" />
        <div>
            <asp:Button ID="BtnAdd" runat="server" Text="新增" />
            <asp:Button ID="BtnEdit" runat="server" Text="修改" />
            <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
            <asp:Button ID="BtnSave" runat="server" Text="儲存" />
            <asp:Button ID="BtnCancel" runat="server" Text="取消" />
            <asp:Button ID="BtnSearch" runat="server" Text="查詢" OnClientClick="fnAskWhereSql();" />
            <input type="button" id="BtnPrint" runat="server" value="列印" />
            <asp:Button ID="btnDetailPass" runat="server" Text="明細核撥" />
            <asp:Button ID="btnReLoad" runat="server" Text="重新載入清單" />
            <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找批號" onfocus="this.select();" />
        </div>
        <div>
            月份 <asp:DropDownList ID="DDLSortMonth" runat="server" AutoPostBack="True">
                <asp:ListItem Value="" Text="全部" />
                <asp:ListItem Value="1" /><asp:ListItem Value="2" /><asp:ListItem Value="3" /><asp:ListItem Value="4" />
                <asp:ListItem Value="5" /><asp:ListItem Value="6" /><asp:ListItem Value="7" /><asp:ListItem Value="8" />
                <asp:ListItem Value="9" /><asp:ListItem Value="10" /><asp:ListItem Value="11" /><asp:ListItem Value="12" />
            </asp:DropDownList>
            核撥 <asp:DropDownList ID="DDLSortPassFlag" runat="server" AutoPostBack="True">
                <asp:ListItem Value="1" Text="已核撥" />
                <asp:ListItem Value="0" Text="未核撥" />
                <asp:ListItem Value="" Text="全部" />
            </asp:DropDownList>
        </div>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" AllowSorting="True">
            <PagerStyle Mode="NumericPages" />
            <SelectedItemStyle BackColor="#FFFFCC" />
            <Columns>
                <asp:ButtonColumn CommandName="Select" Text="選" />
                <asp:TemplateColumn HeaderText="批號" SortExpression="csmBatchNo">
                    <ItemTemplate>
                        <asp:Label ID="ctl_csmBatchNo" runat="server" Text='<%# Eval("csmBatchNo") %>' />
                        <asp:HiddenField ID="ctl_csmYear" runat="server" Value='<%# Eval("csmYear") %>' />
                        <asp:HiddenField ID="ctl_csmNo" runat="server" Value='<%# Eval("csmNo") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="起日" SortExpression="csmSDate">
                    <ItemTemplate><asp:Label ID="ctl_csmSDate" runat="server" Text='<%# Eval("csmSDate") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="csmEDate" HeaderText="迄日" SortExpression="csmEDate" DataFormatString="{0:yyyy/MM/dd}" />
                <asp:BoundColumn DataField="csmMemo" HeaderText="說明" SortExpression="csmMemo" />
                <asp:BoundColumn DataField="csmKind" HeaderText="類別" SortExpression="csmKind" />
                <asp:BoundColumn DataField="csmCnt" HeaderText="筆數" SortExpression="csmCnt" />
                <asp:BoundColumn DataField="csmMoney" HeaderText="金額" SortExpression="csmMoney" DataFormatString="{0:#,0}" />
                <asp:BoundColumn DataField="csmPassFlag" HeaderText="核撥" SortExpression="csmPassFlag" />
                <asp:BoundColumn DataField="csmPassDate" HeaderText="核撥日" SortExpression="csmPassDate" DataFormatString="{0:yyyy/MM/dd}" />
            </Columns>
        </asp:DataGrid>
        <uc:UCCashMain2 ID="UCCashMain21" runat="server" />
        <div>
            <asp:CheckBox ID="CBAccPassFlag" runat="server" Text="核撥" />
            核撥日期 <asp:TextBox ID="ctl_csmPassDate" runat="server" Columns="10" />
            <asp:Button ID="btnEditDetail" runat="server" Text="編輯明細" />
        </div>
        <uc:UCCashDtl2 ID="UCCashDtl21" runat="server" />
    </form>
</body>
</html>
