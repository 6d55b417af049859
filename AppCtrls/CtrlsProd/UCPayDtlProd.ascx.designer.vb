Partial Public Class UCPayDtlProd
    Protected WithEvents RPProd As Global.System.Web.UI.WebControls.Repeater
End Class
