' Stand-in for the suite's sign-in service: the user types who they are, the page sets the Session keys
' the payment pages read and lists the menus of sysMenu as links to FrmActPay.
Namespace Stubs
    Public Class FrmSignIn
        Inherits System.Web.UI.Page

        Protected TBUserNo, TBUserName, TBUnitNo, TBUnitName, TBTeamNo, TBTeamName, TBRankNo, TBLevel, TBYear, TBMonth, TBLackDate As TextBox
        Protected WithEvents BtnSignIn As Button
        Protected LTMenu As Literal

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            If Not IsPostBack Then
                TBYear.Text = Today.Year - 1911
                TBMonth.Text = Today.Month
            End If
        End Sub

        Private Sub BtnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnSignIn.Click
            Session("Default_Year") = CInt(TBYear.Text)
            Session("Default_Month") = CInt(TBMonth.Text)
            Session("Default_UnitNo") = TBUnitNo.Text
            Session("Default_UnitName") = TBUnitName.Text
            Session("Default_UserNo") = TBUserNo.Text
            Session("Default_UserName") = TBUserName.Text
            Session("Default_RankNo") = TBRankNo.Text
            Session("default_TeamNo") = TBTeamNo.Text
            Session("default_TeamName") = TBTeamName.Text
            Session("default_Level") = TBLevel.Text
            Session("Login_UnitNo") = TBUnitNo.Text
            Session("Login_UnitName") = TBUnitName.Text
            Session("Login_UserNo") = TBUserNo.Text
            Session("Login_UserName") = TBUserName.Text
            Session("LackDate") = TBLackDate.Text

            Dim strHtml As String = ""
            For Each objRow As DataRow In MyDBTools.DBSQLTool.GetDBTable("Select PK_MnuNo, mnuName From sysMenu Order By PK_MnuNo", Nothing).Rows
                strHtml &= "<li><a href=""../../src/FrmActPay.aspx?MenuID=" & Server.UrlEncode(objRow.Item("PK_MnuNo") & "") & """>" & Server.HtmlEncode(objRow.Item("PK_MnuNo") & " " & objRow.Item("mnuName")) & "</a></li>"
            Next
            LTMenu.Text = "<ul>" & strHtml & "</ul>"
        End Sub
    End Class
End Namespace
