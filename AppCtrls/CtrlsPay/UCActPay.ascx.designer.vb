Partial Public Class UCActPay
    Protected WithEvents DDLPayNo As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents TBAcpMarkDate As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LBAcpMoney As Global.System.Web.UI.WebControls.Label
    Protected WithEvents TBAcpMemo As Global.System.Web.UI.WebControls.TextBox
End Class
