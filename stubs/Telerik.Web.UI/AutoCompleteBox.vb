' Stand-in for Telerik UI for ASP.NET AJAX, which no registry serves: RadAutoCompleteBox.
' What the user types posts back; the source rows whose text contains it are offered through
' DropDownItemTemplate, and a click on one posts it back as the entry. Only rows of the source
' can become entries.
Imports System.Collections.Specialized

Namespace Telerik.Web.UI

    Public Enum RadAutoCompleteFilter
        Contains
    End Enum

    Public Enum RadAutoCompleteInputType
        Token
    End Enum

    Public Enum RadAutoCompleteSelectionMode
        [Single]
    End Enum

    Public Class AutoCompleteTextSettings
        Public Property SelectionMode As RadAutoCompleteSelectionMode
    End Class

    Public Class AutoCompleteBoxEntry
        Public Property Text As String
        Public Property Value As String
    End Class

    Public Class RadAutoCompleteBox
        Inherits RadDataBoundControl
        Implements IPostBackDataHandler, IPostBackEventHandler

        Private typedText As String = ""

        Public Property DataSource As Object
        Public Property DataTextField As String
        Public Property DataValueField As String
        Public Property Filter As RadAutoCompleteFilter
        Public Property DropDownItemTemplate As ITemplate
        ''' <summary>
        ''' DropDownWidth, DropDownHeight and ShowLoadingIcon are kept but never read, so the
        ''' offered rows take their natural size and no loading icon shows, unlike Telerik, which
        ''' sizes its drop-down by them and shows the icon while results load.
        ''' </summary>
        Public Property DropDownWidth As Unit
        Public Property DropDownHeight As Unit
        Public Property MaxResultCount As Integer
        Public Property ShowLoadingIcon As Boolean
        ''' <summary>
        ''' AllowCustomEntry is never read, so only a row of the source becomes an entry, whereas
        ''' Telerik lets the typed text itself become an entry when it is True.
        ''' </summary>
        Public Property AllowCustomEntry As Boolean
        Public Property InputType As RadAutoCompleteInputType
        Public ReadOnly Property TextSettings As New AutoCompleteTextSettings
        ''' <summary>
        ''' OnClientLoad is never rendered, so the client function it names never runs, unlike
        ''' Telerik, which calls it once the box loads in the browser.
        ''' </summary>
        Public Property OnClientLoad As String
        Public Property AutoPostBack As Boolean
        Public ReadOnly Property Entries As New List(Of AutoCompleteBoxEntry)

        Private Function SourceRows() As IEnumerable
            Dim table = TryCast(DataSource, DataTable)
            Return If(table IsNot Nothing, table.DefaultView, DirectCast(DataSource, IEnumerable))
        End Function

        Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            typedText = postCollection(postDataKey).Trim()
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        ''' <summary>The argument is the value of the row picked; an empty one removes the entry.</summary>
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Entries.Clear()
            For Each row In SourceRows()
                If DataBinder.Eval(row, DataValueField).ToString() = eventArgument Then
                    Entries.Add(New AutoCompleteBoxEntry With {.Text = DataBinder.Eval(row, DataTextField).ToString(), .Value = eventArgument})
                    typedText = ""
                End If
            Next
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), Entries.SelectMany(Function(e) {e.Text, e.Value}).ToArray())
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim state = DirectCast(savedState, Pair)
            MyBase.LoadViewState(state.First)
            Dim fields = DirectCast(state.Second, String())
            For i = 0 To fields.Length - 1 Step 2
                Entries.Add(New AutoCompleteBoxEntry With {.Text = fields(i), .Value = fields(i + 1)})
            Next
        End Sub

        ''' <summary>The rows offered for the typed text, each bound through the template.</summary>
        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If typedText = "" OrElse Entries.Count > 0 OrElse Not Enabled Then Return
            For Each row In SourceRows()
                If MaxResultCount > 0 AndAlso Controls.Count = MaxResultCount Then Exit For
                If DataBinder.Eval(row, DataTextField).ToString().IndexOf(typedText, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Dim item As New AutoCompleteBox.DropDownItem(row, DataBinder.Eval(row, DataValueField).ToString())
                    DropDownItemTemplate.InstantiateIn(item)
                    Controls.Add(item)
                    item.DataBind()
                End If
            Next
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            AddAttributesToRender(writer)
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            If Entries.Count > 0 Then
                writer.RenderBeginTag(HtmlTextWriterTag.Span)
                writer.WriteEncodedText(Entries(0).Text & " ")
                If Enabled Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" & Page.ClientScript.GetPostBackEventReference(Me, ""))
                    writer.RenderBeginTag(HtmlTextWriterTag.A)
                    writer.Write("&times;")
                    writer.RenderEndTag()
                End If
                writer.RenderEndTag()
            Else
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
                writer.AddAttribute(HtmlTextWriterAttribute.Value, typedText)
                ' Matches appear only after a postback, here through onchange and only with
                ' AutoPostBack; Telerik fetches them in the browser as the user types, without
                ' posting the page.
                If AutoPostBack Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
                If Not Enabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
                If typedText <> "" AndAlso Enabled Then writer.Write(If(Controls.Count = 0, "<div>No matches</div>", "<ul>"))
                For Each item As AutoCompleteBox.DropDownItem In Controls
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, Page.ClientScript.GetPostBackEventReference(Me, item.Value))
                    writer.RenderBeginTag(HtmlTextWriterTag.Li)
                    item.RenderControl(writer)
                    writer.RenderEndTag()
                Next
                If Controls.Count > 0 Then writer.Write("</ul>")
            End If
            writer.RenderEndTag()
        End Sub
    End Class

End Namespace

Namespace Telerik.Web.UI.AutoCompleteBox

    ''' <summary>The binding container of one offered row.</summary>
    Public Class DropDownItem
        Inherits Control
        Implements INamingContainer, IDataItemContainer

        Friend ReadOnly Value As String

        Public Sub New(dataItem As Object, value As String)
            Me.DataItem = dataItem
            Me.Value = value
        End Sub

        Public ReadOnly Property DataItem As Object Implements IDataItemContainer.DataItem
        Public ReadOnly Property DataItemIndex As Integer Implements IDataItemContainer.DataItemIndex
        Public ReadOnly Property DisplayIndex As Integer Implements IDataItemContainer.DisplayIndex
    End Class

End Namespace
