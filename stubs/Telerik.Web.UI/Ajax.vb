' Stand-in for Telerik UI for ASP.NET AJAX, which no registry serves: its AJAX pieces and skin URLs.
' Full postbacks stand in for partial ones, so these controls hold what the page sets and render
' no client script of their own.

Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits Control

        Public Property AsyncPostBackTimeout As Integer
    End Class

    Public Class AjaxClientEvents
        Public Property OnRequestStart As String
    End Class

    Public Class AjaxUpdatedControl
        Public Property ControlID As String
        Public Property LoadingPanelID As String
    End Class

    Public Class AjaxSetting
        Public Property AjaxControlID As String
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    ''' <summary>Renders nothing: the browser posts the whole page back.</summary>
    Public Class RadAjaxManager
        Inherits WebControl

        Public ReadOnly Property ClientEvents As New AjaxClientEvents
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    Public Enum AjaxLoadingPanelBackgroundPosition
        Center
    End Enum

    ''' <summary>Shown only during partial postbacks, so it never renders here.</summary>
    Public Class RadAjaxLoadingPanel
        Inherits WebControl

        Public Property Skin As String
        Public Property BackgroundTransparency As Integer
        Public Property BackgroundPosition As AjaxLoadingPanelBackgroundPosition

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>Its children inside a div. Not a naming container, so they keep their plain IDs.</summary>
    Public Class RadAjaxPanel
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub
    End Class

    Public Class RadCodeBlock
        Inherits Control
    End Class

End Namespace

Namespace Telerik.Web

    Public NotInheritable Class SkinRegistrar
        Public Shared Function GetWebResourceUrl(page As Page, type As Type, name As String) As String
            Return page.ClientScript.GetWebResourceUrl(type, name)
        End Function
    End Class

End Namespace
