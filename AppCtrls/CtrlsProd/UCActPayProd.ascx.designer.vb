Partial Public Class UCActPayProd
    Protected WithEvents LBFac As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LBMoney As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LBQty As Global.System.Web.UI.WebControls.Label
    Protected WithEvents LBQuot As Global.System.Web.UI.WebControls.Label
End Class
