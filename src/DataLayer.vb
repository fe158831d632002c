Imports System.Configuration
Imports System.Web
Imports MySqlConnector

' The app's business layer as far as the report page calls it: ADO.NET against the database that
' the "Reporting" connection string in Web.config names. Values always go in as parameters.
Namespace Passwordstate

    Friend Module Database
        Friend Function Query(sql As String, ParamArray parameters As MySqlParameter()) As DataTable
            Using connection As New MySqlConnection(ConfigurationManager.ConnectionStrings("Reporting").ConnectionString),
                  adapter As New MySqlDataAdapter(sql, connection)
                adapter.SelectCommand.Parameters.AddRange(parameters)
                Dim table As New DataTable
                adapter.Fill(table)
                Return table
            End Using
        End Function

        Friend Function SignedInUserID() As Object
            Return HttpContext.Current.Session("UserID")
        End Function
    End Module

    Public Class User
        Public Shared Function QueryAllUsers() As DataTable
            Return Query("SELECT UserID, CONCAT(FirstName, ' ', Surname) AS DisplayName FROM Users ORDER BY DisplayName")
        End Function
    End Class

    Public Class SecurityGroup
        Public Shared Function QueryAllSecurityGroups() As DataTable
            Return Query("SELECT SecurityGroupID, SecurityGroupName AS DisplayName FROM SecurityGroups ORDER BY SecurityGroupName")
        End Function
    End Class

    Public Class SiteLocation
        ''' <summary>Blank entries ask for no restriction; the others are the SiteIDs to return.</summary>
        Public Shared Function QuerySiteLocations(SiteIDs As String()) As DataTable
            Dim ids = SiteIDs.Where(Function(id) id <> "").ToArray()
            Dim where = If(ids.Length = 0, "", " WHERE SiteID IN (" & String.Join(", ", ids.Select(Function(id, i) "@Site" & i)) & ")")
            Return Query("SELECT SiteID, SiteLocation FROM SiteLocations" & where & " ORDER BY SiteLocation",
                         ids.Select(Function(id, i) New MySqlParameter("@Site" & i, id)).ToArray())
        End Function
    End Class

    Public Class PasswordList
        ''' <summary>
        ''' Every list and folder: a Security Administrator's report covers them all, whoever the
        ''' UserID is. Folder is a TINYINT(1), read back as Boolean.
        ''' </summary>
        Public Shared Function QueryPasswordLists_Admin_ForExpiringPasswordsReport(UserID As String) As DataTable
            Return Query("SELECT PasswordListID, PasswordList, TreePath, Folder, Description, ImageFileName FROM PasswordLists ORDER BY TreePath, PasswordList")
        End Function
    End Class

    Public Class SystemSetting
        Public Shared Function QueryReportingAPIKey() As String
            Return Query("SELECT ReportingAPIKey FROM SystemSettings").Rows(0)("ReportingAPIKey").ToString()
        End Function
    End Class

    Public Class Common
        Public Shared Function GetSiteBaseURL() As String
            Return Query("SELECT SiteBaseURL FROM SystemSettings").Rows(0)("SiteBaseURL").ToString()
        End Function

        ''' <summary>The site's own styling markup for the page head, or "" when it has none.</summary>
        Public Shared Function ReturnCSSStyling() As String
            Return Query("SELECT CSSStyling FROM SystemSettings").Rows(0)("CSSStyling").ToString()
        End Function

        ''' <summary>Sends a visitor who has not signed in to sign-in, which returns to the page asked for.</summary>
        Public Shared Sub QuerySessionStatus(PagePath As String)
            If SignedInUserID() Is Nothing Then
                Dim request = HttpContext.Current.Request
                HttpContext.Current.Response.Redirect("/logon.aspx?ReturnUrl=" & HttpUtility.UrlEncode(PagePath & request.Url.Query), True)
            End If
        End Sub
    End Class

    Public Class SecurityAdmin
        Public Shared Function QueryIfSecurityAdminRole(Role As String) As Boolean
            Return Query("SELECT COUNT(*) FROM SecurityAdminRoles WHERE UserID = @UserID AND Role = @Role",
                         New MySqlParameter("@UserID", SignedInUserID()), New MySqlParameter("@Role", Role)).Rows(0)(0) > 0
        End Function
    End Class

    Public Class Audit
        ''' <summary>One row for the signed-in user, stamped with the time.</summary>
        Public Shared Sub AddAuditing(ActivityType As String, Description As String, PasswordListID As Integer, PasswordID As Integer)
            Query("INSERT INTO Auditing (UserID, ActivityType, Description, PasswordListID, PasswordID, AuditDate) VALUES (@UserID, @ActivityType, @Description, @PasswordListID, @PasswordID, NOW())",
                  New MySqlParameter("@UserID", SignedInUserID()), New MySqlParameter("@ActivityType", ActivityType), New MySqlParameter("@Description", Description),
                  New MySqlParameter("@PasswordListID", PasswordListID), New MySqlParameter("@PasswordID", PasswordID))
        End Sub
    End Class

End Namespace
