Imports Xunit

''' <summary>The page's filters as the reporting API receives them, and the rows it sends back.</summary>
Public Class FilterTests

    <Fact>
    Public Sub APickedSiteReachesTheApiAsSiteIDAndThePickAloneCallsNothing()
        Dim page As New Browser("alice")
        page.Open(4)
        ' The site list puts Internal (0) first after the all-sites entry, then the other sites by
        ' name.
        Assert.Matches(">-- All Site Locations --</option><option value=""0"">Internal</option><option value=""2"">London</option><option value=""1"">Sydney</option>", page.Html)
        Dim calls = Browser.ApiCalls().Length
        page.PostBack("Sites", "", "Sites", "1")
        ' Changing the site posts back without any new API call, and the grid still shows the two
        ' rows from opening.
        Assert.Equal(calls, Browser.ApiCalls().Length)
        Assert.Equal(2, page.Rows().Count)
        page.PostBack("RunReportButton", "")
        ' The trailing space in the expected text pins the end of the query string as the log line
        ' records it.
        Assert.Contains("/api/reporting/4?Duration=1&SiteID=1 ", Browser.ApiCalls().Last())
        Assert.Equal({"Carol Smith"}, page.Column("UserName"))
    End Sub

    <Fact>
    Public Sub APickedUserReachesTheApiAsUserID()
        Dim page As New Browser("alice")
        page.Open(3)
        page.Pick("bob", "Bob Jones")
        page.PostBack("RunReportButton", "", "Duration", "3")
        ' Bob Jones is sent by UserID 2 together with the Duration changed in the same postback.
        Assert.Contains("/api/reporting/3?Duration=3&UserID=2 ", Browser.ApiCalls().Last())
        Assert.Equal({"Bob Jones"}, page.Column("UserName").Distinct())
    End Sub

    <Fact>
    Public Sub Report25SendsThePickedGroupsNameAsSecurityGroupName()
        Dim page As New Browser("alice")
        page.Open(25)
        Assert.Contains("<span id=""UserGroupLabel"">Security Group</span>", page.Html)
        page.Pick("db", "Web & DB Admins")
        page.PostBack("RunReportButton", "")
        ' The empty Duration is still sent as "Duration=". In the group name, spaces become %20
        ' and "&" becomes %26.
        Assert.Contains("/api/reporting/25?Duration=&SecurityGroupName=Web%20%26%20DB%20Admins ", Browser.ApiCalls().Last())
        Assert.Equal({"Web", "Firewalls"}, page.Column("PasswordList"))
    End Sub

    <Fact>
    Public Sub Report1WithNobodyPickedShowsAnEmptyGridWithoutACall()
        Dim page As New Browser("alice")
        ' Counted before Open, so neither opening report 1 nor running it with nobody picked
        ' reaches the API.
        Dim calls = Browser.ApiCalls().Length
        page.Open(1)
        page.PostBack("RunReportButton", "")
        Assert.Contains("No records to display.", page.Html)
        Assert.Equal(calls, Browser.ApiCalls().Length)
    End Sub

    <Fact>
    Public Sub Report17SendsTheTickedListsTheDaysAndTheExpiredBox()
        Dim page As New Browser("alice")
        page.Open(17)
        page.PostBack("RunReportButton2", "", "ExpiringPasswordsPeriod", "90", "PasswordListComboBox", "4", "PasswordListComboBox", "12")
        Assert.Contains("/api/reporting/17?Duration=90&PasswordListIDs=4,12&QueryExpiredPasswords=False ", Browser.ApiCalls().Last())
        Assert.Equal({"Domain Admin", "Edge Firewall"}, page.Column("Title"))

        ' Duration stays 90 because the page last shown holds it. With all three lists ticked and
        ' the expired box on, the expected call carries no PasswordListIDs.
        page.PostBack("RunReportButton2", "", "PasswordListComboBox", "4", "PasswordListComboBox", "9", "PasswordListComboBox", "12", "QueryExpiredPasswords", "on")
        Assert.Contains("/api/reporting/17?Duration=90&QueryExpiredPasswords=True ", Browser.ApiCalls().Last())
        Assert.Equal({"Domain Admin", "IIS Service", "Edge Firewall", "Web Deploy"}, page.Column("Title"))
    End Sub

    <Fact>
    Public Sub AWrongReportingApiKeyFailsTheRun()
        Dim key = Browser.Sql("SELECT ReportingAPIKey FROM SystemSettings")
        ' The key is spliced between single quotes. The Finally block puts the saved key back even
        ' when an assert fails, so later tests run with it.
        Browser.Sql("UPDATE SystemSettings SET ReportingAPIKey = 'wrong'")
        Try
            Dim page As New Browser("alice")
            page.Open(6)
            ' The API's refusal is shown as a 500 page whose body carries the 401 text.
            Assert.Equal(Net.HttpStatusCode.InternalServerError, page.Response.StatusCode)
            Assert.Contains("(401) Unauthorized", page.Html)
        Finally
            Browser.Sql("UPDATE SystemSettings SET ReportingAPIKey = '" & key & "'")
        End Try
    End Sub

End Class
