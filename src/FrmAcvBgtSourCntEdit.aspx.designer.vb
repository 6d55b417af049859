Option Strict Off
Option Explicit On


Partial Public Class FrmAcvBgtSourCntEdit

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ctl_AcvBgtSourCnt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents ctl_AcvBgtSourCnt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''移動宣告至設計工具檔案。
    '''</remarks>
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
End Class
