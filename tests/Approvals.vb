' The unit pass (mode 5), the accounting pass (mode 2) and the secretary's quotation flag (mode 3) on acts 11-13.
Public Class Approvals
    ''' <summary>
    ''' The year is Today.Year minus 1911, padded to three digits, so 2026-12-15 gives "115/12/15".
    ''' This matches the 115/… to 2026/… pairs the tests post and read. The "/" in a custom format
    ''' is the current culture's date separator.
    ''' </summary>
    Private Shared ReadOnly strToday As String = (Today.Year - 1911).ToString("000") & Today.ToString("/MM/dd")

    ' Signs in and selects the act by its number on the page of the menu.
    Friend Shared Function OpenAct(ByVal strMenu As String, ByVal strWordNum As String) As Site
        ' Every test works in year 115, month 12. The act numbers used below are that year
        ' followed by a four-digit act number, so "1150013" is act 13, the same number passed to
        ' ActRows and PayRow.
        Dim objSite As Site = Site.SignIn("TBYear=115", "TBMonth=12")
        objSite.Open("/src/FrmActPay.aspx?MenuID=" & strMenu & "&acmkidnum=P1")
        ' Posting the number into the search box moves the page to that act. The assertion after
        ' it stops a test from ticking boxes on whatever act happened to be selected instead.
        objSite.PostBack("TBSearchSql", "", "TBSearchSql", strWordNum)
        Assert.Equal(strWordNum, objSite.Value("TBAcmWordNum"))
        Return objSite
    End Function

    Friend Shared Sub Tick(ByVal objSite As Site, ByVal strBox As String, ByVal bolOn As Boolean, ParamArray aryPairs() As String)
        ' The checkbox is named as __EVENTTARGET to raise its auto postback. When unticking, its
        ' pair carries the bare name without "=on", so the box does not arrive as checked. Extra
        ' field pairs are appended after these three.
        objSite.Post({"__EVENTTARGET=" & strBox, "__EVENTARGUMENT=", strBox & If(bolOn, "=on", "")}.Concat(aryPairs).ToArray())
    End Sub

    Friend Shared Function PayRow(ByVal intAcmNo As Integer) As DataRow
        Dim objTable As New DataTable
        ' Only the first payment (acpPayNo=1) of the act is read. Rows(0) throws when that payment
        ' is missing, which fails the test.
        Using objAdapter As New SqlDataAdapter("Select * From actPay Where acmYear=115 And acmNo=" & intAcmNo & " And acpPayNo=1", Site.ConnStr)
            objAdapter.Fill(objTable)
        End Using
        Return objTable.Rows(0)
    End Function

    Private Shared Function PassedVisa(ByVal intAcmNo As Integer) As Integer
        Return CInt(Site.Scalar("Select Count(*) From actVisa Where acmYear=115 And acmNo=" & intAcmNo & " And acvPassFlag='1' And acvPassDate Is Not Null"))
    End Function

    <Fact> Public Sub UnitPassTickStoresItAndUntickClearsIt()
        ' Dispose runs even when an assertion throws, so the act's seed rows are put back for the
        ' other tests.
        Using New ActRows(13)
            Dim objSite As Site = OpenAct("M05", "1150013")
            Tick(objSite, "CBAcpUnitPassFlag", True)
            Dim objRow As DataRow = PayRow(13)
            Assert.Equal({"1", "王小明"}, {objRow("acpUnitPassFlag"), objRow("acpUnitPassUser")})
            ' This passes only when the stored date has no time part.
            Assert.Equal(Today, objRow("acpUnitPassDate"))
            Assert.Contains("title=""王小明｜" & strToday & """><input id=""CBAcpUnitPassFlag""", objSite.Html)
            Tick(objSite, "CBAcpUnitPassFlag", False)
            objRow = PayRow(13)
            Assert.Equal("0", objRow("acpUnitPassFlag"))
            ' Unticking leaves the flag at "0" but clears the date and the user to NULL.
            Assert.True(IsDBNull(objRow("acpUnitPassDate")) AndAlso IsDBNull(objRow("acpUnitPassUser")))
        End Using
    End Sub

    <Fact> Public Sub AccPassStoresDateMoneyVisaAndReadyAndUnPassClearsThem()
        Using New ActRows(11)
            Dim objSite As Site = Site.SignIn("TBYear=115", "TBMonth=12")
            Assert.DoesNotContain("1150008", objSite.Open("/src/FrmActPay.aspx?MenuID=M02&acmkidnum=P1")) ' act 8 is not unit-passed
            objSite = OpenAct("M02", "1150011")
            ' The posted date "115/12/15" must come back as 2026/12/15, and "39,000" with its
            ' separator as 39000.
            Tick(objSite, "CBAccPassFlag", True, "TBAcpPassDate=115/12/15", "TBAcpPassMoney=39,000", "TBAcpPassMemo=核訖")
            Dim objRow As DataRow = PayRow(11)
            Assert.Equal({"1", "2026/12/15", "39000", "核訖", "1", "陳主任"}, {objRow("acpPassFlag"), CDate(objRow("acpPassDate")).ToString("yyyy/MM/dd"), CStr(objRow("acpPassMoney")),
                         objRow("acpPassMemo"), objRow("acpReadyFlag"), objRow("acpUnitPassUser")})
            Assert.Equal(2, PassedVisa(11))
            Assert.Equal(0, CInt(Site.Scalar("Select Count(*) From accVisaIntake"))) ' SentVisaDataToAccSys is 0 as shipped
            Tick(objSite, "CBAccPassFlag", False)
            objRow = PayRow(11)
            ' Un-passing clears the pass and ready flags but keeps the unit pass that was already
            ' set before the accounting pass.
            Assert.Equal({"0", "0", "1"}, {objRow("acpPassFlag"), objRow("acpReadyFlag"), objRow("acpUnitPassFlag")})
            Assert.True(IsDBNull(objRow("acpPassDate")) AndAlso IsDBNull(objRow("acpPassMoney")))
            Assert.Equal(0, PassedVisa(11))
        End Using
    End Sub

    <Fact> Public Sub AccPassMarksMissingUnitPassAndUnPassClearsIt()
        Using New ActRows(12)
            Dim objSite As Site = OpenAct("M02", "1150012")
            Tick(objSite, "CBAccPassFlag", True)
            Dim objRow As DataRow = PayRow(12)
            ' Act 12 starts without a unit pass. The accounting pass supplies it and marks the
            ' user with the suffix "-(代)".
            Assert.Equal({"1", "1", "王小明-(代)"}, {objRow("acpPassFlag"), objRow("acpUnitPassFlag"), objRow("acpUnitPassUser")})
            Assert.Equal(Today, objRow("acpPassDate"))
            Assert.Contains("title=""王小明-(代)｜" & strToday & """", objSite.Html)
            Tick(objSite, "CBAccPassFlag", False)
            objRow = PayRow(12)
            ' Because this unit pass came from the accounting pass, un-passing clears it too,
            ' unlike act 11 above.
            Assert.Equal({"0", "0"}, {objRow("acpPassFlag"), objRow("acpUnitPassFlag")})
            Assert.True(IsDBNull(objRow("acpUnitPassUser")))
        End Using
    End Sub

    <Fact> Public Sub QuotFlagSavedWithPaymentShowsAgain()
        Using New ActRows(13)
            Dim objSite As Site = OpenAct("M03", "1150013")
            objSite.Post("BtnEdit=x")
            objSite.Post("CBSecrearyFlag=on", "BtnSave=x")
            Assert.Equal("1王小明", Site.Scalar("Select appQuotFlag + appQuotUser From actPayProd Where acmYear=115 And acmNo=13"))
            ' A new session reads the flag back from the stored row rather than from the state of
            ' the previous post.
            objSite = OpenAct("M03", "1150013")
            Assert.Equal("on", objSite.Value("CBSecrearyFlag"))
            Assert.Matches("title=""王小明｜[^""]+""><input id=""CBSecrearyFlag""", objSite.Html)
        End Using
    End Sub
End Class

' Keeps the seed rows of one act (every table keyed by it) and puts them back as they were.
Friend Class ActRows
    Implements IDisposable
    ''' <summary>
    ''' The same filter is used to snapshot and to delete, so only this act's rows in year 115 are
    ''' touched.
    ''' </summary>
    Private ReadOnly strWhere As String, colTables As New List(Of DataTable)

    Public Sub New(ByVal intAcmNo As Integer)
        strWhere = " Where acmYear=115 And acmNo=" & intAcmNo
        ' Each listed table must have acmYear and acmNo columns, or Fill throws. A table with no
        ' rows for the act is kept empty, so Dispose only deletes from it.
        For Each strTable As String In {"actMain", "actPay", "actVisa", "actPayProd", "actPayDtlProd", "actPayStage", "actPayAttItem", "accVisaIntake", "gbgtBudget"}
            Dim objTable As New DataTable(strTable)
            Using objAdapter As New SqlDataAdapter("Select * From " & strTable & strWhere, Site.ConnStr)
                objAdapter.Fill(objTable)
            End Using
            colTables.Add(objTable)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using objConn As New SqlConnection(Site.ConnStr)
            objConn.Open()
            For Each objTable As DataTable In colTables
                Dim aryCols() As String = objTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray()
                ' Deleting first removes rows the test added and the changed versions of seed
                ' rows. The snapshot rows are then inserted again with every column, NULLs
                ' included.
                Using objCmd As New SqlCommand("Delete From " & objTable.TableName & strWhere, objConn)
                    objCmd.ExecuteNonQuery()
                End Using
                For Each objRow As DataRow In objTable.Rows
                    Using objCmd As New SqlCommand("Insert Into " & objTable.TableName & " (" & String.Join(",", aryCols) & ") Values (@" & String.Join(",@", aryCols) & ")", objConn)
                        For Each strCol As String In aryCols
                            objCmd.Parameters.AddWithValue("@" & strCol, objRow(strCol))
                        Next
                        objCmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
    End Sub
End Class
