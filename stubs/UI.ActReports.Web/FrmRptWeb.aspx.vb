' Stand-in for the suite's reports program: renders no report, shows which one was asked for and with which keys.
Namespace Stubs
    Public Class FrmRptWeb
        Inherits System.Web.UI.Page

        Protected LTKeys As Literal

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            Dim strHtml As String = "<h3>rptflag: " & Server.HtmlEncode(Request.QueryString("rptflag") & "") & "</h3><table border=""1"">"
            For Each strKey As String In Request.QueryString.AllKeys
                strHtml &= "<tr><td>" & Server.HtmlEncode(strKey & "") & "</td><td>" & Server.HtmlEncode(Request.QueryString(strKey) & "") & "</td></tr>"
            Next
            LTKeys.Text = strHtml & "</table>"
        End Sub
    End Class
End Namespace
