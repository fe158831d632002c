' Stand-in for the wider app's sign-in page, served at /logon.aspx in the same web application so
' that the report page reads the session it fills. Given the user name of a user in the Users
' table, it fills the session as the app's sign-in does and returns to the page asked for; any
' other name is refused. It checks no password.
Imports System.Configuration
Imports System.Web
Imports System.Web.SessionState
Imports MySqlConnector

Public Class SignIn
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim message = ""
        Dim userName = context.Request.Form("UserName")
        If userName IsNot Nothing Then
            Using connection As New MySqlConnection(ConfigurationManager.ConnectionStrings("Reporting").ConnectionString),
                  command As New MySqlCommand("SELECT u.UserID, u.FirstName, u.Surname, u.UserCultureInfo, s.CultureInfo FROM Users u, SystemSettings s WHERE u.UserName = @UserName", connection)
                command.Parameters.AddWithValue("@UserName", userName)
                connection.Open()
                Using reader = command.ExecuteReader()
                    If reader.Read() Then
                        For Each name In {"UserID", "FirstName", "Surname", "UserCultureInfo", "CultureInfo"}
                            context.Session(name) = reader(name)
                        Next
                        context.Response.Redirect(If(context.Request.QueryString("ReturnUrl"), "/"), False)
                        Return
                    End If
                End Using
            End Using
            message = "<p>Unknown user name.</p>"
        End If
        context.Response.Write("<!DOCTYPE html><html><head><title>Sign in</title></head><body>" & message &
            "<form method=""post""><label>User name <input type=""text"" name=""UserName"" /></label> <input type=""submit"" value=""Sign in"" /></form></body></html>")
    End Sub
End Class
