' The two dialog pages, FrmAcvBgtSourCntEdit (budget-source count of a visa line) and FrmSearchPay.
Public Class Dialogs
    Private Const strCntWhere As String = " Where acmYear=115 And acmNo=1 And acvNo=1"

    ''' <summary>
    ''' Returns the value attributes of a named select's options in page order, so a test can
    ''' compare a dropdown's whole list. The non-greedy Singleline match stops at that select's own
    ''' closing tag. A page without the select yields an empty array.
    ''' </summary>
    Private Shared Function Options(ByVal objSite As Site, ByVal strName As String) As String()
        Dim strSelect As String = Regex.Match(objSite.Html, "<select name=""" & strName & """.*?</select>", RegexOptions.Singleline).Value
        Return Regex.Matches(strSelect, "value=""([^""]*)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    <Fact>
    Public Sub CountEditShowsAndSavesCount()
        ' The stored count is read before the page changes it, so the Finally block can write it
        ' back whichever assertion fails.
        Dim objOld As Object = Site.Scalar("Select acvBgtSourCnt From actVisa" & strCntWhere)
        Try
            Dim objSite As Site = Site.SignIn("TBYear=115")
            objSite.Open("/src/FrmAcvBgtSourCntEdit.aspx?acmYear=115&acmNo=1&acvNo=1")
            ' Before any post, the dialog must show the count already stored for that line.
            Assert.Equal(objOld.ToString, objSite.Value("ctl_AcvBgtSourCnt"))
            objSite.Post("ctl_AcvBgtSourCnt=5", "btnSave=存檔")
            Assert.Equal(5, CInt(Site.Scalar("Select acvBgtSourCnt From actVisa" & strCntWhere)))
            ' After saving, the page answers with script that hands the new count to fnGetInfo and
            ' closes the window. The next check makes sure the page also defines that function.
            Assert.Contains("fnGetInfo('5');window.close();", objSite.Html)
            Assert.Contains("function fnGetInfo(", objSite.Html)
            ' A count that is not a number is still saved, and it is stored as 0.
            objSite.Post("ctl_AcvBgtSourCnt=abc", "btnSave=存檔")
            Assert.Equal(0, CInt(Site.Scalar("Select acvBgtSourCnt From actVisa" & strCntWhere)))
        Finally
            Site.Exec("Update actVisa Set acvBgtSourCnt=" & CInt(objOld) & strCntWhere)
        End Try
    End Sub

    <Theory>
    <InlineData("2", True)>
    <InlineData("3", True)>
    <InlineData("1", False)>
    Public Sub SearchListsDepartmentsByMode(ByVal strMod As String, ByVal bolAll As Boolean)
        Dim objSite As Site = Site.SignIn("TBYear=115")
        objSite.Open("/src/FrmSearchPay.aspx?mod=" & strMod)
        Assert.Equal(If(bolAll, {"", "D01", "D02", "D03"}, {"D01"}), Options(objSite, "DDLBgtDep"))
    End Sub

    <Fact>
    Public Sub SearchDepartmentRefillsPlansAndPlanRefillsOutlays()
        Dim objSite As Site = Site.SignIn("TBYear=115")
        objSite.Open("/src/FrmSearchPay.aspx?mod=2")
        ' Choosing a department posts back and refills the plan list with only that department's
        ' plans, each value prefixed with "1:".
        objSite.PostBack("DDLBgtDep", , "DDLBgtDep", "D03")
        Assert.Equal({"", "1:P31"}, Options(objSite, "DDLPlan"))
        objSite.PostBack("DDLBgtDep", , "DDLBgtDep", "D01")
        Assert.Equal({"", "1:P01", "1:P02"}, Options(objSite, "DDLPlan"))
        ' The plan's post-back is built by hand so the outlay chosen earlier stays in the body.
        ' The outlay list must still be rebuilt from plan P02, leaving outlay 03 alone.
        objSite.Post("__EVENTTARGET=DDLPlan", "__EVENTARGUMENT=", "DDLOul=1:01", "DDLPlan=1:P02")   ' the plan, not the outlay chosen before
        Assert.Equal({"", "1:03"}, Options(objSite, "DDLOul"))
    End Sub
End Class
