' Stand-in for the wider app's reporting API server, which cannot be had here. It answers
' GET /api/reporting/<ReportID> with the sample rows of reports.json, kept or dropped by the
' filters of the request, and only for the API key it was started with.
' In reports.json a date is written as days from now (-2.5 is two and a half days ago); it goes
' out as an ISO 8601 string.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program

    ''' <summary>Arguments: the URL prefix to listen on, the API key, the rows file.</summary>
    Sub Main(args As String())
        Dim reports = JObject.Parse(File.ReadAllText(args(2)))
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Do
            Dim context = listener.GetContext()
            Dim body As Byte() = {}
            Try
                context.Response.StatusCode = Answer(context.Request, reports, args(1), body)
            Catch ex As Exception
                context.Response.StatusCode = 500
            End Try
            context.Response.Close(body, False)
        Loop
    End Sub

    Private Function Answer(request As HttpListenerRequest, reports As JObject, apiKey As String, ByRef body As Byte()) As Integer
        If request.Headers("APIKey") <> apiKey Then Return 401
        Dim match = Regex.Match(request.Url.AbsolutePath, "^/api/reporting/(\d+)$")
        If Not match.Success OrElse reports(match.Groups(1).Value) Is Nothing Then Return 404

        Dim reportID = match.Groups(1).Value, query = request.QueryString, now = DateTime.Now
        Dim rows As New JArray
        For Each sample As JObject In reports(reportID)
            Dim row = DirectCast(sample.DeepClone(), JObject)
            For Each field In row.Properties().Where(Function(p) (p.Name.EndsWith("Date") OrElse p.Name = "LastUpdated") AndAlso p.Value.Type <> JTokenType.String)
                field.Value = now.AddDays(CDbl(field.Value)).ToString("yyyy-MM-ddTHH:mm:ss")
            Next
            If Keep(row, reportID, query, now) Then rows.Add(row)
        Next
        body = Encoding.UTF8.GetBytes(rows.ToString(Formatting.None))
        Return 200
    End Function

    Private Function Keep(row As JObject, reportID As String, query As Specialized.NameValueCollection, now As DateTime) As Boolean
        For Each name In {"UserID", "SiteID", "SecurityGroupName"}
            If query(name) IsNot Nothing AndAlso CStr(row(name)) <> query(name) Then Return False
        Next
        If query("PasswordListIDs") IsNot Nothing AndAlso Not query("PasswordListIDs").Split(","c).Contains(CStr(row("PasswordListID"))) Then Return False
        If query("Duration") = "" Then Return True

        Dim duration = Integer.Parse(query("Duration"))
        If reportID = "17" Then
            ' Days ahead on ExpiryDate; the passwords already expired only when asked for.
            Dim expiry = CDate(row("ExpiryDate"))
            Return expiry <= now.AddDays(duration) AndAlso (expiry >= now OrElse query("QueryExpiredPasswords") = "True")
        End If
        ' Months back on AuditDate, 0 being this month.
        Return row("AuditDate") Is Nothing OrElse CDate(row("AuditDate")) >= If(duration = 0, New DateTime(now.Year, now.Month, 1), now.AddMonths(-duration))
    End Function

End Module
