Option Strict On
Option Explicit On


Partial Public Class FrmUpdateAcpMemo

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，請將程式碼動作從 [設計] 檢視移到 [程式碼]。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''lbCsmBatchNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，請將程式碼動作從 [設計] 檢視移到 [程式碼]。
    '''</remarks>
    Protected WithEvents lbCsmBatchNo As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBBatchAcpMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，請將程式碼動作從 [設計] 檢視移到 [程式碼]。
    '''</remarks>
    Protected WithEvents TBBatchAcpMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告位置，請將程式碼動作從 [設計] 檢視移到 [程式碼]。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button
End Class
