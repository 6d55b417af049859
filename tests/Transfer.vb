' With SentVisaDataToAccSys = 1 an accounting pass hands the payment's visa lines to the accounting system's intake (act 11).
Public Class Transfer
    Implements IClassFixture(Of Transfer.SettingOn)
    Private Const strSent As String = "Select Count(*) From accVisaIntake Where acmYear=115 And acmNo=11 And acpPayNo=1 And aviExchNo<>''"

    Public Class SettingOn
        Inherits SiteSetting
        Public Sub New()
            MyBase.New("SentVisaDataToAccSys")
        End Sub
    End Class

    <Fact> Public Sub PassSendsTheLinesAndUnPassTakesThemBack()
        Using New ActRows(11)
            Dim objSite As Site = Approvals.OpenAct("M02", "1150011")
            Approvals.Tick(objSite, "CBAccPassFlag", True)
            Assert.Equal(2, CInt(Site.Scalar(strSent)))
            Approvals.Tick(objSite, "CBAccPassFlag", False)
            Assert.Equal(0, CInt(Site.Scalar(strSent)))
        End Using
    End Sub

    <Fact> Public Sub VoucherRefusesEditAndDelete()
        Using New ActRows(11)
            Dim objSite As Site = Approvals.OpenAct("M02", "1150011")
            Approvals.Tick(objSite, "CBAccPassFlag", True)
            Site.Exec("Update accVisaIntake Set aviVoucherNo='V1' Where acmYear=115 And acmNo=11")
            For Each strBtn As String In {"BtnEdit", "BtnDelete"}
                objSite.Post(strBtn & "=x")
                Assert.Contains("alert('資料已開傳票，無法編輯或刪除。')", objSite.Html)
                Assert.Matches("name=""BtnSave""[^>]*disabled", objSite.Html)
            Next
            Assert.Equal("1", Approvals.PayRow(11)("acpPassFlag"))
            Assert.Equal(2, CInt(Site.Scalar(strSent)))
        End Using
    End Sub
End Class

' Sets one appSetting of the tested site's web.config to "1" for a test class and writes the shipped file back after it.
' A change restarts the application: each waits until a session of before is gone.
Public MustInherit Class SiteSetting
    Implements IDisposable
    Private ReadOnly strFile As String = IO.Path.Combine(Site.WebRoot, "web.config")
    Private ReadOnly aryShipped() As Byte = IO.File.ReadAllBytes(strFile)

    Protected Sub New(ByVal strKey As String)
        Dim strText As String = Text.Encoding.UTF8.GetString(aryShipped)
        If Not strText.Contains(Site.ConnStr.Split(";"c)(0) & ";") Then Throw New Exception(strFile & " is not the tested site's: set ACT_WEB_ROOT")
        Switch(Text.Encoding.UTF8.GetBytes(Text.RegularExpressions.Regex.Replace(strText, "(key=""" & strKey & """ value="")[^""]*", "${1}1")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Switch(aryShipped)
    End Sub

    Private Sub Switch(ByVal aryText() As Byte)
        Dim objSite As Site = Site.SignIn()
        IO.File.WriteAllBytes(strFile, aryText)
        For intTry As Integer = 1 To 60 ' (a request sent while the old application unloads gets no answer for a minute)
            Threading.Thread.Sleep(500)
            If objSite.Open("/src/FrmActPay.aspx?MenuID=M01").Contains("請先登入") Then Exit Sub
        Next
        Throw New Exception("the site did not restart after its web.config changed")
    End Sub
End Class
