Partial Public Class UCPayVisa
    Protected WithEvents RPVisa As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents LBTotal As Global.System.Web.UI.WebControls.Label
End Class
