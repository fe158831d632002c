' Stand-in for Telerik UI for ASP.NET AJAX, which no registry serves: RadComboBox and the base
' classes of its data-bound controls. A plain select, or a list of check boxes, posted back as
' ordinary form fields; the items live in view state, so what the code adds, removes or sorts on
' the first load is still there on every postback.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace Telerik.Web.UI

    Public Class RadDataBoundControl
        Inherits WebControl

        Public Property Skin As String
    End Class

    Public Class ControlItemContainer
        Inherits RadDataBoundControl

        Public Property CausesValidation As Boolean
        Public Property DataTextField As String
        Public Property DataValueField As String
    End Class

    Public Enum RadComboBoxFilter
        Contains
    End Enum

    Public Enum RadComboBoxSort
        Ascending
    End Enum

    Public Class RadComboBoxItem
        Inherits Control

        Friend Owner As RadComboBoxItemCollection
        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property Selected As Boolean
        Public Property ToolTip As String = ""
        Public Property ImageUrl As String = ""
        ''' <summary>
        ''' Friend here, so only posted check boxes set it; Telerik's Checked is public, and page
        ''' code can tick an item itself.
        ''' </summary>
        Friend Property Checked As Boolean

        Public Sub Remove()
            Owner.Remove(Me)
        End Sub
    End Class

    Public Class RadComboBoxItemCollection
        Inherits Collection(Of RadComboBoxItem)

        Protected Overrides Sub InsertItem(index As Integer, item As RadComboBoxItem)
            item.Owner = Me
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Public Class RadComboBox
        Inherits ControlItemContainer
        Implements IPostBackDataHandler

        Public ReadOnly Property Items As New RadComboBoxItemCollection
        Public Property AutoPostBack As Boolean
        Public Property CheckBoxes As Boolean
        Public Property EnableCheckAllItemsCheckBox As Boolean
        Public Property EmptyMessage As String = ""
        ''' <summary>
        ''' MaxHeight, DropDownWidth and NoWrap are kept but never rendered, unlike Telerik, which
        ''' sizes and wraps its drop-down by them.
        ''' </summary>
        Public Property MaxHeight As Unit
        Public Property DropDownWidth As Unit
        Public Property NoWrap As Boolean
        ''' <summary>
        ''' Filter, AllowCustomText and MarkFirstMatch have no effect, since nothing can be typed
        ''' into a plain select or check-box list; Telerik's box takes typed text and filters or
        ''' highlights items by it.
        ''' </summary>
        Public Property Filter As RadComboBoxFilter
        Public Property AllowCustomText As Boolean
        Public Property MarkFirstMatch As Boolean
        Public Property Sort As RadComboBoxSort

        Public Function FindItemByText(text As String) As RadComboBoxItem
            Return Items.FirstOrDefault(Function(i) i.Text = text)
        End Function

        Public Function FindItemByValue(value As String) As RadComboBoxItem
            Return Items.FirstOrDefault(Function(i) i.Value = value)
        End Function

        ''' <summary>
        ''' Read-only here, whereas Telerik's SelectedValue can also be set to select the item with
        ''' that value.
        ''' </summary>
        Public ReadOnly Property SelectedValue As String
            Get
                Dim item = Items.FirstOrDefault(Function(i) i.Selected)
                Return If(item Is Nothing, "", item.Value)
            End Get
        End Property

        Public ReadOnly Property CheckedItems As IList(Of RadComboBoxItem)
            Get
                Return Items.Where(Function(i) i.Checked).ToList()
            End Get
        End Property

        Public Sub SortItems()
            Dim sorted = Items.OrderBy(Function(i) i.Text, StringComparer.OrdinalIgnoreCase).ToList()
            Items.Clear()
            sorted.ForEach(AddressOf Items.Add)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim state = Items.SelectMany(Function(i) {i.Text, i.Value, i.ToolTip, i.ImageUrl, i.Selected.ToString(), i.Checked.ToString()})
            Return New Pair(MyBase.SaveViewState(), state.ToArray())
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim state = DirectCast(savedState, Pair)
            MyBase.LoadViewState(state.First)
            Dim fields = DirectCast(state.Second, String())
            Items.Clear()
            For i = 0 To fields.Length - 1 Step 6
                Items.Add(New RadComboBoxItem With {.Text = fields(i), .Value = fields(i + 1), .ToolTip = fields(i + 2),
                          .ImageUrl = fields(i + 3), .Selected = Boolean.Parse(fields(i + 4)), .Checked = Boolean.Parse(fields(i + 5))})
            Next
        End Sub

        ''' <summary>
        ''' Registered on every render, so it runs before Page_Load on each postback, even when no
        ''' box is ticked. A disabled control posts nothing and keeps its state.
        ''' </summary>
        Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted = postCollection.GetValues(UniqueID)
            If CheckBoxes Then
                For Each item In Items
                    item.Checked = posted IsNot Nothing AndAlso posted.Contains(item.Value)
                Next
            ElseIf posted IsNot Nothing Then
                For Each item In Items
                    item.Selected = (item.Value = posted(0))
                Next
            End If
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Enabled Then Page.RegisterRequiresPostBack(Me)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If Not CheckBoxes Then
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
                If AutoPostBack Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
                AddAttributesToRender(writer)
                writer.RenderBeginTag(HtmlTextWriterTag.Select)
                For Each item In Items
                    writer.WriteBeginTag("option")
                    writer.WriteAttribute("value", item.Value, True)
                    If item.Selected Then writer.WriteAttribute("selected", "selected")
                    If item.ToolTip <> "" Then writer.WriteAttribute("title", item.ToolTip, True)
                    writer.Write(HtmlTextWriter.TagRightChar)
                    writer.WriteEncodedText(item.Text)
                    writer.WriteEndTag("option")
                Next
                writer.RenderEndTag()
                Return
            End If

            ' AutoPostBack is not rendered for the check boxes, so ticking one posts nothing until
            ' some other control posts the page; Telerik posts back when an item is checked if
            ' AutoPostBack is set.
            AddAttributesToRender(writer)
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            Dim checkedItems = Me.CheckedItems
            writer.WriteEncodedText(If(checkedItems.Count = 0, EmptyMessage, String.Join(", ", checkedItems.Select(Function(i) i.Text))))
            writer.WriteBreak()
            If EnableCheckAllItemsCheckBox Then
                ' Ticks or clears every box of this list; it posts nothing itself.
                writer.Write("<label><input type=""checkbox"" onclick=""var b=this.parentNode.parentNode.getElementsByTagName('input');for(var i=0;i<b.length;i++)b[i].checked=this.checked;""")
                If Not Enabled Then writer.Write(" disabled=""disabled""")
                writer.Write(" />Check All</label>")
                writer.WriteBreak()
            End If
            For Each item In Items
                If item.ToolTip <> "" Then writer.AddAttribute(HtmlTextWriterAttribute.Title, item.ToolTip)
                writer.RenderBeginTag(HtmlTextWriterTag.Label)
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "checkbox")
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
                writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Value)
                If item.Checked Then writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked")
                If Not Enabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
                If item.ImageUrl <> "" Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveUrl(item.ImageUrl))
                    writer.RenderBeginTag(HtmlTextWriterTag.Img)
                    writer.RenderEndTag()
                End If
                writer.WriteEncodedText(item.Text)
                writer.RenderEndTag()
                writer.WriteBreak()
            Next
            writer.RenderEndTag()
        End Sub
    End Class

End Namespace
