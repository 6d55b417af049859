Partial Public Class CtrlPayGrpItemData
    Protected WithEvents CBLItems As Global.System.Web.UI.WebControls.CheckBoxList
End Class
