' With AutoBidLeftToBudget = 1 the pass of a procurement act's first payment returns its surplus to the budget
' (act 10: act 60,000 less contract 40,000 on the visa line's key D01/P01/02).
Public Class Surplus
    Implements IClassFixture(Of Surplus.SettingOn)
    ''' <summary>
    ''' Budget key of act 10's visa line: year 115, department D01, plan P01, outlay 02, source 1.
    ''' strAdj sums act 10's gbgtBudget rows under that key and is NULL when there are none.
    ''' </summary>
    Private Const strKey As String = " Where bgtYear=115 And depNo='D01' And codCodeVer=1 And codPlanCode='P01' And oulOutlayCode='02' And bgsCode='1'"
    Private Const strAdj As String = "Select Sum(gbgMoney) From gbgtBudget" & strKey & " And acmNo=10"

    ''' <summary>
    ''' Switches AutoBidLeftToBudget on for the whole class through SiteSetting. The shipped
    ''' web.config is written back after the class's last test.
    ''' </summary>
    Public Class SettingOn
        Inherits SiteSetting
        Public Sub New()
            MyBase.New("AutoBidLeftToBudget")
        End Sub
    End Class

    <Fact> Public Sub PassAddsTheSurplusAndUnPassRemovesIt()
        Using New ActRows(10)
            Dim objSite As Site = Approvals.OpenAct("M02", "1150010")
            Approvals.Tick(objSite, "CBAccPassFlag", True)
            ' The pass must add 60,000 − 40,000 = 20,000 under the key. Unticking must remove
            ' those rows, so the sum returns to NULL.
            Assert.Equal(20000D, Site.Scalar(strAdj))
            Approvals.Tick(objSite, "CBAccPassFlag", False)
            Assert.Equal(DBNull.Value, Site.Scalar(strAdj))
        End Using
    End Sub

    <Fact> Public Sub DeletingThePaymentRemovesTheSurplus()
        Using New ActRows(10)
            Dim objSite As Site = Approvals.OpenAct("M02", "1150010")
            Approvals.Tick(objSite, "CBAccPassFlag", True)
            Assert.Equal(20000D, Site.Scalar(strAdj))
            ' Deleting the passed payment must take its surplus rows with it.
            objSite.Post("BtnDelete=x")
            Assert.Equal(0, CInt(Site.Scalar("Select Count(*) From actPay Where acmYear=115 And acmNo=10")))
            Assert.Equal(DBNull.Value, Site.Scalar(strAdj))
        End Using
    End Sub

    <Fact> Public Sub PassLeavingTheBudgetOverspentIsRefused()
        ' The budget under the key is lowered to 5000 so the pass would overspend it, and Finally
        ' restores the old amount. The pass must then be refused, leave the payment and its lines
        ' unpassed, and write no surplus.
        Dim objBudget As Object = Site.Scalar("Select bgtMoney From bgtBudget" & strKey)
        Site.Exec("Update bgtBudget Set bgtMoney=5000" & strKey)
        Try
            Using New ActRows(10)
                Dim objSite As Site = Approvals.OpenAct("M02", "1150010")
                Approvals.Tick(objSite, "CBAccPassFlag", True)
                Assert.Contains("預算不足", objSite.Html)
                Assert.Equal(DBNull.Value, Site.Scalar(strAdj))
                Assert.Equal("0", Approvals.PayRow(10)("acpPassFlag"))
                Assert.Equal(0, CInt(Site.Scalar("Select Count(*) From actVisa Where acmYear=115 And acmNo=10 And acvPassFlag='1'")))
            End Using
        Finally
            Site.Exec("Update bgtBudget Set bgtMoney=" & objBudget & strKey)
        End Try
    End Sub
End Class
