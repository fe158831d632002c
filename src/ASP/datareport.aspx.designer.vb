Option Strict On
Option Explicit On


Namespace ASP
Partial Public Class admin_reporting_datareport_aspx

    '''<summary>
    '''Head1 control.
    '''</summary>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''litHead control.
    '''</summary>
    Protected WithEvents litHead As Global.System.Web.UI.WebControls.Literal

    '''<summary>
    '''Image1 control.
    '''</summary>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ReportName control.
    '''</summary>
    Protected WithEvents ReportName As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ReportDescription control.
    '''</summary>
    Protected WithEvents ReportDescription As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''AlertDiv control.
    '''</summary>
    Protected WithEvents AlertDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''AlertLabel control.
    '''</summary>
    Protected WithEvents AlertLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ReportFilter control.
    '''</summary>
    Protected WithEvents ReportFilter As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''StandardReportFilters control.
    '''</summary>
    Protected WithEvents StandardReportFilters As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''UserGroupLabel control.
    '''</summary>
    Protected WithEvents UserGroupLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''RunReportButton control.
    '''</summary>
    Protected WithEvents RunReportButton As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ExpiryingPasswordsReport control.
    '''</summary>
    Protected WithEvents ExpiryingPasswordsReport As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ExpiringPasswordsPeriod control.
    '''</summary>
    Protected WithEvents ExpiringPasswordsPeriod As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''QueryExpiredPasswords control.
    '''</summary>
    Protected WithEvents QueryExpiredPasswords As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''RunReportButton2 control.
    '''</summary>
    Protected WithEvents RunReportButton2 As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''SearchLoadingImage2 control.
    '''</summary>
    Protected WithEvents SearchLoadingImage2 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''SearchLoadingImage control.
    '''</summary>
    Protected WithEvents SearchLoadingImage As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''ExportLabel control.
    '''</summary>
    Protected WithEvents ExportLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''FilterAdvice control.
    '''</summary>
    Protected WithEvents FilterAdvice As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''ReturnButton control.
    '''</summary>
    Protected WithEvents ReturnButton As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ExportButton control.
    '''</summary>
    Protected WithEvents ExportButton As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''ExportButton2 control.
    '''</summary>
    Protected WithEvents ExportButton2 As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''Image2 control.
    '''</summary>
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image

    '''<summary>
    '''form1 control.
    '''</summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
End Namespace
