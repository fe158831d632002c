Imports System.Net
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests run one at a time under the assembly attribute, since they share one database and one
''' request log whose line counts other tests compare.
''' </summary>
Public Class OpeningTests

    <Fact>
    Public Sub Report6OpensWithItsNameDescriptionRowsAndHeadStyling()
        Dim page As New Browser("alice")
        page.Open(6)
        Assert.Contains("<span id=""ReportName"">Who has one or more Security Administrator roles?</span>", page.Html)
        Assert.Contains("Show all Security Administrators and what roles they have.", page.Html)
        Assert.Equal({"Alice Walker", "Bob Jones", "Carol Smith"}, page.Column("UserName"))
        ' The report's style block and the grid's background image must appear in the page head.
        Assert.Contains("<style type=""text/css"">.title { font-size: 16px; font-weight: bold; }</style>", page.Html)
        Assert.Matches("background: url\('/WebResource\.axd\?[^']+'\) no-repeat right -1000px; }", page.Html)
    End Sub

    <Fact>
    Public Sub ReturnToReportsRedirectsToTheReportList()
        Dim page As New Browser("alice")
        page.Open(6)
        page.PostBack("ReturnButton", "")
        Assert.Equal(HttpStatusCode.Found, page.Response.StatusCode)
        ' The redirect is not followed, so its target is read straight from the Location header.
        Assert.Equal("/admin/reporting/default.aspx", page.Response.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub AVisitorNotSignedInIsSentToSignIn()
        Dim page As New Browser()
        page.Open(6)
        Assert.Equal(HttpStatusCode.Found, page.Response.StatusCode)
        ' The requested page is carried percent-encoded in ReturnUrl.
        Assert.Equal("/logon.aspx?ReturnUrl=%2fadmin%2freporting%2fdatareport.aspx%3fReportID%3d6", page.Response.Headers.Location.OriginalString)

        ' A postback sent straight to the page is sent to sign in too, and runs no report.
        page.Html = OpenedBy("alice", 6)
        ' Alice's form gives valid hidden fields, while this instance holds no session cookie.
        page.PostBack("RunReportButton", "")
        ' ?. makes a missing Location fail the assert instead of throwing.
        Assert.Equal("/logon.aspx?ReturnUrl=%2fadmin%2freporting%2fdatareport.aspx%3fReportID%3d6", page.Response.Headers.Location?.OriginalString)
    End Sub

    <Fact>
    Public Sub AUserWithoutTheReportingRoleIsRedirectedAndNotAudited()
        ' Counts are compared as the text mysql prints.
        Dim before = Browser.Sql("SELECT COUNT(*) FROM Auditing WHERE UserID = 3")
        Dim page As New Browser("carol")
        page.Open(6)
        Assert.Equal(HttpStatusCode.Found, page.Response.StatusCode)
        Assert.Equal("/error/nonsecurityadmin.aspx", page.Response.Headers.Location.OriginalString)
        Assert.Equal(before, Browser.Sql("SELECT COUNT(*) FROM Auditing WHERE UserID = 3"))

        ' Carol's session posts a form that Alice was allowed to open.
        page.Html = OpenedBy("alice", 6)
        page.PostBack("RunReportButton", "")
        Assert.Equal("/error/nonsecurityadmin.aspx", page.Response.Headers.Location?.OriginalString)
    End Sub

    ''' <summary>
    ''' Signs in a separate visitor, so the caller's own cookies stay untouched.
    ''' </summary>
    Private Shared Function OpenedBy(userName As String, reportID As Integer) As String
        Dim page As New Browser(userName)
        page.Open(reportID)
        Return page.Html
    End Function

    <Fact>
    Public Sub OpeningAReportWritesOneAuditRowAndItsPostBacksNone()
        Dim before = CInt(Browser.Sql("SELECT COUNT(*) FROM Auditing WHERE UserID = 2"))
        Dim page As New Browser("bob")
        page.Open(8)
        page.PostBack("RunReportButton", "")
        ' Opening adds one audit row and the run postback adds none, hence exactly one more.
        Assert.Equal(before + 1, CInt(Browser.Sql("SELECT COUNT(*) FROM Auditing WHERE UserID = 2")))
        ' The two columns come back joined by a tab.
        Assert.Equal("Reporting" & vbTab & "Bob Jones (2) run the report 'What user accounts are currently disabled?'.",
                     Browser.Sql("SELECT ActivityType, Description FROM Auditing WHERE UserID = 2 ORDER BY AuditID DESC LIMIT 1"))
    End Sub

    <Fact>
    Public Sub Report17ListsItsPasswordListsByTreePathWithoutFolders()
        Dim page As New Browser("alice")
        page.Open(17)
        ' Captures each checkbox value and its label text after an optional icon. The expected
        ' order follows the tree paths.
        Dim lists = Regex.Matches(page.Html, "name=""PasswordListComboBox"" value=""(\d+)"" />(?:<img [^>]*/>)?([^<]*)</label>").Cast(Of Match)
        Assert.Equal({"4 \Domain Accounts", "12 \Infra\Network\Firewalls", "9 \Infra\Web"}, lists.Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value))
        ' The tooltip shows the description, a carriage return, then the parent's tree path.
        Assert.Contains("title=""Web servers" & vbCr & "(Tree Path = \Infra)""", page.Html)
        Assert.DoesNotContain("name=""Sites""", page.Html)
    End Sub

    <Fact>
    Public Sub Report3And5ShortenTheirDurationListsForGood()
        Dim page As New Browser("alice")
        page.Open(3)
        page.PostBack("RunReportButton", "")
        Assert.Matches(">This Month</option><option value=""1"" selected=""selected"">Past 30 Days</option><option value=""3"">Past 3 Months</option>\s*</select>", page.Html)

        ' The same visitor opens report 5 next. The disabled Sites and picker controls are then
        ' left out of later postbacks by FormFields.
        page.Open(5)
        page.PostBack("RunReportButton", "")
        Assert.Matches("<select name=""Duration"" id=""Duration"" [^>]*>\s*<option value=""1"" selected=""selected"">Past 30 Days</option><option value=""3"">", page.Html)
        Assert.Matches("<select name=""Sites"" [^>]*disabled=""disabled""", page.Html)
        Assert.Matches("<input type=""text"" name=""UsersSecurityGroups"" [^>]*disabled=""disabled""", page.Html)
    End Sub

End Class
