' Stand-in for the third-party ComponentArt Calendar control: a plain control that renders nothing.
' The page only declares it (UCDate); no member of it is called.
Namespace ComponentArt.Web.UI
    Public Class Calendar
        Inherits System.Web.UI.WebControls.WebControl
    End Class
End Namespace
