' Stand-in for Telerik UI for ASP.NET AJAX, which no registry serves: RadGrid with paging, sorting,
' filtering and the two Excel exports. The rows last bound are kept in view state, so a postback
' that asks nothing of the grid shows them again without raising NeedDataSource.
Imports System.Collections.Specialized
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Namespace Telerik.Web.UI

    Public Enum GridKnownFunction
        Contains
    End Enum

    Public Enum GridExcelExportFormat
        Html
        Xlsx
    End Enum

    Public Enum AnimationType
        OutQuint
    End Enum

    Public Class AnimationSettings
        Public Property Type As AnimationType
        Public Property Duration As Integer
    End Class

    Public Class RadMenu
        Inherits RadDataBoundControl

        Public ReadOnly Property CollapseAnimation As New AnimationSettings
    End Class

    Public Class GridFilterMenu
        Inherits RadMenu
    End Class

    Public Class GridColumn
        Public Property UniqueName As String
        Public Property HeaderText As String
        Public Property Visible As Boolean = True
        Public Property AutoPostBackOnFilter As Boolean
        Public Property CurrentFilterFunction As GridKnownFunction
    End Class

    Public Class GridBoundColumn
        Inherits GridColumn

        Public Property DataField As String
        Public Property DataFormatString As String = ""
    End Class

    Public Class GridColumnCreatedEventArgs
        Inherits EventArgs

        Public Sub New(column As GridColumn)
            Me.Column = column
        End Sub

        Public ReadOnly Property Column As GridColumn
    End Class

    Public Class GridNeedDataSourceEventArgs
        Inherits EventArgs
    End Class

    Public Class GridSelecting
        Public Property AllowRowSelect As Boolean
    End Class

    Public Class GridResizing
        Public Property AllowResizeToFit As Boolean
        Public Property AllowColumnResize As Boolean
        Public Property AllowRowResize As Boolean
        Public Property ResizeGridOnColumnResize As Boolean
        Public Property ClipCellContentOnResize As Boolean
        Public Property EnableRealTimeResize As Boolean
    End Class

    Public Class GridClientSettings
        Public Enum GridColumnsReorderMethod
            Reorder
        End Enum

        Public Property AllowColumnsReorder As Boolean
        Public Property ReorderColumnsOnClient As Boolean
        Public Property ColumnsReorderMethod As GridColumnsReorderMethod
        Public Property EnableRowHoverStyle As Boolean
        Public ReadOnly Property Selecting As New GridSelecting
        Public ReadOnly Property Resizing As New GridResizing
    End Class

    Public Class GridExcelSettings
        Public Property Format As GridExcelExportFormat
    End Class

    Public Class GridExportSettings
        Public Property FileName As String = "RadGridExport"
        Public Property IgnorePaging As Boolean
        Public Property ExportOnlyData As Boolean
        Public Property OpenInNewWindow As Boolean
        Public Property SuppressColumnDataFormatStrings As Boolean
        Public ReadOnly Property Excel As New GridExcelSettings
    End Class

    Public Class GridTableView
        Private ReadOnly grid As RadGrid

        Friend Sub New(grid As RadGrid)
            Me.grid = grid
        End Sub

        Public Property RequiresBinding As Boolean

        Public Sub ExportToExcel()
            grid.ExportToExcel()
        End Sub
    End Class

    Public Class RadGrid
        Inherits RadDataBoundControl
        Implements IPostBackDataHandler, IPostBackEventHandler

        Public Event NeedDataSource As EventHandler(Of GridNeedDataSourceEventArgs)
        Public Event ColumnCreated As EventHandler(Of GridColumnCreatedEventArgs)

        Public Sub New()
            MasterTableView = New GridTableView(Me)
        End Sub

        Public Property DataSource As Object
        Public Property AllowPaging As Boolean
        Public Property AllowSorting As Boolean
        Public Property AllowFilteringByColumn As Boolean
        ''' <summary>
        ''' ShowStatusBar is never read and no status bar renders, unlike Telerik, which shows one
        ''' under the grid when it is True.
        ''' </summary>
        Public Property ShowStatusBar As Boolean
        Public Property AutoGenerateColumns As Boolean
        Public Property EnableLinqExpressions As Boolean
        Public Property PageSize As Integer = 10
        ''' <summary>
        ''' ClientSettings are kept but nothing reads them, so no column reordering, resizing, row
        ''' selection or hover styling happens here; Telerik does these in the browser when they are
        ''' set.
        ''' </summary>
        Public ReadOnly Property ClientSettings As New GridClientSettings
        Public ReadOnly Property ExportSettings As New GridExportSettings
        Public ReadOnly Property FilterMenu As New GridFilterMenu
        Public ReadOnly Property MasterTableView As GridTableView

        Public Property CurrentPageIndex As Integer
            Get
                Return If(ViewState("Page"), 0)
            End Get
            Set(value As Integer)
                ViewState("Page") = value
            End Set
        End Property

        ''' <summary>The rows last bound, or Nothing when the source was not a DataTable.</summary>
        Private ReadOnly Property Data As DataTable
            Get
                Return ViewState("Data")
            End Get
        End Property

        ''' <summary>Column name to the text its cells must contain.</summary>
        Private ReadOnly Property Filters As Hashtable
            Get
                Return If(ViewState("Filters"), New Hashtable)
            End Get
        End Property

        Public Sub Rebind()
            DataSource = Nothing
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs())
            ' A source that is not a DataTable leaves Data as Nothing, and the grid then shows no
            ' columns and "No records to display."; Telerik binds any enumerable source, such as a
            ' list or a DataView.
            ViewState("Data") = TryCast(DataSource, DataTable)
            ViewState("Bound") = True
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If ViewState("Bound") Is Nothing Then Rebind()
            If AllowFilteringByColumn Then Page.RegisterRequiresPostBack(Me)
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim prefix = UniqueID & "$Filter$", posted As New Hashtable
            For Each key In postCollection.AllKeys.Where(Function(k) k IsNot Nothing AndAlso k.StartsWith(prefix))
                If postCollection(key).Trim() <> "" Then posted(key.Substring(prefix.Length)) = postCollection(key).Trim()
            Next
            Dim old = Filters
            If posted.Count = old.Count AndAlso posted.Keys.Cast(Of Object).All(Function(k) Equals(posted(k), old(k))) Then Return False
            ViewState("Filters") = posted
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            CurrentPageIndex = 0
            Rebind()
        End Sub

        ''' <summary>"Sort$Column" sorts by that column, the other way on a second click; "Page$N" shows page N.</summary>
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim parts = eventArgument.Split({"$"c}, 2)
            Select Case parts(0)
                Case "Sort"
                    ' Only two states: a third click on the same column sorts ascending again,
                    ' whereas Telerik by default (AllowNaturalSort) returns to the unsorted order
                    ' on the third click.
                    ViewState("SortDescending") = ViewState("SortField") = parts(1) AndAlso Not ViewState("SortDescending")
                    ViewState("SortField") = parts(1)
                Case "Page"
                    CurrentPageIndex = CInt(parts(1))
                Case Else
                    Return
            End Select
            Rebind()
        End Sub

        Private Function CreateColumns() As List(Of GridBoundColumn)
            Dim columns As New List(Of GridBoundColumn)
            If Data Is Nothing OrElse Not AutoGenerateColumns Then Return columns
            For Each dataColumn As DataColumn In Data.Columns
                Dim column As New GridBoundColumn With {.UniqueName = dataColumn.ColumnName, .DataField = dataColumn.ColumnName, .HeaderText = dataColumn.ColumnName}
                ' Raised for data columns only; Telerik also raises ColumnCreated for its own
                ' structure columns, such as the expand column, so a handler there meets columns
                ' that are not GridBoundColumns.
                RaiseEvent ColumnCreated(Me, New GridColumnCreatedEventArgs(column))
                If column.Visible Then columns.Add(column)
            Next
            Return columns
        End Function

        ''' <summary>Every row that passes the filters, in sort order.</summary>
        Private Function FilteredRows() As DataRowView()
            If Data Is Nothing Then Return {}
            Dim view As New DataView(Data)
            Dim filters = Me.Filters
            ' The LIKE follows the table's CaseSensitive, which a DataTable has off by default, so
            ' filters here ignore case; Telerik's filtering matches case unless
            ' GroupingSettings.CaseSensitive is turned off.
            view.RowFilter = String.Join(" AND ", filters.Keys.Cast(Of String)().Where(Function(name) Data.Columns.Contains(name)).
                Select(Function(name) "Convert([" & name & "], 'System.String') LIKE '%" & EscapeLike(filters(name)) & "%'"))
            If ViewState("SortField") IsNot Nothing Then view.Sort = "[" & ViewState("SortField") & "]" & If(ViewState("SortDescending"), " DESC", " ASC")
            Return view.Cast(Of DataRowView)().ToArray()
        End Function

        Private Shared Function EscapeLike(value As String) As String
            Return String.Concat(value.Select(Function(c) If("*%[]".Contains(c), "[" & c & "]", If(c = "'"c, "''", c.ToString()))))
        End Function

        Private Function PageCount(rowCount As Integer) As Integer
            Return Math.Max(1, CInt(Math.Ceiling(rowCount / PageSize)))
        End Function

        Private Function PageRows(rows As DataRowView()) As IEnumerable(Of DataRowView)
            If Not AllowPaging Then Return rows
            Return rows.Skip(Math.Min(CurrentPageIndex, PageCount(rows.Length) - 1) * PageSize).Take(PageSize)
        End Function

        Private Shared Function CellText(column As GridBoundColumn, row As DataRowView, formatted As Boolean) As String
            Dim value = row(column.DataField)
            If formatted AndAlso column.DataFormatString <> "" AndAlso value IsNot DBNull.Value Then Return String.Format(column.DataFormatString, value)
            Return value.ToString()
        End Function

        Private Sub RenderPostBackLink(writer As HtmlTextWriter, argument As String, text As String)
            writer.AddAttribute(HtmlTextWriterAttribute.Href, "javascript:" & Page.ClientScript.GetPostBackEventReference(Me, argument))
            writer.RenderBeginTag(HtmlTextWriterTag.A)
            writer.WriteEncodedText(text)
            writer.RenderEndTag()
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim columns = CreateColumns()
            Dim rows = FilteredRows()
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "RadGrid RadGrid_" & Skin)
            AddAttributesToRender(writer)
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rgMasterTable")
            writer.RenderBeginTag(HtmlTextWriterTag.Table)
            writer.RenderBeginTag(HtmlTextWriterTag.Thead)
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            For Each column In columns
                writer.RenderBeginTag(HtmlTextWriterTag.Th)
                If AllowSorting Then
                    Dim arrow = If(ViewState("SortField") <> column.UniqueName, "", If(ViewState("SortDescending"), " ▼", " ▲"))
                    RenderPostBackLink(writer, "Sort$" & column.UniqueName, column.HeaderText & arrow)
                Else
                    writer.WriteEncodedText(column.HeaderText)
                End If
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
            If AllowFilteringByColumn AndAlso columns.Count > 0 Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rgFilterRow")
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                For Each column In columns
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
                    writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID & "$Filter$" & column.UniqueName)
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, If(Filters(column.UniqueName), ""))
                    If column.AutoPostBackOnFilter Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(Me, ""))
                    writer.RenderBeginTag(HtmlTextWriterTag.Input)
                    writer.RenderEndTag()
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            End If
            writer.RenderEndTag()
            writer.RenderBeginTag(HtmlTextWriterTag.Tbody)
            For Each row In PageRows(rows)
                writer.RenderBeginTag(HtmlTextWriterTag.Tr)
                For Each column In columns
                    writer.RenderBeginTag(HtmlTextWriterTag.Td)
                    writer.WriteEncodedText(CellText(column, row, True))
                    writer.RenderEndTag()
                Next
                writer.RenderEndTag()
            Next
            If rows.Length = 0 Then
                writer.Write("<tr class=""rgNoRecords""><td colspan=""{0}"">No records to display.</td></tr>", Math.Max(1, columns.Count))
            ElseIf AllowPaging Then
                Dim pages = PageCount(rows.Length), current = Math.Min(CurrentPageIndex, pages - 1)
                writer.Write("<tr class=""rgPager""><td colspan=""{0}"">", columns.Count)
                For index = 0 To pages - 1
                    If index = current Then writer.Write("<strong>{0}</strong>", index + 1) Else RenderPostBackLink(writer, "Page$" & index, (index + 1).ToString())
                    writer.Write(" ")
                Next
                writer.WriteEncodedText(String.Format("Page {0} of {1}, items {2} to {3} of {4}", current + 1, pages, current * PageSize + 1, Math.Min(rows.Length, (current + 1) * PageSize), rows.Length))
                writer.Write("</td></tr>")
            End If
            writer.RenderEndTag()
            writer.RenderEndTag()
            writer.RenderEndTag()
        End Sub

        ''' <summary>Answers the request with the rows as a download, after a fresh NeedDataSource.</summary>
        Friend Sub ExportToExcel()
            Rebind()
            Dim columns = CreateColumns()
            Dim rows = FilteredRows()
            Dim lines As New List(Of String()) From {columns.Select(Function(c) c.HeaderText).ToArray()}
            For Each row In If(ExportSettings.IgnorePaging, rows, PageRows(rows))
                lines.Add(columns.Select(Function(c) CellText(c, row, Not ExportSettings.SuppressColumnDataFormatStrings)).ToArray())
            Next

            Dim response = Page.Response
            response.Clear()
            If ExportSettings.Excel.Format = GridExcelExportFormat.Xlsx Then
                response.ContentType = "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
                response.AddHeader("Content-Disposition", "attachment; filename=" & ExportSettings.FileName & ".xlsx")
                response.BinaryWrite(WriteXlsx(lines))
            Else
                response.ContentType = "application/vnd.ms-excel"
                response.AddHeader("Content-Disposition", "attachment; filename=" & ExportSettings.FileName & ".xls")
                response.Write("<html><head><meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" /></head><body><table border=""1"">")
                For Each line In lines
                    response.Write("<tr>" & String.Concat(line.Select(Function(cell) "<td>" & HttpUtility.HtmlEncode(cell) & "</td>")) & "</tr>")
                Next
                response.Write("</table></body></html>")
            End If
            response.End()
        End Sub

        Private Shared Function WriteXlsx(lines As List(Of String())) As Byte()
            Using stream As New MemoryStream()
                Using document = SpreadsheetDocument.Create(stream, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
                    Dim workbookPart = document.AddWorkbookPart()
                    workbookPart.Workbook = New Workbook()
                    Dim worksheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
                    Dim sheetData As New SheetData()
                    worksheetPart.Worksheet = New Worksheet(sheetData)
                    workbookPart.Workbook.AppendChild(New Sheets(New Sheet With {.Id = workbookPart.GetIdOfPart(worksheetPart), .SheetId = 1UI, .Name = "Report"}))
                    For Each line In lines
                        sheetData.AppendChild(New Row(line.Select(Function(text) New Cell With {.DataType = CellValues.InlineString, .InlineString = New InlineString(New Text(text))})))
                    Next
                End Using
                Return stream.ToArray()
            End Using
        End Function
    End Class

End Namespace
