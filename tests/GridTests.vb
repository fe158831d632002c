Imports System.IO
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Xunit

''' <summary>
''' Each call to the helper signs in a new visitor and makes a fresh run.
''' </summary>
Public Class GridTests

    ''' <summary>Report 3 over the past 3 months: 12 rows from three users.</summary>
    Private Shared Function Report3Over3Months(userName As String) As Browser
        Dim page As New Browser(userName)
        page.Open(3)
        page.PostBack("RunReportButton", "", "Duration", "3")
        Return page
    End Function

    <Fact>
    Public Sub AReportOfMoreThanTenRowsPagesSortsAndFiltersThroughTheApi()
        Dim page = Report3Over3Months("alice")
        Assert.Equal(10, page.Rows().Count)
        ' A page holds 10 rows, so the 12 rows of the run span two pages.
        Assert.Contains("Page 1 of 2, items 1 to 10 of 12", page.Html)
        Dim calls = Browser.ApiCalls().Length

        ' The page index is zero-based, so Page$1 is the second page. Each page change costs one
        ' API call.
        page.PostBack("RadGrid1", "Page$1")
        Assert.Equal(2, page.Rows().Count)
        Assert.Equal(calls + 1, Browser.ApiCalls().Length)

        page.PostBack("RadGrid1", "Page$0")
        ' Sorting the same column twice flips the order: Alice comes first after the first sort
        ' and Carol after the second.
        page.PostBack("RadGrid1", "Sort$UserName")
        Assert.Equal({"Alice Walker", "Alice Walker", "Alice Walker", "Alice Walker", "Alice Walker", "Bob Jones"}, page.Column("UserName").Take(6))
        page.PostBack("RadGrid1", "Sort$UserName")
        Assert.Equal({"Carol Smith", "Carol Smith", "Carol Smith", "Bob Jones"}, page.Column("UserName").Take(4))

        ' The filter box is posted as a field with an empty argument. "copied" matches "Password
        ' Copied" regardless of case.
        page.PostBack("RadGrid1", "", "RadGrid1$Filter$Activity", "copied")
        Assert.Equal({"Password Copied", "Password Copied"}, page.Column("Activity"))
        Assert.Contains("Page 1 of 1, items 1 to 2 of 2", page.Html)

        ' Quotes and the expression language's wildcards are taken as plain text.
        page.PostBack("RadGrid1", "", "RadGrid1$Filter$Activity", "it's [50%]*")
        Assert.Contains("No records to display.", page.Html)
    End Sub

    <Fact>
    Public Sub AuditDateShowsInTheUsersCultureElseTheSitesAndAuditIDIsHidden()
        Dim page = Report3Over3Months("alice")
        Assert.DoesNotContain("AuditID", page.Headers())
        ' The value 301 appears in no cell, so the hidden column's data is not shown.
        Assert.DoesNotContain("301", page.Rows().SelectMany(Function(cells) cells))
        Assert.All(page.Column("AuditDate"), Sub(text) Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d$", text))

        page = Report3Over3Months("bob")
        ' Bob's dates come out in a different format from Alice's.
        Assert.All(page.Column("AuditDate"), Sub(text) Assert.Matches("^\d{1,2}/\d{1,2}/\d{4} \d{1,2}:\d\d:\d\d [AP]M$", text))
    End Sub

    <Fact>
    Public Sub BothExcelExportsHoldEveryRow()
        Dim page = Report3Over3Months("alice")
        page.PostBack("ExportButton", "")
        Assert.Equal("attachment; filename=PasswordstateReport.xlsx", page.Response.Content.Headers.GetValues("Content-Disposition").Single())
        Using workbook = SpreadsheetDocument.Open(New MemoryStream(page.Response.Content.ReadAsByteArrayAsync().Result), False)
            Dim rows = workbook.WorkbookPart.WorksheetParts.Single().Worksheet.Descendants(Of Row)().Select(Function(r) r.InnerText).ToList()
            ' 13 rows means the header plus all 12 data rows, not only the 10 on the first grid
            ' page.
            Assert.Equal(13, rows.Count)
            Assert.StartsWith("AuditDateUserIDUserName", rows(0))
            Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d", rows(1))
        End Using

        ' A new run is needed because the export reply replaced Html with the file, which holds no
        ' form to post back.
        page = Report3Over3Months("alice")
        page.PostBack("ExportButton2", "")
        Assert.Equal("attachment; filename=PasswordstateReport.xls", page.Response.Content.Headers.GetValues("Content-Disposition").Single())
        ' The header row plus the 12 data rows.
        Assert.Equal(13, Regex.Matches(page.Html, "<tr>").Count)
        Assert.DoesNotContain("AuditID", page.Html)
    End Sub

End Class
