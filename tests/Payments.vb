' Adding, editing, cancelling and deleting a payment on FrmActPay in mode 1 (menu M01); acts 6 and 8 only,
' left as the seed has them (no payments) by Clean.

Public Class Payments
    ''' <summary>
    ''' Every table a payment of acts 6 and 8 writes rows into. Clean empties each of them, and the
    ''' delete test expects each to be empty afterwards.
    ''' </summary>
    Private Shared ReadOnly aryTables() As String = {"actPay", "actVisa", "actPayDtlProd", "actPayProd", "actPayAttItem", "actPayStage", "actPayAttPaidFrom"}

    ' Signs in, opens the menu's list and selects the act by its word number (on page 1 or 2).
    Private Shared Function OpenAct(ByVal strWordNum As String, Optional ByVal strMenu As String = "M01") As Site
        Dim objSite As Site = Site.SignIn("TBYear=115", "TBMonth=12")
        objSite.Open("/src/FrmActPay.aspx?MenuID=" & strMenu & "&acmkidnum=P1")
        ' When the word number is not on the list's first page, the pager link posts back to reach
        ' the second page first.
        If Not objSite.Html.Contains(">" & strWordNum & "<") Then objSite.PostBack("DataGrid1$ctl00$ctl01")
        ' Finds the link in the row whose span shows the word number. The link's post-back target
        ' sits between HTML-encoded quotes, and the group captures it.
        Dim m As Match = Regex.Match(objSite.Html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">[^<]+</a></td><td>\s*<span[^>]*>" & strWordNum & "<")
        ' When no row link matches, nothing is posted, and the assertion below decides whether the
        ' act is open.
        If m.Success Then objSite.PostBack(m.Groups(1).Value)
        ' TBAcmWordNum holds the selected act, so this confirms the right act is open before a
        ' test acts on it.
        Assert.Equal(strWordNum, objSite.Value("TBAcmWordNum"))
        Return objSite
    End Function

    ''' <summary>
    ''' Counts the rows of one act of year 115 in the given table.
    ''' </summary>
    Private Shared Function Cnt(ByVal strTable As String, ByVal intAcmNo As Integer) As Integer
        Return CInt(Site.Scalar("Select Count(*) From " & strTable & " Where acmYear=115 And acmNo=" & intAcmNo))
    End Function

    ''' <summary>
    ''' Deletes the rows of acts 6 and 8 from each table in aryTables and resets their final flag
    ''' and date. Each test calls it in Finally, so the next test starts from payment-free acts
    ''' whether this one passed or failed.
    ''' </summary>
    Private Shared Sub Clean()
        For Each strTable As String In aryTables
            Site.Exec("Delete From " & strTable & " Where acmYear=115 And acmNo In (6, 8)")
        Next
        Site.Exec("Update actMain Set acmFinalFlag='0', acmFinalDate=Null Where acmYear=115 And acmNo In (6, 8)")
    End Sub

    ' Payment 1 of act 6: two visa lines (3000, 2000), an item, its procurement record and a tick.
    Private Shared Sub SeedPay6()
        Site.Exec("Insert Into actPay (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpMarkDate, acpMoney, acpMemo, acpPayKind, acpPassFlag, acpUnitPassFlag, acpReadyFlag) Values (115, 6, 0, 115, 1, '2026-12-20', 5000, N'茶水', '0', '0', '0', '0')")
        Site.Exec("Insert Into actVisa (acmYear, acmNo, acvNo, acmNo1, acpPayYear, acpPayNo, acvBgtDepNo, acvAccKind, acvBgtSource, codCodeVer, acvPlanCode, acvOutlayCode, acvMoney, acvMemo, acvBgtSourCnt, acvPrePayFlag) Values " &
                  "(115, 6, 1, 0, 115, 1, 'D01', '1', '1', 1, 'P01', '01', 3000, N'茶葉', 0, '0'), (115, 6, 2, 0, 115, 1, 'D01', '1', '1', 1, 'P02', '03', 2000, N'咖啡', 0, '0')")
        ' The item row: quantity 10 at 300 each makes 3000.
        Site.Exec("Insert Into actPayDtlProd Values (115, 6, 0, 115, 1, 1, N'茶葉', N'茶行', 10, 300, 3000)")
        Site.Exec("Insert Into actPayProd (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, appFac, appMoney, appQty, appQuotFlag) Values (115, 6, 0, 115, 1, N'茶行', 3000, 10, '0')")
        Site.Exec("Insert Into actPayAttItem Values (115, 6, 0, 115, 1, 'A1', 1, '1')")
    End Sub

    <Fact>
    Public Sub AddSavesThePaymentWithItsLines()
        Try
            Dim objSite As Site = OpenAct("1150008")
            ' BtnAdd opens an empty payment form. The save then fills two visa lines, one item and
            ' one tick in a single post.
            objSite.Post("BtnAdd=x")
            objSite.Post("BtnSave=x", "RPVisa$ctl00$TBMoney$=3000", "RPVisa$ctl00$TBMemo$=郵票", "RPVisa$ctl01$TBMoney$=1500", "RPVisa$ctl01$DDLOul$=1:P02:03",
                         "RPProd$ctl00$TBName$=郵票", "RPProd$ctl00$TBQty$=100", "RPProd$ctl00$TBPrice$=30", "CBLItems$0$=1")
            ' The new payment becomes payment 1 of act 8. Its total, 3000 + 1500 = 4500, must
            ' appear with a thousands separator, in actPay and as the sum of its lines.
            Assert.Equal("1", objSite.Value("DDLPayNo$"))
            Assert.Matches("LBAcpMoney"">4,500<", objSite.Html)
            Assert.Equal(4500, CInt(Site.Scalar("Select acpMoney From actPay Where acmYear=115 And acmNo=8 And acpPayNo=1")))
            Assert.Equal(4500, CInt(Site.Scalar("Select Sum(acvMoney) From actVisa Where acmYear=115 And acmNo=8 And acpPayNo=1")))
            Assert.Equal(2, Cnt("actVisa", 8))
            Assert.Equal(1, Cnt("actPayDtlProd", 8))
            Assert.Equal(1, Cnt("actPayAttItem", 8))
        Finally
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub EditStoresTheChangedLineMoney()
        Try
            SeedPay6()
            Dim objSite As Site = OpenAct("1150006")
            objSite.Post("BtnEdit=x")
            ' In edit mode the second visa line shows its seeded 2000.
            Assert.Equal("2000", objSite.Value("RPVisa$ctl01$TBMoney$"))
            ' Only the second line's money is overridden and every other field posts back as
            ' shown, so the total becomes 3000 + 2500 = 5500.
            objSite.Post("BtnSave=x", "RPVisa$ctl01$TBMoney$=2500")
            Assert.Matches("LBAcpMoney"">5,500<", objSite.Html)
            Assert.Equal(2500, CInt(Site.Scalar("Select acvMoney From actVisa Where acmYear=115 And acmNo=6 And acvNo=2")))
            Assert.Equal(5500, CInt(Site.Scalar("Select acpMoney From actPay Where acmYear=115 And acmNo=6 And acpPayNo=1")))
        Finally
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub AddThenCancelLeavesNothing()
        Try
            Dim objSite As Site = OpenAct("1150008")
            objSite.Post("BtnAdd=x")
            ' Money typed before cancelling must not reach the database. After the cancel, the
            ' save button is disabled and the line's field no longer appears on the page.
            objSite.Post("BtnCancel=x", "RPVisa$ctl00$TBMoney$=700")
            Assert.Equal(0, Cnt("actPay", 8))
            Assert.Equal(0, Cnt("actVisa", 8))
            Assert.Matches("name=""BtnSave""[^>]*disabled", objSite.Html)
            Assert.Null(objSite.Value("RPVisa$ctl00$TBMoney$"))
        Finally
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub DeleteRemovesThePaymentAndAllItsRows()
        Try
            SeedPay6()
            Dim objSite As Site = OpenAct("1150006")
            ' A single delete must clear the seeded rows from every table in aryTables, and the
            ' payment list must then select the empty value.
            objSite.Post("BtnDelete=x")
            For Each strTable As String In aryTables
                Assert.Equal(0, Cnt(strTable, 6))
            Next
            Assert.Equal("", objSite.Value("DDLPayNo$"))
        Finally
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub BudgetSourceCountLinkSavesAndShowsInTheLine()
        Try
            SeedPay6()
            Dim objSite As Site = OpenAct("1150006")
            Dim m As Match = Regex.Match(objSite.Html, "window\.open\('\.\./src/(FrmAcvBgtSourCntEdit\.aspx\?[^']+)'")
            Assert.Equal("FrmAcvBgtSourCntEdit.aspx?acmYear=115&acmNo=6&acvNo=1", Net.WebUtility.HtmlDecode(m.Groups(1).Value))
            objSite.Open("/src/" & Net.WebUtility.HtmlDecode(m.Groups(1).Value))
            objSite.Post("ctl_AcvBgtSourCnt=3", "btnSave=x")
            ' The dialog's script must hand 3 back, and reopening the act must show 3 in the first
            ' line's count label.
            Assert.Contains("fnGetInfo('3')", objSite.Html)
            Assert.Matches("LBCnt_0"">3<", OpenAct("1150006").Html)
        Finally
            Clean()
        End Try
    End Sub

    ' A line that the database refuses (an item name longer than its column) rolls back the payment and lines saved before it.
    <Fact>
    Public Sub FailingSaveRollsEverythingBack()
        Try
            Dim objSite As Site = OpenAct("1150008")
            objSite.Post("BtnAdd=x")
            objSite.Post("BtnSave=x", "RPVisa$ctl00$TBMoney$=100", "RPProd$ctl00$TBName$=" & New String("x"c, 120))
            ' The page must answer with an alert, keep neither the payment nor its line, and still
            ' show the 100 that was typed.
            Assert.Matches("alert\('[^']+'\)", objSite.Html)
            Assert.Equal(0, Cnt("actPay", 8))
            Assert.Equal(0, Cnt("actVisa", 8))
            Assert.Equal("100", objSite.Value("RPVisa$ctl00$TBMoney$"))
        Finally
            Clean()
        End Try
    End Sub

    ' With EnableMarkDate=1 (a menu M06 added here) the mark date box is open; a date that is no date is refused.
    <Fact>
    Public Sub InvalidMarkDateIsRefused()
        Try
            ' The menu row is added before signing in to that menu. Finally deletes it, since
            ' sysMenu is not among the tables Clean empties.
            Site.Exec("Insert Into sysMenu Values ('M06', N'動支付款', 'ProdPay', 'mod=1&AcmKidNum=P1&EnableMarkDate=1')")
            Dim objSite As Site = OpenAct("1150008", "M06")
            objSite.Post("BtnAdd=x")
            ' Month 13 and day 45 make the date invalid, so the save must alert and write no
            ' payment.
            objSite.Post("BtnSave=x", "TBAcpMarkDate$=115/13/45", "RPVisa$ctl00$TBMoney$=100")
            Assert.Contains("alert('請示日期日期格式錯誤。')", objSite.Html)
            Assert.Equal(0, Cnt("actPay", 8))
        Finally
            Site.Exec("Delete From sysMenu Where PK_MnuNo='M06'")
            Clean()
        End Try
    End Sub
End Class
