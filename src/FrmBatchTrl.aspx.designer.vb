Partial Public Class FrmBatchTrl

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ctl_csmPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents ctl_csmPassDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBAccPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents CBAccPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UCCashMain21 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents UCCashMain21 As Global.System.Web.UI.UserControl

    '''<summary>
    '''TBSessionID 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBSessionID As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''btnEditDetail 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnEditDetail As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''UCCashDtl21 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents UCCashDtl21 As Global.System.Web.UI.UserControl

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''btnDetailPass 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnDetailPass As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ctl_WhereSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents ctl_WhereSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''ctl_OrderSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents ctl_OrderSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''ctl_DtlPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents ctl_DtlPassFlag As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''btnReLoad 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnReLoad As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''DDLSortMonth 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改前，請先將欄位宣告從設計工具檔移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents DDLSortPassFlag As Global.System.Web.UI.WebControls.DropDownList
End Class
