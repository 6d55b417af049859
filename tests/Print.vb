' Print opens the reports program with the chosen report and the act's keys.
Public Class Print
    ''' <summary>
    ''' Signs in, opens menu M01's list and searches for word number 1150001 through the search
    ''' box's post-back. This leaves act 1 open for both tests.
    ''' </summary>
    Private Shared Function OpenAct1() As Site
        Dim objSite As Site = Site.SignIn("TBYear=115", "TBMonth=12")
        objSite.Open("/src/FrmActPay.aspx?MenuID=M01&acmkidnum=P1")
        objSite.PostBack("TBSearchSql", , "TBSearchSql", "1150001")
        Return objSite
    End Function

    <Fact>
    Public Sub PrintOpensChosenReport()
        Dim objSite As Site = OpenAct1()
        objSite.Post("DDLReport=PayList", "BtnPrint=列印")
        Dim m As Match = Regex.Match(objSite.Html, "window\.open\('\.\./(UI\.ActReports\.Web/FrmRptWeb\.aspx\?[^']*)'")
        ' The report URL carries the chosen report, then the act's keys, then the payment's keys:
        ' act 1 of year 115 and payment 1 of year 115.
        Assert.Equal("UI.ActReports.Web/FrmRptWeb.aspx?rptflag=PayList&acmyear=115&acmNo=1&acmwordnum=1150001&acmNo1=0&acpPayYear=115&acpPayNo=1", m.Groups(1).Value)
        objSite.Open("/" & m.Groups(1).Value)
        ' The reports page echoes its parameters, so opening the URL proves the report program
        ' receives them.
        Assert.Contains("rptflag: PayList", objSite.Html)
        Assert.Contains("<td>acmwordnum</td><td>1150001</td>", objSite.Html)
    End Sub

    <Fact>
    Public Sub PrintWithoutReportAsksForOne()
        Dim objSite As Site = OpenAct1()
        ' With no report chosen, the page must alert and open no window.
        objSite.Post("DDLReport=", "BtnPrint=列印")
        Assert.Contains("alert('請選擇列印報表檔案。')", objSite.Html)
        Assert.DoesNotContain("'_blank'", objSite.Html)
    End Sub
End Class
