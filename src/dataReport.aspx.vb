' Drives an admin reporting page. Page_Load checks the session and the reporting role and fills
' the user or security group picker. On first load it also fills the site list, sets the report
' title and description from the ReportID query value, enables the filters that report uses and
' writes an audit entry. RunReport runs from the grid's NeedDataSource event and from the two run
' buttons. It reads the filter controls that apply to the current ReportID and hands them to
' GetReportFromAPI. That method calls the reporting API on the site's own base URL with a key
' header, parses the JSON reply into a DataTable and binds it to RadGrid1, which the column and
' export handlers then work on.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Telerik.Web.UI
Imports System.Security.Cryptography
Imports System.Net
Imports System.Data
Imports System.IO
Imports System.Text
Imports System.Globalization
Imports Newtonsoft.Json
Imports Passwordstate

Partial Class admin_reporting_datareport
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

#Region " RunReport() and RadGrid Events "
    ''' <summary>
    ''' Works in two tiers: the access check and picker setup run on every request, while the
    ''' per-report setup and the audit entry run only when the page is first requested.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The session and role checks run on every request, postbacks included. Response.Redirect
        ' with True ends the response, so a caller without the "PS Reporting" role never reaches
        ' the setup, the audit entry or any postback event below.
        Common.QuerySessionStatus(Page.Request.Url.AbsolutePath)
        If Not Passwordstate.SecurityAdmin.QueryIfSecurityAdminRole("PS Reporting") Then
            Response.Redirect("/error/nonsecurityadmin.aspx", True)
        End If

        ' ReportID is compared as text here but converted to a number later. Only report 25 picks
        ' a security group; every other ID, including a missing one, fills the picker with user
        ' accounts. The data source is set on every request, postbacks included, not only on first
        ' load.
        If Request.QueryString("ReportID") = "25" Then
            UsersSecurityGroups.DataSource = SecurityGroup.QueryAllSecurityGroups()
            ' Contains lets typed text match anywhere in the display name. Each entry's value is
            ' the SecurityGroupID, while report 25 later sends the entry's text instead.
            UsersSecurityGroups.Filter = Telerik.Web.UI.RadAutoCompleteFilter.Contains
            UsersSecurityGroups.DataTextField = "DisplayName"
            UsersSecurityGroups.DataValueField = "SecurityGroupID"
            UserGroupLabel.Text = "Security Group"
        Else
            ' Same setup with UserID as the value, so Entries(0).Value in RunReport is a user ID
            ' for every report except 25.
            UsersSecurityGroups.DataSource = Passwordstate.User.QueryAllUsers()
            UsersSecurityGroups.Filter = Telerik.Web.UI.RadAutoCompleteFilter.Contains
            UsersSecurityGroups.DataTextField = "DisplayName"
            UsersSecurityGroups.DataValueField = "UserID"
            UserGroupLabel.Text = "Passwordstate User Account"
        End If

        ' Everything below runs only on the first load. This covers the site list, the per-report
        ' labels and control states, and the audit entry. Postbacks rely on what was set here.
        If Not Page.IsPostBack Then
            ' The newline puts the injected CSS on its own line in the page source. It is written
            ' once, on first load.
            litHead.Text = System.Environment.NewLine & Common.ReturnCSSStyling()

            ' Called only on first load, so the site list is built once per visit to the page.
            QuerySites()

            ' An ID outside 1 to 34 matches no Case, so no title, description or filter state is
            ' set here, and the audit entry below gets an empty report name.
            Select Case CInt(Request.QueryString("ReportID"))

                Case 1
                    ReportName.Text = "What passwords can a user see?"
                    ReportDescription.Text = "Shows all passwords a user has access to, either based on the User Account or a Security Group they are a member of."
                    EnableControls(True, False, False)
                ' Report 2 turns on the alert panel with a long-running warning and enables both
                ' the user and site filters.
                Case 2
                    ReportName.Text = "What passwords does a user still know?"
                    ReportDescription.Text = "Show all the passwords a user has seen since it was last reset."
                    AlertLabel.Text = "Please be aware this report may take a while to execute, depending on how many password records the user has access to."
                    AlertDiv.Visible = True
                    EnableControls(True, True, False)
                Case 3
                    ReportName.Text = "What has a user been doing lately?"
                    ReportDescription.Text = "Show all auditing activity for a user."
                    ' Report 3 keeps only the shorter periods by removing the six entries from six
                    ' months up to three years, found by their text. Each text must match a
                    ' Duration item exactly, or FindItemByText returns nothing and the Remove call
                    ' fails.
                    Duration.FindItemByText("Past 6 Months").Remove()
                    Duration.FindItemByText("Past Year").Remove()
                    Duration.FindItemByText("Past 1.5 Years").Remove()
                    Duration.FindItemByText("Past 2 Years").Remove()
                    Duration.FindItemByText("Past 2.5 Years").Remove()
                    Duration.FindItemByText("Past 3 Years").Remove()
                    EnableControls(True, False, True)
                Case 4
                    ReportName.Text = "What Failed login attempts have there been?"
                    ReportDescription.Text = "Show any failed login attempts for a user."
                    EnableControls(True, True, True)
                Case 5
                    ' Report 5 drops the Duration item whose value is "0". Unlike report 3, it
                    ' finds the item by value, not by text.
                    Duration.FindItemByValue("0").Remove()
                    ReportName.Text = "Who hasn't logged in recently?"
                    ReportDescription.Text = "Show a list of user accounts who have not logged in recently."
                    EnableControls(False, False, True)
                Case 6
                    ReportName.Text = "Who has one or more Security Administrator roles?"
                    ReportDescription.Text = "Show all Security Administrators and what roles they have."
                    EnableControls(False, False, False)
                Case 7
                    ReportName.Text = "What Remote Sessions has a user been doing lately?"
                    ReportDescription.Text = "Shows a list of hosts the user has been performing remoting into using the Remote Session Launcher feature."
                    EnableControls(True, True, True)
                Case 8
                    ReportName.Text = "What user accounts are currently disabled?"
                    ReportDescription.Text = "Shows all user accounts which are currently disabled in Passwordstate."
                    EnableControls(False, False, False)
                Case 9
                    ReportName.Text = "What user accounts are set to expire?"
                    ReportDescription.Text = "Shows all user accounts which have an expiry date set for their account."
                    EnableControls(False, False, False)
                Case 10
                    ReportName.Text = "Which users have logged in using the Emergency Access account?"
                    ReportDescription.Text = "Shows which users have been logging in with the Emergency Access login account."
                    EnableControls(False, False, True)
                Case 11
                    ReportName.Text = "What user account impersonation has been occurring?"
                    ReportDescription.Text = "Shows all user accounts who have been 'impersonated' by a Security Administrator."
                    EnableControls(False, False, True)

                Case 12
                    ReportName.Text = "What passwords have failed Heartbeat?"
                    ReportDescription.Text = "Shows a list of password records where the most recent account Heartbeat has failed."
                    EnableControls(False, True, False)
                Case 13
                    ReportName.Text = "What passwords have failed Reset?"
                    ReportDescription.Text = "Shows a list of password records where the most recent password reset attempt has failed."
                    EnableControls(False, True, False)
                Case 14
                    ReportName.Text = "What passwords require checkout?"
                    ReportDescription.Text = "Shows a list of password records which require exclusive check-out in order for a user to have access the record."
                    EnableControls(False, True, False)
                Case 15
                    ReportName.Text = "What passwords are currently checked out?"
                    ReportDescription.Text = "Shows a list of password records which are currently checked out."
                    EnableControls(False, True, False)
                Case 16
                    ReportName.Text = "What passwords require a Reason to be specified for access?"
                    ReportDescription.Text = "Shows a list of password records which require a Reason to be specified as to why the user is accessing the record."
                    EnableControls(False, True, False)
                Case 17
                    ' Report 17 uses its own filter panel instead of the standard one, so it does
                    ' not call EnableControls. The wider filter box makes room for that panel, and
                    ' the password list picker is filled now, on first load only.
                    ReportFilter.Style.Add("width", "890px")
                    ReportName.Text = "What passwords are expiring soon?"
                    ReportDescription.Text = "Shows a list of password records which are soon to expire."
                    QuerySharedPasswordLists()
                    ExpiryingPasswordsReport.Visible = True
                    StandardReportFilters.Visible = False
                    FilterAdvice.Visible = False
                Case 18
                    ReportName.Text = "What passwords have recently been reset?"
                    ReportDescription.Text = "Shows a list of password records which have recently been reset."
                    EnableControls(False, True, True)
                Case 19
                    AlertDiv.Visible = True
                    ' The Label text is written out as HTML here, so the <br> and &nbsp; entities
                    ' render as a line break and an indent before the second note.
                    AlertLabel.Text = "Note: 1 Please be aware of the Linked Password column, as any linked passwords will show as duplicated password values." & "<br>" & "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & "Note: 2 The Duplication IDs column shows which records have the duplicated passwords - the same ID value here means any records with this ID are using the same password value."
                    ReportName.Text = "What password values have been reused?"
                    ReportDescription.Text = "Shows a list of password records who's value has been used across multiple password records."
                    EnableControls(False, True, True)
                Case 20
                    ReportName.Text = "What passwords have not been used lately?"
                    ReportDescription.Text = "Shows a sorted list of all password records sorted by the oldest audit activity date for the record - any type of audit event."
                    EnableControls(False, True, False)
                Case 21
                    ReportName.Text = "What Passwords are not being synced?"
                    ReportDescription.Text = "Shows a list of password records where the 'Enabled for Resets' option is deselected."
                    EnableControls(False, True, False)
                Case 22
                    ReportName.Text = "Passwords Strength Compliance Status"
                    ReportDescription.Text = "Shows a compliance report of whether records in a Password List meet the Password Strength Policies assigned to the list."
                    EnableControls(False, True, False)
                Case 23
                    ReportName.Text = "What permissions exist (all users and security groups)?"
                    ReportDescription.Text = "Shows all permissions assigned to Password Lists and Password records for all users and security groups."
                    EnableControls(False, True, False)
                Case 24
                    ReportName.Text = "What permissions exist for a user?"
                    ReportDescription.Text = "Shows all permissions assigned to Password Lists and Password records for a specific user."
                    EnableControls(True, True, False)
                Case 25
                    ReportName.Text = "What Permissions exist for a Security Group?"
                    ReportDescription.Text = "Shows all permissions assigned to Password Lists and Password records for a specific security group."
                    EnableControls(True, True, False)
                Case 26
                    ReportName.Text = "What permissions have changed recently?"
                    ReportDescription.Text = "Shows a list of recent changes to permissions on Password Lists and Password records."
                    EnableControls(False, False, True)
                Case 27
                    ReportName.Text = "Who has been approved access to passwords recently?"
                    ReportDescription.Text = "Shows recently approved Access Requests to Password List and Password records - this is for the Request Access feature."
                    EnableControls(False, False, True)
                Case 28
                    ReportName.Text = "Who has been denied access to passwords recently?"
                    ReportDescription.Text = "Shows recently denied Access Requests to Password List and Password records - this is for the Request Access feature."
                    EnableControls(False, False, True)

                Case 29
                    ReportName.Text = "Remote Session Launcher Activity"
                    ReportDescription.Text = "Shows all Remote Session Launcher feature activity."
                    EnableControls(False, False, True)
                Case 30
                    ReportName.Text = "Browser Extension Activity"
                    ReportDescription.Text = "Shows all Browser Extension feature activity."
                    EnableControls(False, False, True)
                Case 31
                    ReportName.Text = "Mobile Client Actviity"
                    ReportDescription.Text = "Shows all Mobile Client feature activity."
                    EnableControls(False, False, True)
                Case 32
                    ReportName.Text = "API Activity"
                    ReportDescription.Text = "Shows all API feature activity."
                    EnableControls(False, False, True)
                Case 33
                    ReportName.Text = "Self Destruct Activity"
                    ReportDescription.Text = "Shows all Self Destruct feature activity."
                    EnableControls(False, False, True)
                Case 34
                    ReportName.Text = "Passive High Availability Module Activity"
                    ReportDescription.Text = "Shows all High Availability Module feature activity - when set in Passive Mode."
                    EnableControls(False, False, True)
            End Select

            ' The audit text is built from ReportName.Text, so it must run after the Select above
            ' has set the title. Because it sits inside the first-load block, paging, filtering or
            ' re-running the report on postback adds no further entries.
            Audit.AddAuditing("Reporting", Session("FirstName") & " " & Session("Surname") & " (" & Session("UserID") & ") run the report '" & ReportName.Text & "'.", 0, 0)
        End If

    End Sub

    ''' <summary>
    ''' Sets which of the three standard filters the user can change. Page_Load passes a fixed
    ''' triple for each report ID, in the order user, sites, duration.
    ''' </summary>
    Sub EnableControls(ByVal EnableUserAccounts As Boolean, ByVal EnableSites As Boolean, ByVal EnableDuration As Boolean)
        UsersSecurityGroups.Enabled = EnableUserAccounts
        Sites.Enabled = EnableSites
        Duration.Enabled = EnableDuration
    End Sub

    ''' <summary>
    ''' Builds the Sites drop-down item by item rather than binding it. Each site row becomes an
    ''' item whose text is the SiteLocation column and whose value is SiteID.
    ''' </summary>
    Sub QuerySites()
        Dim All As New RadComboBoxItem, Internal As New RadComboBoxItem

        Dim dt As DataTable = Passwordstate.SiteLocation.QuerySiteLocations({""})

        Dim i As Integer = 0
        For Each dr As DataRow In dt.Rows
            Dim RadComboBoxItem As New RadComboBoxItem
            RadComboBoxItem.Text = dr("SiteLocation").ToString()
            RadComboBoxItem.Value = dr("SiteID")
            ' Inserting at the running index i keeps the rows in table order, which is the same as
            ' appending.
            Sites.Items.Insert(i, RadComboBoxItem)
            i = i + 1
        Next

        ' Add the "All Sites" and "Internal" options 
        All.Text = "-- All Site Locations --"
        ' An empty value makes GetReportFromAPI leave SiteID out of the URL, so this default
        ' choice sends no site filter at all.
        All.Value = ""
        All.Selected = True
        ' Inserting at 0 and then at 1 pushes every site down two places, giving All, Internal,
        ' then the sites. Example: sites A and B end up at positions 2 and 3.
        Sites.Items.Insert(0, All)

        Internal.Text = "Internal"
        ' Unlike All, the value "0" is not empty, so choosing Internal sends SiteID=0.
        Internal.Value = "0"
        Sites.Items.Insert(1, Internal)

        Sites.DataBind()

        ' The table is only needed to build the items, so it is disposed once they exist.
        dt.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the report 17 password list picker with the lists returned for the session user,
    ''' labelling each with its full tree path.
    ''' </summary>
    Sub QuerySharedPasswordLists()
        ' Clearing first means a second call does not duplicate entries.
        PasswordListComboBox.Items.Clear()

        Dim dt As DataTable = PasswordList.QueryPasswordLists_Admin_ForExpiringPasswordsReport(Session("UserID"))

        Dim i As Integer = 0
        For Each dr As DataRow In dt.Rows
            ' Only rows whose Folder column reads "False" become items. Folder rows are skipped
            ' and do not advance i.
            If dr("Folder").ToString() = "False" Then
                Dim RadComboBoxItem As New RadComboBoxItem

                ' A root path of "\" already ends in a backslash, so the name is appended
                ' directly, while deeper paths get a separator. Example: "\" and "Servers" give
                ' "\Servers", while "\Infra" and "Servers" give "\Infra\Servers".
                If dr("TreePath").ToString() = "\" Then
                    RadComboBoxItem.Text = dr("TreePath").ToString() & dr("PasswordList")
                Else
                    RadComboBoxItem.Text = dr("TreePath").ToString() & "\" & dr("PasswordList")
                End If

                ' This PasswordListID is the value RunReport joins into the PasswordListIDs
                ' parameter for report 17.
                RadComboBoxItem.Value = dr("PasswordListID")
                ' vbCr puts the tree path on its own line in the tooltip.
                RadComboBoxItem.ToolTip = dr("Description") & vbCr & "(Tree Path = " & dr("TreePath").ToString() & ")"

                ' An empty ImageFileName falls back to the default key bullet image. Otherwise the
                ' file is loaded from the lookup images folder.
                If dr("ImageFileName").ToString() = "" Then
                    RadComboBoxItem.ImageUrl = "/images/bullet_key.png"
                Else
                    RadComboBoxItem.ImageUrl = "/images/LookupImages/" & dr("ImageFileName").ToString()
                End If

                PasswordListComboBox.Items.Insert(i, RadComboBoxItem)
                i = i + 1
            End If
        Next

        ' i counts the lists added, so with none the bind and sort steps are skipped. Otherwise
        ' items are sorted ascending by their text, which is the full path built above.
        If i > 0 Then
            PasswordListComboBox.DataBind()
            PasswordListComboBox.Sort = RadComboBoxSort.Ascending
            PasswordListComboBox.SortItems()
        End If
    End Sub

    ''' <summary>
    ''' The grid raises this whenever it needs data, for example on paging, sorting or filtering.
    ''' Each of those reruns the report against the API with the filter controls' current values.
    ''' </summary>
    Protected Sub RadGrid1_NeedDataSource(ByVal source As Object, ByVal e As Telerik.Web.UI.GridNeedDataSourceEventArgs) Handles RadGrid1.NeedDataSource
        RunReport()
    End Sub

    Protected Sub ReturnButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReturnButton.Click
        ' The single-argument Redirect ends the response, so nothing after it in the request runs.
        Response.Redirect("default.aspx")
    End Sub


    ''' <summary>
    ''' Runs for each grid column as it is created. It applies the same filter settings to every
    ''' column and fixes the display format of the known date columns and the visibility of AuditID.
    ''' </summary>
    Protected Sub RadGrid1_ColumnCreated(sender As Object, e As GridColumnCreatedEventArgs)

        'Hides AuditID column, must be a better way to do this, if only the datatable return was ordered dammit!
        e.Column.AutoPostBackOnFilter = True
        ' Every column gets a Contains filter that applies as soon as filter text is entered,
        ' without a separate filter menu choice.
        e.Column.CurrentFilterFunction = GridKnownFunction.Contains

        ' Need to set here otherwise other reports requiring similar fields will have the same format set for the date column from the last report query.  This forces it to be done every time the report is retrieved.
        If e.Column.UniqueName = "AuditDate" Then
            ' The cast assumes these date columns arrive as GridBoundColumn instances. The same
            ' cast and format logic repeat below for LastLoginDate, LastUpdated and ExpiryDate.
            Dim RadGridBoundColumn As GridBoundColumn = DirectCast(e.Column, GridBoundColumn)

            ' The user's own culture wins when it is set; otherwise the CultureInfo session value
            ' is used. Passing False ignores overrides from the server's regional settings.
            ' Example: en-GB has ShortDatePattern dd/MM/yyyy and LongTimePattern HH:mm:ss, so the
            ' format becomes {0:dd/MM/yyyy HH:mm:ss}.
            If Session("UserCultureInfo").ToString() <> "" Then
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            Else
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            End If
        End If

        ' Same culture-based date and time format as AuditDate, applied to the last login column.
        If e.Column.UniqueName = "LastLoginDate" Then
            Dim RadGridBoundColumn As GridBoundColumn = DirectCast(e.Column, GridBoundColumn)

            If Session("UserCultureInfo").ToString() <> "" Then
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            Else
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            End If
        End If

        ' Same format again for LastUpdated, so every date column in a report reads the same way.
        If e.Column.UniqueName = "LastUpdated" Then
            Dim RadGridBoundColumn As GridBoundColumn = DirectCast(e.Column, GridBoundColumn)

            If Session("UserCultureInfo").ToString() <> "" Then
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            Else
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            End If
        End If

        ' Same format for ExpiryDate, used when a report returns account or password expiry
        ' values.
        If e.Column.UniqueName = "ExpiryDate" Then
            Dim RadGridBoundColumn As GridBoundColumn = DirectCast(e.Column, GridBoundColumn)

            If Session("UserCultureInfo").ToString() <> "" Then
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("UserCultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            Else
                Dim dateFormatInfo As DateTimeFormatInfo = New CultureInfo(Session("CultureInfo").ToString(), False).DateTimeFormat
                RadGridBoundColumn.DataFormatString = "{0:" + dateFormatInfo.ShortDatePattern + " " + dateFormatInfo.LongTimePattern + "}"
            End If
        End If

        If e.Column.UniqueName = "AuditID" Then
            ' The column is only hidden, so AuditID stays in the bound data for each row.
            e.Column.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Exports every row of the current result as an .xlsx file. Filtering is switched off first so
    ''' the filter row is left out of the export.
    ''' </summary>
    Private Sub ExportButton_Click(sender As Object, e As System.EventArgs) Handles ExportButton.Click
        RadGrid1.AllowFilteringByColumn = False

        RadGrid1.ExportSettings.FileName = "PasswordstateReport"
        RadGrid1.ExportSettings.Excel.Format = GridExcelExportFormat.Xlsx
        ' IgnorePaging takes all rows rather than only the visible page. ExportOnlyData leaves out
        ' grid controls and styling.
        RadGrid1.ExportSettings.IgnorePaging = True
        RadGrid1.ExportSettings.ExportOnlyData = True
        ' The file is sent as a download attachment rather than shown inside the page.
        RadGrid1.ExportSettings.OpenInNewWindow = True
        RadGrid1.ExportSettings.SuppressColumnDataFormatStrings = False        ' Need to set here, as the column created event does not always get triggered
        RadGrid1.MasterTableView.RequiresBinding = False

        RadGrid1.MasterTableView.ExportToExcel()
    End Sub

    ''' <summary>
    ''' Same export as ExportButton_Click, but in Excel's HTML format and without setting
    ''' RequiresBinding.
    ''' </summary>
    Private Sub ExportButton2_Click(sender As Object, e As System.EventArgs) Handles ExportButton2.Click
        RadGrid1.AllowFilteringByColumn = False

        RadGrid1.ExportSettings.FileName = "PasswordstateReport"
        RadGrid1.ExportSettings.Excel.Format = GridExcelExportFormat.Html
        RadGrid1.ExportSettings.IgnorePaging = True
        RadGrid1.ExportSettings.ExportOnlyData = True
        RadGrid1.ExportSettings.OpenInNewWindow = True
        RadGrid1.ExportSettings.SuppressColumnDataFormatStrings = False        ' Need to set here, as the column created event does not always get triggered

        RadGrid1.MasterTableView.ExportToExcel()
    End Sub

    ''' <summary>
    ''' Starts a fresh run at the first page, so a smaller new result cannot leave the grid on a
    ''' page past its end. Rebind then redraws the grid from the data source RunReport has just set.
    ''' </summary>
    Private Sub RunReportButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RunReportButton.Click
        RadGrid1.CurrentPageIndex = 0
        RunReport()
        RadGrid1.Rebind()
    End Sub

    ''' <summary>
    ''' Second run button with the same steps as RunReportButton_Click, so both start the report the
    ''' same way.
    ''' </summary>
    Private Sub RunReportButton2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RunReportButton2.Click
        RadGrid1.CurrentPageIndex = 0
        RunReport()
        RadGrid1.Rebind()
    End Sub

    ''' <summary>
    ''' Picks the filter values that apply to the current ReportID and passes them to
    ''' GetReportFromAPI, which sets RadGrid1.DataSource. This method binds nothing itself; its
    ''' callers or the grid's own event do that.
    ''' </summary>
    Sub RunReport()
        Dim ReportID As Integer, ReportingAPIKey As String = ""

        ' Query the ReportingAPIKey
        ReportingAPIKey = Passwordstate.SystemSetting.QueryReportingAPIKey()

        ' Run the report
        ReportID = Request.QueryString("ReportID")

        ' Reports 1, 2, 24 and 25 need a chosen user or group; with no entry the grid gets an
        ' empty source and the API is not called. Reports 3, 4 and 7 call the API either way, with
        ' UserID left empty when nothing is chosen. Only the first picker entry is ever used.
        Select Case ReportID
            Case 1      ' What passwords a user can see?
                If UsersSecurityGroups.Entries.Count = 0 Then
                    ' An empty String array is a valid source with no rows, so the grid shows
                    ' nothing instead of the previous result.
                    RadGrid1.DataSource = New String() {}
                Else
                    GetReportFromAPI("1", ReportingAPIKey, "", UsersSecurityGroups.Entries(0).Value, "")
                End If
                Exit Select
            Case 2      ' What passwords a user still knows?
                If UsersSecurityGroups.Entries.Count = 0 Then
                    RadGrid1.DataSource = New String() {}
                Else
                    GetReportFromAPI("2", ReportingAPIKey, "", UsersSecurityGroups.Entries(0).Value, Sites.SelectedValue)
                End If
                Exit Select
            Case 3      ' What has a user been doing lately (audit activity)?
                If UsersSecurityGroups.Entries.Count = 0 Then
                    GetReportFromAPI("3", ReportingAPIKey, Duration.SelectedValue, "", "")
                Else
                    GetReportFromAPI("3", ReportingAPIKey, Duration.SelectedValue, UsersSecurityGroups.Entries(0).Value, "")
                End If

                Exit Select
            Case 4      ' What failed login attempts have there been?
                If UsersSecurityGroups.Entries.Count = 0 Then
                    GetReportFromAPI("4", ReportingAPIKey, Duration.SelectedValue, "", Sites.SelectedValue)
                Else
                    GetReportFromAPI("4", ReportingAPIKey, Duration.SelectedValue, UsersSecurityGroups.Entries(0).Value, Sites.SelectedValue)
                End If

                Exit Select
            Case 5      ' Who hasn't logged in recently?
                ' Reports 5, 10 and 11 send only the Duration choice, and reports 6, 8 and 9 send
                ' no filters at all.
                GetReportFromAPI("5", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 6      ' Who has one or more Security Administrator roles?
                GetReportFromAPI("6", ReportingAPIKey, "", "", "")
                Exit Select
            Case 7      ' What Remote Sessions has a user been doing lately?
                If UsersSecurityGroups.Entries.Count = 0 Then
                    GetReportFromAPI("7", ReportingAPIKey, Duration.SelectedValue, "", Sites.SelectedValue)
                Else
                    GetReportFromAPI("7", ReportingAPIKey, Duration.SelectedValue, UsersSecurityGroups.Entries(0).Value, Sites.SelectedValue)
                End If

                Exit Select
            Case 8      ' What user accounts are currently disabled?
                GetReportFromAPI("8", ReportingAPIKey, "", "", "")
                Exit Select
            Case 9      ' What user accounts are set to expire?
                GetReportFromAPI("9", ReportingAPIKey, "", "", "")
                Exit Select
            Case 10      ' Which users have logged in using the Emergency Access account?
                GetReportFromAPI("10", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 11      ' What user account impersonation has been occurring?
                GetReportFromAPI("11", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 12      ' What passwords have failed Heartbeat?
                ' Reports 12 to 16 and 19 to 23 filter by site only. The All choice has an empty
                ' value, so no SiteID is sent.
                GetReportFromAPI("12", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 13      ' What passwords have failed Reset?
                GetReportFromAPI("13", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 14      ' What passwords require check-out?
                GetReportFromAPI("14", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 15      ' What passwords are currently checked out?
                GetReportFromAPI("15", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 16      ' What passwords require a Reason to be specified for access?
                GetReportFromAPI("16", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 17      ' What passwords are expiring soon?
                Dim strPasswordIDs As New StringBuilder
                Dim count As Integer = 1
                Dim RunAPI As Boolean = True

                ' CheckedItems holds only the ticked password lists, in picker order.
                Dim _selectedItems As IList(Of RadComboBoxItem) = PasswordListComboBox.CheckedItems
                If _selectedItems.Count = 0 Then
                    ' do nothing
                Else
                    ' Joins the checked values with commas and no trailing comma. count is one
                    ' more than the number of items handled so far, so the last item is the one
                    ' where count equals the checked total. Example: values 4, 7 and 9 give
                    ' "4,7,9".
                    For Each lvi As RadComboBoxItem In _selectedItems
                        If count <> _selectedItems.Count Then
                            strPasswordIDs.Append(lvi.Value & ",")
                        Else
                            strPasswordIDs.Append(lvi.Value)
                        End If

                        count = count + 1
                    Next
                End If

                ' After the loop, count - 1 is the number of checked lists. If every list in the
                ' picker is checked, no IDs are sent. If none are checked, strPasswordIDs is empty
                ' and GetReportFromAPI leaves it out of the URL, so both cases send no list
                ' filter. Example: 3 of 5 checked sends those three IDs.
                If (count - 1) <> PasswordListComboBox.Items.Count Then
                    RunAPI = False
                End If

                If RunAPI Then
                    ' The Boolean Checked value becomes the text "True" or "False", so
                    ' QueryExpiredPasswords is never empty and is always added to the URL for this
                    ' report. ExpiringPasswordsPeriod.Text fills the Duration slot.
                    GetReportFromAPI("17", ReportingAPIKey, ExpiringPasswordsPeriod.Text, "", Sites.SelectedValue, "", "", QueryExpiredPasswords.Checked)
                Else
                    GetReportFromAPI("17", ReportingAPIKey, ExpiringPasswordsPeriod.Text, "", Sites.SelectedValue, strPasswordIDs.ToString(), "", QueryExpiredPasswords.Checked)
                End If

                Exit Select
            Case 18      ' What passwords have been recently reset?
                ' Report 18 sends the Duration choice and SiteID but never a user.
                GetReportFromAPI("18", ReportingAPIKey, Duration.SelectedValue, "", Sites.SelectedValue)
                Exit Select
            Case 19      ' What password values have been reused?
                GetReportFromAPI("19", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 20      ' What passwords have not been used for a long time?
                GetReportFromAPI("20", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 21      ' Which passwords are not being synched?
                GetReportFromAPI("21", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 22     ' Password strength Compliance report
                GetReportFromAPI("22", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 23     ' What permissions exist (all users and security groups)?
                GetReportFromAPI("23", ReportingAPIKey, "", "", Sites.SelectedValue)
                Exit Select
            Case 24      ' What permissions exist for a user?
                If UsersSecurityGroups.Entries.Count = 0 Then
                    RadGrid1.DataSource = New String() {}
                Else
                    GetReportFromAPI("24", ReportingAPIKey, "", UsersSecurityGroups.Entries(0).Value, Sites.SelectedValue)
                End If
                Exit Select
            Case 25      ' What permissions exist for a Security Group?
                If UsersSecurityGroups.Entries.Count = 0 Then
                    RadGrid1.DataSource = New String() {}
                Else
                    ' Report 25 sends the group's display name, Entries(0).Text, as
                    ' SecurityGroupName rather than putting an ID in UserID.
                    GetReportFromAPI("25", ReportingAPIKey, "", "", Sites.SelectedValue, "", UsersSecurityGroups.Entries(0).Text)
                End If
                Exit Select
            Case 26      ' What permissions have changed recently?
                ' Reports 26 to 34 take only the Duration choice. Their user and site arguments
                ' stay empty and are left out of the URL.
                GetReportFromAPI("26", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 27      ' Who has been approved access to password lists and records in the last X days?
                GetReportFromAPI("27", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 28      ' Who has been denied access to password lists and records in the last X days?
                GetReportFromAPI("28", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select

            Case 29    ' Remote Session Launcher Activity
                GetReportFromAPI("29", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 30   ' Browser Extension Activity
                GetReportFromAPI("30", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 31   ' Mobile Client Actviity
                GetReportFromAPI("31", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 32   ' API Activity
                GetReportFromAPI("32", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 33   ' Self Destruct Activity
                GetReportFromAPI("33", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
            Case 34   ' Passive High Availability Module Activity
                GetReportFromAPI("34", ReportingAPIKey, Duration.SelectedValue, "", "")
                Exit Select
        End Select

    End Sub

    ''' <summary>
    ''' Builds the reporting URL, calls it with a blocking GET and binds the parsed result to
    ''' RadGrid1. Duration is always in the URL, even when empty, while every other parameter is
    ''' appended only when it is not empty. Example: ReportID "4", Duration "30", UserID "12",
    ''' SiteID "" give the base URL followed by /api/reporting/4?Duration=30&amp;UserID=12.
    ''' </summary>
    Sub GetReportFromAPI(ByVal ReportID As String, ByVal ReportingAPIKey As String, ByVal Duration As String, ByVal UserID As String, ByVal SiteID As String, Optional ByVal PasswordListIDs As String = "", Optional ByVal SecurityGroupName As String = "", Optional ByVal QueryExpiredPasswords As String = "")
        Dim APIURL As String = Passwordstate.Common.GetSiteBaseURL() & "/api/reporting/" & ReportID & "?Duration=" & Duration

        If UserID <> "" Then
            APIURL = APIURL & "&UserID=" & UserID
        End If

        If SiteID <> "" Then
            APIURL = APIURL & "&SiteID=" & SiteID
        End If

        If PasswordListIDs <> "" Then
            APIURL = APIURL & "&PasswordListIDs=" & PasswordListIDs
        End If

        If SecurityGroupName <> "" Then
            ' The group name is escaped with Uri.EscapeDataString because it is display text that
            ' can hold spaces or characters such as &.
            APIURL = APIURL & "&SecurityGroupName=" & Uri.EscapeDataString(SecurityGroupName)
        End If

        If QueryExpiredPasswords <> "" Then
            APIURL = APIURL & "&QueryExpiredPasswords=" & QueryExpiredPasswords
        End If

        Dim apiRequest As HttpWebRequest = DirectCast(WebRequest.Create(APIURL), HttpWebRequest)

        ' The page waits as long as the reporting service takes. Some reports, such as report 2,
        ' can run for a long time.
        apiRequest.Timeout = System.Threading.Timeout.Infinite
        ' The key read in RunReport is sent in an APIKey header, and Platform is set to UI on
        ' every call.
        apiRequest.Headers.Add("APIKey", ReportingAPIKey)
        apiRequest.Headers.Add("Platform", "UI")
        apiRequest.Method = WebRequestMethods.Http.Get

        Dim dt As DataTable
        Dim responseString As String

        ' GetResponse throws a WebException for an HTTP error status or a failed connection.
        ' Nothing here catches it, so it leaves the page event that started the run.
        Dim apiResponse As HttpWebResponse = DirectCast(apiRequest.GetResponse(), HttpWebResponse)
        Using sr As New StreamReader(apiResponse.GetResponseStream())
            responseString = sr.ReadToEnd()

            ' Json.NET turns a JSON array of objects into a DataTable whose columns are named
            ' after the objects' properties.
            dt = JsonConvert.DeserializeObject(Of DataTable)(responseString)

            ' A reply with no rows is replaced by an empty String array, the same empty source
            ' RunReport uses when no user is chosen.
            If dt.Rows.Count > 0 Then
                RadGrid1.DataSource = dt
            Else
                RadGrid1.DataSource = New String() {}
            End If

            dt.Dispose()
        End Using
        ' The reader has already closed the response stream by this point, and the response itself
        ' is disposed last.
        apiResponse.Dispose()

    End Sub


#End Region

End Class
