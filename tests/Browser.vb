Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' One visitor of the started site (run.sh test): opens the report page and posts it back as a
''' browser does, with its hidden fields, its enabled inputs and the session cookie.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' Base address read once from SITE_URL; Send puts it in front of every path, so each path
    ''' passed in starts with "/".
    ''' </summary>
    Private Shared ReadOnly Site As String = Environment.GetEnvironmentVariable("SITE_URL")
    ''' <summary>
    ''' Redirects are not followed, so a test sees a 302 and its Location header itself. Each
    ''' instance has its own cookie container, so each Browser is a separate visitor whose session
    ''' cookie from the logon post comes back on every later request.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False})
    ''' <summary>
    ''' Set by Open; PostBack posts to it, so Open must run before any PostBack.
    ''' </summary>
    Private pageUrl As String
    ''' <summary>
    ''' Response and Html hold only the last reply, redirects and error pages included. Html is
    ''' writable so a test can post back a form received by another visitor.
    ''' </summary>
    Public Response As HttpResponseMessage
    Public Html As String

    Public Sub New(Optional userName As String = Nothing)
        ' Posts only the UserName field to the logon page. With no name, no request is made and
        ' the visitor stays signed out.
        If userName IsNot Nothing Then Send(HttpMethod.Post, "/logon.aspx", New Dictionary(Of String, String) From {{"UserName", userName}})
    End Sub

    Public Sub Open(reportID As Integer)
        pageUrl = "/admin/reporting/datareport.aspx?ReportID=" & reportID
        Send(HttpMethod.Get, pageUrl, Nothing)
    End Sub

    ''' <summary>What __doPostBack(target, argument) sends, after the user set the fields given as name, value, name, value...</summary>
    Public Sub PostBack(target As String, argument As String, ParamArray changes As String())
        ' The form is rebuilt from the last Html received, so each postback replays the page as it
        ' was last shown.
        Dim fields = FormFields()
        For i = 0 To changes.Length - 1 Step 2
            Dim name = changes(i)
            ' Array.IndexOf finds the first place the name occurs in changes, so the page's own
            ' fields of that name are dropped only once and a repeated name adds several values.
            ' Example: "PasswordListComboBox","4","PasswordListComboBox","12" drops the ticked
            ' boxes, then sends 4 and 12. changes must hold whole name/value pairs.
            If Array.IndexOf(changes, name) = i Then fields.RemoveAll(Function(f) f.Key = name)
            fields.Add(New KeyValuePair(Of String, String)(name, changes(i + 1)))
        Next
        ' Drops the page's own __EVENTTARGET and __EVENTARGUMENT inputs but keeps
        ' __EVENTVALIDATION, so the two added below are the only target and argument sent.
        fields.RemoveAll(Function(f) f.Key.StartsWith("__EVENT") AndAlso f.Key <> "__EVENTVALIDATION")
        fields.Add(New KeyValuePair(Of String, String)("__EVENTTARGET", target))
        fields.Add(New KeyValuePair(Of String, String)("__EVENTARGUMENT", argument))
        Send(HttpMethod.Post, pageUrl, fields)
    End Sub

    ''' <summary>Types into the user/group picker, then clicks the offered row that shows this text.</summary>
    Public Sub Pick(typed As String, shown As String)
        PostBack("UsersSecurityGroups", "", "UsersSecurityGroups", typed)
        ' The argument is captured between HTML-encoded quotes, up to the first "&". The row text
        ' is HTML-encoded before it is escaped, so "Web & DB Admins" is looked for as "Web &amp;
        ' DB Admins".
        Dim offered = Regex.Match(Html, "__doPostBack\(&#39;UsersSecurityGroups&#39;,&#39;([^&]*)&#39;\)"">\s*" & Regex.Escape(WebUtility.HtmlEncode(shown)) & "\s*</li>")
        Xunit.Assert.True(offered.Success, "not offered: " & shown)
        ' The second postback sends the captured argument and changes no fields.
        PostBack("UsersSecurityGroups", offered.Groups(1).Value)
    End Sub

    Private Sub Send(method As HttpMethod, url As String, fields As IEnumerable(Of KeyValuePair(Of String, String)))
        Dim request As New HttpRequestMessage(method, Site & url)
        ' GET requests pass Nothing and so have no body.
        If fields IsNot Nothing Then request.Content = New FormUrlEncodedContent(fields)
        ' Blocks on .Result, so every call is synchronous. The body is read for every status, so
        ' tests can search error and redirect bodies too.
        Response = client.SendAsync(request).Result
        Html = Response.Content.ReadAsStringAsync().Result
    End Sub

    Private Shared Function Attribute(tag As String, name As String) As String
        ' The attribute must follow whitespace and may carry a double-quoted value. It ends at
        ' whitespace, "/" or ">". A bare attribute such as disabled gives "" and an absent one
        ' gives Nothing, so callers test for presence with IsNot Nothing.
        Dim match = Regex.Match(tag, "\s" & name & "(?:=""([^""]*)"")?[\s/>]")
        Return If(match.Success, WebUtility.HtmlDecode(match.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The name and value of each input and select that the browser would send.</summary>
    Private Function FormFields() As List(Of KeyValuePair(Of String, String))
        Dim fields As New List(Of KeyValuePair(Of String, String))
        For Each tag In Regex.Matches(Html, "<input\b[^>]*>").Cast(Of Match).Select(Function(m) m.Value)
            If Attribute(tag, "name") Is Nothing OrElse Attribute(tag, "disabled") IsNot Nothing Then Continue For
            If Attribute(tag, "type") = "checkbox" AndAlso Attribute(tag, "checked") Is Nothing Then Continue For
            ' A value attribute that is absent falls back to "on", which is what a checked
            ' checkbox without a value sends.
            fields.Add(New KeyValuePair(Of String, String)(Attribute(tag, "name"), If(Attribute(tag, "value"), "on")))
        Next
        For Each element As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            ' ">" is appended so that an attribute placed last in the tag still finds its
            ' terminator.
            If Attribute(element.Groups(1).Value & ">", "disabled") IsNot Nothing Then Continue For
            Dim options = Regex.Matches(element.Groups(2).Value, "<option\b[^>]*>").Cast(Of Match).Select(Function(m) m.Value).ToList()
            ' The first option marked selected wins, else the first option, as a browser defaults.
            ' A select with no options makes First throw.
            Dim chosen = If(options.FirstOrDefault(Function(o) Attribute(o, "selected") IsNot Nothing), options.First())
            fields.Add(New KeyValuePair(Of String, String)(Attribute(element.Groups(1).Value & ">", "name"), Attribute(chosen, "value")))
        Next
        Return fields
    End Function

    Public Function Headers() As String()
        ' The optional link covers sortable headers. The lazy capture leaves a trailing
        ' space-and-arrow sort mark out, so "UserName ▲" gives "UserName".
        Return Regex.Matches(Html, "<th>(?:<a [^>]*>)?([^<]*?)(?: [▲▼])?(?:</a>)?</th>").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    ''' <summary>The cells of each grid row on the page shown.</summary>
    Public Function Rows() As List(Of String())
        ' Only the first tbody is read. With no tbody, body is empty and there are no rows.
        Dim body = Regex.Match(Html, "<tbody>(.*?)</tbody>", RegexOptions.Singleline).Groups(1).Value
        ' Cells are HTML-decoded. A cell must be a plain <td> on one line, because this pattern
        ' has no Singleline option.
        Return Regex.Matches(body, "<tr>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).
            Select(Function(row) Regex.Matches(row.Groups(1).Value, "<td>(.*?)</td>").Cast(Of Match).Select(Function(c) WebUtility.HtmlDecode(c.Groups(1).Value)).ToArray()).ToList()
    End Function

    Public Function Column(name As String) As String()
        ' A name not found gives index -1, and indexing each row with it throws.
        Dim index = Array.IndexOf(Headers(), name)
        Return Rows().Select(Function(r) r(index)).ToArray()
    End Function

    ''' <summary>The calls that nginx passed to the reporting API, as its access log holds them.</summary>
    Public Shared Function ApiCalls() As String()
        ' The whole log is read on every call. Tests compare counts before and after an action, or
        ' read its last line.
        Return File.ReadAllLines(Environment.GetEnvironmentVariable("REQUEST_LOG")).Where(Function(line) line.Contains("/api/reporting/")).ToArray()
    End Function

    Public Shared Function Sql(query As String) As String
        ' -N drops the column-name line, and columns come back tab-separated. The query is placed
        ' inside double quotes, so it must not contain any.
        Dim mysql = Process.Start(New ProcessStartInfo("mysql", "-N reporting -e """ & query & """") With {.RedirectStandardOutput = True, .UseShellExecute = False})
        ' The output is read to its end before waiting, so a full pipe cannot stall the child
        ' process.
        Dim output = mysql.StandardOutput.ReadToEnd().Trim()
        mysql.WaitForExit()
        Return output
    End Function
End Class
