<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FrmChooseTrlData.aspx.vb" Inherits="UI.TrlBatch.Web.FrmChooseTrlData" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>選擇差旅資料</title>
    <script type="text/javascript">
        // Hands the chosen set back: the batch page posts its 編輯明細 button back and reads the set from the session.
        function fnOK() {
            if (window.opener && !window.opener.closed) window.opener.__doPostBack('btnEditDetail', '');
            window.close();
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:RadioButton ID="RBBarCode" runat="server" GroupName="SearchMode" Text="條碼" AutoPostBack="True" />
        <asp:RadioButton ID="RBSearch" runat="server" GroupName="SearchMode" Text="篩選" AutoPostBack="True" />
        <table id="tBarCodeSearch" runat="server">
            <tr><td>動支編號條碼</td><td><asp:TextBox ID="TBAcmWordBarCode" runat="server" AutoPostBack="True" /></td></tr>
        </table>
        <table id="tManaulSearch" runat="server">
            <tr><td>工作單位</td><td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
                <td>預算單位</td><td><asp:DropDownList ID="DDLBgtDep" runat="server" /></td></tr>
            <tr><td>經辦人編號</td><td><asp:TextBox ID="TBAcmWorkUserNo" runat="server" /></td>
                <td>動支字號</td><td><asp:TextBox ID="TBacmWordNum" runat="server" /></td></tr>
            <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlan" runat="server" /></td>
                <td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
        </table>
        <asp:Button ID="BtnFilter" runat="server" Text="篩選" />
        <input type="hidden" id="savescrollpos" runat="server" />
        <input type="hidden" id="TBSessionID" runat="server" />
        <h4>待選資料</h4>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateColumn HeaderText="選取">
                    <ItemTemplate>
                        <asp:CheckBox ID="CBdgSelect" runat="server" />
                        <asp:HiddenField ID="ctl_ActKeys" runat="server" Value='<%# Eval("actKeys") %>' />
                        <asp:HiddenField ID="ctl_CsmSourKeys" runat="server" Value='<%# Eval("csmSourKeys") %>' />
                        <asp:HiddenField ID="ctl_csmOrderFlag" runat="server" Value='<%# Eval("csmOrderFlag") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="項次"><ItemTemplate><asp:Label ID="ctl_CsdNo" runat="server" Text='<%# Eval("csdNo") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="動支編號">
                    <ItemTemplate><asp:Label ID="ctl_AcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' />-<asp:Label ID="ctl_acmNo1" runat="server" Text='<%# Eval("acmNo1") %>' />-<asp:Label ID="ctl_acpPayNo" runat="server" Text='<%# Eval("acpPayNo") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="出差人"><ItemTemplate><asp:Label ID="LBdgAcpTrlEmpName" runat="server" Text='<%# Eval("AcpTrlEmpName") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="出差起日"><ItemTemplate><asp:Label ID="LBdgAcdTrlDate" runat="server" Text='<%# Eval("acdTrlDate", "{0:yyyy/MM/dd}") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="出差迄日"><ItemTemplate><asp:Label ID="LBdgAcdTrlEDate" runat="server" Text='<%# Eval("acdTrlEDate", "{0:yyyy/MM/dd}") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="計畫"><ItemTemplate><asp:Label ID="LBdgPlanName" runat="server" Text='<%# Eval("PlanName") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="用途別"><ItemTemplate><asp:Label ID="LBdgOulName" runat="server" Text='<%# Eval("OulName") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="金額"><ItemTemplate><asp:Label ID="LBdgAcvMoney" runat="server" Text='<%# Eval("acvMoney", "{0:#,0}") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="摘要"><ItemTemplate><asp:Label ID="LBdgAcvMemo" runat="server" Text='<%# Eval("acvMemo") %>' /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="Selected" runat="server" Text="加入勾選" />
        <asp:Button ID="SelectedAll" runat="server" Text="全部加入" />
        <asp:Button ID="Remove" runat="server" Text="移除勾選" />
        <asp:Button ID="ReMoveAll" runat="server" Text="全部移除" />
        <input type="button" id="btnOK" runat="server" value="確定" onclick="fnOK();" />
        <h4><asp:Label ID="Label1" runat="server" Text="已選擇資料" /></h4>
        <asp:DataGrid ID="DataGrid2" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:TemplateColumn HeaderText="選取">
                    <ItemTemplate>
                        <asp:CheckBox ID="CBdgSelect" runat="server" />
                        <asp:HiddenField ID="ctl_ActKeys" runat="server" Value='<%# Eval("actKeys") %>' />
                        <asp:HiddenField ID="ctl_CsmSourKeys" runat="server" Value='<%# Eval("csmSourKeys") %>' />
                        <asp:HiddenField ID="ctl_csmOrderFlag" runat="server" Value='<%# Eval("csmOrderFlag") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="項次"><ItemTemplate><asp:Label ID="ctl_CsdNo" runat="server" Text='<%# Eval("csdNo") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="動支編號">
                    <ItemTemplate><asp:Label ID="ctl_AcmWordNum" runat="server" Text='<%# Eval("acmWordNum") %>' />-<asp:Label ID="ctl_acmNo1" runat="server" Text='<%# Eval("acmNo1") %>' />-<asp:Label ID="ctl_acpPayNo" runat="server" Text='<%# Eval("acpPayNo") %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="出差人"><ItemTemplate><asp:Label ID="LBdgAcpTrlEmpName" runat="server" Text='<%# Eval("AcpTrlEmpName") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="出差起日"><ItemTemplate><asp:Label ID="LBdgAcdTrlDate" runat="server" Text='<%# Eval("acdTrlDate", "{0:yyyy/MM/dd}") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="出差迄日"><ItemTemplate><asp:Label ID="LBdgAcdTrlEDate" runat="server" Text='<%# Eval("acdTrlEDate", "{0:yyyy/MM/dd}") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="計畫"><ItemTemplate><asp:Label ID="LBdgPlanName" runat="server" Text='<%# Eval("PlanName") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="用途別"><ItemTemplate><asp:Label ID="LBdgOulName" runat="server" Text='<%# Eval("OulName") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="金額"><ItemTemplate><asp:Label ID="LBdgAcvMoney" runat="server" Text='<%# Eval("acvMoney", "{0:#,0}") %>' /></ItemTemplate></asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="摘要"><ItemTemplate><asp:Label ID="LBdgAcvMemo" runat="server" Text='<%# Eval("acvMemo") %>' /></ItemTemplate></asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
