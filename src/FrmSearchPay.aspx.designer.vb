Option Strict On
Option Explicit On


Partial Public Class FrmSearchPay

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DDLAccKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLAccKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBgtSource 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLBgtSource As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLBgtDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLBgtDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLWorkDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLWorkDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLWorkUnit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLWorkUnit As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLMonth 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLPlan 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLPlan As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLOul 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLOul As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLPayKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLPayKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''TBStaff 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBStaff As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcvMemo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBAcvMemo As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBacvMoney 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBacvMoney As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBAcmWordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents TBAcmWordNum As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DDLFinalKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLFinalKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLLevelKind 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents DDLLevelKind As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''BtnOK 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents BtnOK As Global.System.Web.UI.HtmlControls.HtmlInputButton
End Class
