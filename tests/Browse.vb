' FrmActPay opens and browses (list, filters, sort, pages, select, find, search, menu, session, lock date).
Public Class Browse
    Private Shared Function Open(ByVal strMenu As String, ParamArray aryPairs() As String) As Site
        ' The extra pairs go to sign-in after year and month, as with TBLevel and TBLackDate in
        ' the lock-date test.
        Dim objSite As Site = Site.SignIn({"TBYear=115", "TBMonth=12"}.Concat(aryPairs).ToArray())
        objSite.Open("/src/FrmActPay.aspx?MenuID=" & strMenu & "&acmkidnum=P1")
        Return objSite
    End Function

    Private Shared Function Grid(ByVal objSite As Site) As String
        ' Singleline lets ".*?" cross line breaks. The lazy match ends at the first closing table
        ' tag after the grid starts.
        Return Regex.Match(objSite.Html, "<table[^>]*id=""DataGrid1"".*?</table>", RegexOptions.Singleline).Value
    End Function

    ' The word numbers of the grid's rows, in order
    Private Shared Function Rows(ByVal objSite As Site) As String()
        Return Regex.Matches(Grid(objSite), "LBdgAcmWordNum_\d+"">([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Function Count(ByVal objSite As Site) As String
        ' This gives an empty string when the count label is absent, because a failed match's
        ' group value is "".
        Return Regex.Match(objSite.Html, "id=""LBRecordCnt"">([^<]*)<").Groups(1).Value
    End Function

    Private Shared Function Enabled(ByVal objSite As Site, ByVal strName As String) As Boolean
        ' A field that is not on the page counts as enabled, since the empty match contains no
        ' "disabled".
        Return Not Regex.Match(objSite.Html, "<input[^>]*name=""" & strName & """[^>]*>").Value.Contains("disabled")
    End Function

    <Fact>
    Public Sub ListsDepartmentActsOfMonthWithCount()
        Dim objSite As Site = Open("M01")
        ' The count is 10, but the grid shows a page of five, newest first. The other five acts
        ' appear on the second page in PagerShowsSecondPage.
        Assert.Equal("10", Count(objSite))
        Assert.Equal({"1150013", "1150012", "1150011", "1150010", "1150008"}, Rows(objSite))
        Assert.Equal("12", objSite.Value("DDLSortMonth"))
        Assert.Equal("D01", objSite.Value("DDLSortDep"))
        Assert.DoesNotContain("D02", Regex.Match(objSite.Html, "<select name=""DDLSortDep"".*?</select>", RegexOptions.Singleline).Value)
        objSite.Open("/src/FrmActPay.aspx?MenuID=M01")   ' the menu's AcmKidNum stands when the address gives none
        Assert.Equal("10", Count(objSite))
    End Sub

    <Fact>
    Public Sub MonthAndPassStateRefilter()
        Dim objSite As Site = Open("M01")
        objSite.PostBack("DDLSortMonth", , "DDLSortMonth", "11")
        Assert.Equal("2", Count(objSite))
        ' Act 3 is listed twice, once for each of its payments in month 11, as the "1150003-2"
        ' search below shows.
        Assert.Equal({"1150003", "1150003"}, Rows(objSite))
        ' The month filter of 11 stays in force while the pass-state list changes, so the counts
        ' are within that month.
        objSite.PostBack("DDLSortPassFlag", , "DDLSortPassFlag", "1")
        Assert.Equal("1", Count(objSite))
        Assert.Contains("文具第一批", Grid(objSite))
        objSite.PostBack("DDLSortPassFlag", , "DDLSortPassFlag", "0")
        Assert.Equal("0", Count(objSite))
    End Sub

    <Fact>
    Public Sub HeaderSortsUpAndDown()
        Dim objSite As Site = Open("M01")
        ' Row ctl01 is the header, and its first link sorts by act number. The first click sorts
        ' up (▲, oldest first), the second down (▼).
        objSite.PostBack("DataGrid1$ctl01$ctl00")
        Assert.Contains("動支編號▲", Grid(objSite))
        Assert.Equal("1150001", Rows(objSite)(0))
        objSite.PostBack("DataGrid1$ctl01$ctl00")
        Assert.Contains("動支編號▼", Grid(objSite))
        Assert.Equal("1150013", Rows(objSite)(0))
    End Sub

    <Fact>
    Public Sub PagerShowsSecondPage()
        Dim objSite As Site = Open("M01")
        ' The pager row ctl00 holds the link to page two. That page must be opened before
        ' selecting act 1, which is not on page one.
        objSite.PostBack("DataGrid1$ctl00$ctl01")
        Assert.Equal({"1150007", "1150006", "1150005", "1150002", "1150001"}, Rows(objSite))
    End Sub

    <Fact>
    Public Sub SelectingRowShowsActAndPayment()
        Dim objSite As Site = Open("M01")
        objSite.PostBack("DataGrid1$ctl00$ctl01")
        ' The row's control id is taken from the grid, and that row's first link (ctl00) is posted
        ' to select it.
        Dim strRow As String = Regex.Match(Grid(objSite), "DataGrid1_(ctl\d+)_LBdgAcmWordNum_\d+"">1150001<").Groups(1).Value
        objSite.PostBack("DataGrid1$" & strRow & "$ctl00")
        Assert.Equal("1150001", objSite.Value("TBAcmWordNum"))
        Assert.Equal("115/12/01", objSite.Value("TBAcmMarkDate"))
        Assert.Equal("100,000", objSite.Value("TBAcmMoney"))
        Assert.Matches("id=""CBSeparateFlag""[^>]*checked", objSite.Html)
        Assert.Equal("1", objSite.Value("DDLPayNo$"))
        For Each strShown As String In {"value=""桌椅第一期""", "value=""桌子""", "LBTotal"">30,000<", "value=""辦公桌""", "LBFac"">大同家具行<"}
            Assert.Contains(strShown, objSite.Html)
        Next
        Assert.Equal(2, Regex.Matches(objSite.Html, "CBLItems_\d""[^>]*checked").Count)
    End Sub

    <Fact>
    Public Sub FindByWordNumberMovesToAct()
        Dim objSite As Site = Open("M01")
        ' The suffix "-2" names the payment. The page moves the month to 11 and marks that
        ' payment's row as selected.
        objSite.PostBack("TBSearchSql", , "TBSearchSql", "1150003-2")
        Assert.Equal("1150003", objSite.Value("TBAcmWordNum"))
        Assert.Equal("11", objSite.Value("DDLSortMonth"))
        ' Whitespace is collapsed so the pattern can span the markup. The tempered group keeps the
        ' match inside one table row.
        Assert.Matches("class=""sel"">\s*<td>V</td>(?:(?!</tr>).)*文具第二批", Regex.Replace(objSite.Html, "\s+", " "))
        objSite.PostBack("TBSearchSql", , "TBSearchSql", "1159999")
        Assert.Contains("alert('查無此動支編號。')", objSite.Html)
    End Sub

    <Fact>
    Public Sub SearchDialogConditionFilters()
        Dim objSite As Site = Open("M01")
        ' The search dialog's conditions travel as one query-string-like value in TBFindSql, so
        ' each value is URL-escaped.
        objSite.PostBack("BtnSearch", , "TBFindSql", "TBMemo=" & Uri.EscapeDataString("文具"))
        Assert.Equal("2", Count(objSite))
        Assert.Equal({"1150003", "1150003"}, Rows(objSite))
        objSite.PostBack("BtnSearch", , "TBFindSql", "DDLMonth=12&DDLOul=1%3A02")
        Assert.Equal({"1150010", "1150001"}, Rows(objSite))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("?MenuID=M99")>
    Public Sub NoOrUnknownMenuIsRefused(ByVal strQuery As String)
        Dim objSite As Site = Site.SignIn()
        objSite.Open("/src/FrmActPay.aspx" & strQuery)
        Assert.Contains("alert('您沒有權限進入此單元。')", objSite.Html)
        Assert.DoesNotContain("DataGrid1", objSite.Html)
    End Sub

    <Fact>
    Public Sub NoSessionAsksToSignIn()
        ' A Site that has not signed in carries no session, so the page must refuse before showing
        ' the grid.
        Dim objSite As New Site
        objSite.Open("/src/FrmActPay.aspx?MenuID=M01&acmkidnum=P1")
        Assert.Contains("alert('請先登入系統。')", objSite.Html)
        Assert.DoesNotContain("DataGrid1", objSite.Html)
    End Sub

    <Fact>
    Public Sub Mode2ListsAllDepartmentsUnitPassedOnly()
        Dim objSite As Site = Open("M02")
        ' An empty department means all departments. Sorting up then lists only the unit-passed
        ' acts, oldest first.
        objSite.PostBack("DDLSortDep", , "DDLSortDep", "")
        objSite.PostBack("DataGrid1$ctl01$ctl00")
        Assert.Equal({"1150001", "1150004", "1150005", "1150007", "1150010"}, Rows(objSite))
        objSite.PostBack("DDLSortDep", , "DDLSortDep", "D02")
        Assert.Equal({"1150004"}, Rows(objSite))
    End Sub

    <Fact>
    Public Sub FinalActWithPaymentRefusesAdd()
        ' No ActRows snapshot covers act 5 here, so the Finally block must restore the flag for
        ' the tests sharing the data.
        Site.Exec("Update actMain Set acmFinalFlag='1' Where acmYear=115 And acmNo=5")
        Try
            Dim objSite As Site = Open("M01")
            objSite.PostBack("TBSearchSql", , "TBSearchSql", "1150005")
            Assert.False(Enabled(objSite, "BtnAdd"))
            Assert.True(Enabled(objSite, "BtnEdit"))
        Finally
            Site.Exec("Update actMain Set acmFinalFlag='0' Where acmYear=115 And acmNo=5")
        End Try
    End Sub

    <Fact>
    Public Sub LockDateDisablesEditDeleteAboveLevel2()
        For Each strLevel As String In {"9", "2"}
            ' The lock date 2026/12/05 falls after act 1's date of 115/12/01, which is 2026/12/01.
            ' Level 9 then loses edit and delete, while level 2 keeps them.
            Dim objSite As Site = Open("M01", "TBLevel=" & strLevel, "TBLackDate=2026/12/05")
            objSite.PostBack("TBSearchSql", , "TBSearchSql", "1150001")
            Assert.Equal(strLevel = "2", Enabled(objSite, "BtnEdit"))
            Assert.Equal(strLevel = "2", Enabled(objSite, "BtnDelete"))
        Next
    End Sub

    ' Pass state: modes 2 and 3 go by the accounting pass, the others by the unit pass (act 1: unit-passed only).
    <Theory>
    <InlineData("M01", "0", "1150005", "1150001")>
    <InlineData("M01", "1", "1150001", "1150005")>
    <InlineData("M02", "0", "1150001", "1150003")>
    <InlineData("M02", "1", "1150003", "1150001")>
    Public Sub PassStateFollowsMode(ByVal strMenu As String, ByVal strFlag As String, ByVal strShown As String, ByVal strHidden As String)
        Dim objSite As Site = Open(strMenu)
        ' The condition is narrowed first so that both acts compared in each case are in the list
        ' before the pass-state filter is applied.
        objSite.PostBack("BtnSearch", , "TBFindSql", "TBAcmWordNum=115000")
        objSite.PostBack("DDLSortPassFlag", , "DDLSortPassFlag", strFlag)
        Assert.Contains(strShown, Rows(objSite))
        Assert.DoesNotContain(strHidden, Rows(objSite))
    End Sub
End Class
