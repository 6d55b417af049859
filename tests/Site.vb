' The one test helper: a browser session on the running site (./run.sh start), and the database behind it.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Site
    ' ACT_WEB_PORT / ACT_SQL_PORT point the tests at a second copy of the site on this machine.
    Public Shared ReadOnly Root As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("ACT_WEB_PORT"), "8080")
    Public Shared ReadOnly ConnStr As String = "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("ACT_SQL_PORT"), "14330") & ";Initial Catalog=ActDB;User ID=test;Password=test;Encrypt=False"
    ' The site's folder (its web.config): ACT_WEB_ROOT, else the repository the test assembly was built in.
    Public Shared ReadOnly WebRoot As String = If(Environment.GetEnvironmentVariable("ACT_WEB_ROOT"), IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../..")))
    ''' <summary>
    ''' Each Site object keeps its own cookies. The session set at sign-in goes with every later
    ''' request of that object, and two Site objects are two separate sessions.
    ''' </summary>
    Private ReadOnly objCookies As New CookieContainer
    ''' <summary>
    ''' Html and Url hold the body and final address of the last response. Post, Find, Fields and
    ''' Value read the current page from Html, and Post sends back to Url.
    ''' </summary>
    Public Html As String
    Public Url As String

    ' Signs in at the sign-in stand-in; pairs override its fields, e.g. "TBLevel=1".
    Public Shared Function SignIn(ParamArray aryPairs() As String) As Site
        ' Opens the sign-in page first so the post carries its hidden fields, then appends the
        ' button pair so the page handles it as a click.
        Dim objSite As New Site
        objSite.Open("/stubs/SignIn/FrmSignIn.aspx")
        objSite.Post(aryPairs.Concat({"BtnSignIn=x"}).ToArray())
        Return objSite
    End Function

    ''' <summary>
    ''' Sends a GET, because a Nothing body makes Send skip the POST setup.
    ''' </summary>
    Public Function Open(ByVal strPath As String) As String
        Return Send(Root & strPath, Nothing)
    End Function

    ' Posts the current page back as a browser does: its fields as they stand, overridden by "name=value" pairs
    ' (a name ending in "$" matches the first field whose name ends with the rest; "name" alone removes the field).
    Public Function Post(ParamArray aryPairs() As String) As String
        ' Starts from the page's own fields, so hidden fields go back unchanged unless a pair
        ' overrides them.
        Dim colFields As Dictionary(Of String, String) = Fields()
        For Each strPair As String In aryPairs
            ' Only the first "=" splits a pair, so a value may itself contain "=". A pair without
            ' one removes the field.
            Dim intIdx As Integer = strPair.IndexOf("=")
            Dim strName As String = Find(If(intIdx < 0, strPair, strPair.Substring(0, intIdx)))
            If intIdx < 0 Then colFields.Remove(strName) Else colFields(strName) = strPair.Substring(intIdx + 1)
        Next
        ' Names and values are both URL-encoded, as a browser's form post is.
        Dim strBody As String = String.Join("&", colFields.Select(Function(p) WebUtility.UrlEncode(p.Key) & "=" & WebUtility.UrlEncode(p.Value)))
        Return Send(Url, strBody)
    End Function

    ' Posts back as an AutoPostBack control or a link button does.
    Public Function PostBack(ByVal strTarget As String, Optional ByVal strArgument As String = "", Optional ByVal strName As String = Nothing, Optional ByVal strValue As String = Nothing) As String
        ' A name ending in "$" is first resolved to the page's full field name. Colons then become
        ' dollars, the form a post-back target takes.
        Dim colPairs As New List(Of String) From {"__EVENTTARGET=" & Find(strTarget).Replace(":", "$"), "__EVENTARGUMENT=" & strArgument}
        ' A name without a value removes that field, by the same rule as in Post.
        If strName IsNot Nothing Then colPairs.Add(strName & If(strValue Is Nothing, "", "=" & strValue))
        Return Post(colPairs.ToArray())
    End Function

    ''' <summary>
    ''' Resolves a name ending in "$" against the current page's name attributes. The first name
    ''' ending in "$" plus the rest, or equal to the rest, wins, e.g. "RPVisa$ctl01$TBMoney$"
    ''' matches any name ending in "$RPVisa$ctl01$TBMoney". With no match, the trailing dollars are
    ''' dropped; other names come back unchanged.
    ''' </summary>
    Public Function Find(ByVal strName As String) As String
        If Not strName.EndsWith("$") Then Return strName
        Dim strTail As String = "$" & strName.TrimEnd("$"c)
        For Each m As Match In Regex.Matches(Html, "name=""([^""]+)""")
            If m.Groups(1).Value.EndsWith(strTail) OrElse m.Groups(1).Value = strTail.Substring(1) Then Return m.Groups(1).Value
        Next
        Return strName.TrimEnd("$"c)
    End Function

    ''' <summary>
    ''' Collects what a browser would submit: text, hidden and untyped inputs with their values, and
    ''' checked checkboxes and radios ("on" when they have no value). It adds each select's selected
    ''' option, or else its first, and each textarea's decoded text.
    ''' </summary>
    Public Function Fields() As Dictionary(Of String, String)
        Dim colFields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input[^>]*>")
            Dim strType As String = Attr(m.Value, "type").ToLower, strName As String = Attr(m.Value, "name")
            ' An input with no name, or with "disabled" anywhere in its tag, is left out.
            If strName = "" OrElse m.Value.Contains("disabled") Then Continue For
            If strType = "hidden" OrElse strType = "text" OrElse strType = "" Then colFields(strName) = Attr(m.Value, "value")
            If (strType = "checkbox" OrElse strType = "radio") AndAlso m.Value.Contains("checked") Then colFields(strName) = If(Attr(m.Value, "value") = "", "on", Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<select([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            If m.Groups(1).Value.Contains("disabled") Then Continue For
            Dim o As Match = Regex.Match(m.Groups(2).Value, "<option[^>]*selected[^>]*>")
            ' A select without a selected option submits its first option. One with no options at
            ' all submits an empty value.
            If Not o.Success Then o = Regex.Match(m.Groups(2).Value, "<option[^>]*>")
            colFields(Attr(m.Groups(1).Value, "name")) = If(o.Success, Attr(o.Value, "value"), "")
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea([^>]*)>(.*?)</textarea>", RegexOptions.Singleline)
            ' Leading line breaks are trimmed before the text is HTML-decoded.
            colFields(Attr(m.Groups(1).Value, "name")) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(vbCr, vbLf))
        Next
        Return colFields
    End Function

    ' The value of a field of the current page.
    Public Function Value(ByVal strName As String) As String
        ' Returns Nothing when the current page submits no field of that name, e.g. a disabled
        ' field or one no longer shown.
        Dim strValue As String = Nothing
        Fields().TryGetValue(Find(strName), strValue)
        Return strValue
    End Function

    Private Shared Function Attr(ByVal strTag As String, ByVal strName As String) As String
        ' The attribute must follow whitespace and be double-quoted. A missing one gives "", and a
        ' found value is HTML-decoded.
        Dim m As Match = Regex.Match(strTag, "\s" & strName & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), "")
    End Function

    Private Function Send(ByVal strUrl As String, ByVal strBody As String) As String
        Dim objReq As HttpWebRequest = WebRequest.Create(strUrl)
        objReq.CookieContainer = objCookies
        If strBody IsNot Nothing Then
            objReq.Method = "POST"
            objReq.ContentType = "application/x-www-form-urlencoded"
            Dim aryBody() As Byte = Text.Encoding.UTF8.GetBytes(strBody)
            objReq.GetRequestStream().Write(aryBody, 0, aryBody.Length)
        End If
        ' An error status still yields a page, because the WebException's response is read like a
        ' normal one. Only failures without a response propagate.
        Dim objResp As HttpWebResponse
        Try
            objResp = objReq.GetResponse()
        Catch ex As WebException When ex.Response IsNot Nothing
            objResp = ex.Response
        End Try
        Using objReader As New IO.StreamReader(objResp.GetResponseStream(), Text.Encoding.UTF8)
            Html = objReader.ReadToEnd()
        End Using
        ' ResponseUri is the address after any redirect, so the next Post goes where a browser
        ' would send it.
        Url = objResp.ResponseUri.ToString()
        Return Html
    End Function

    ''' <summary>
    ''' Runs a query on its own connection and returns the first column of the first row. No rows
    ''' gives Nothing; a NULL value gives DBNull.Value.
    ''' </summary>
    Public Shared Function Scalar(ByVal strSql As String) As Object
        Using objConn As New SqlConnection(ConnStr), objCmd As New SqlCommand(strSql, objConn)
            objConn.Open()
            Return objCmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' Runs a statement on its own connection. The tests use it to seed, change and restore rows
    ''' directly.
    ''' </summary>
    Public Shared Sub Exec(ByVal strSql As String)
        Using objConn As New SqlConnection(ConnStr), objCmd As New SqlCommand(strSql, objConn)
            objConn.Open()
            objCmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
