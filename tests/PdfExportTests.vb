Imports System.IO
Imports System.Web
Imports Xunit

Public Class PdfExportTests

    <Fact>
    Public Sub ExportStampsHeaderFooterPageNumbersAndRepeatsTableHeader()
        NewRequest()
        Dim pages() As String = PdfPages(ExportStream(Report(DataTable("dt", 120)), Definition()))
        Assert.True(pages.Length >= 3)
        Dim rows As New List(Of Integer)
        For i As Integer = 0 To pages.Length - 1
            Assert.Contains("Quarterly Sales Report", pages(i))
            Assert.Contains("Page " & (i + 1) & " of " & pages.Length, pages(i))
            Assert.Equal(1, Count(pages(i), "dt Name"))
            Assert.Equal(1, Count(pages(i), "Amount"))
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(pages(i), "dt row (\d+)")
                rows.Add(CInt(m.Groups(1).Value))
            Next
        Next
        Assert.Equal(Enumerable.Range(1, 120), rows)
    End Sub

    <Fact>
    Public Sub StringFormExportsWithDefinitionDrivenHeaderAndFooter()
        NewRequest()
        Dim sDir As String = NewFolder()
        Dim sPdf As String = Path.Combine(sDir, "report.pdf")
        Dim sHtml As String = Report(DataTable("dt", 80), "<DIV>Title</DIV>", "Footer text") _
            .Replace("-end""></SPAN>", "-end"" />")
        Dim pdf As New rdPdf8()
        pdf.BuildPdf(sHtml, sPdf, Definition(), "")
        Dim pages() As String = PdfPages(sPdf)
        Assert.True(pages.Length >= 2)
        Assert.All(pages, Sub(p)
                              Assert.Contains("Title", p)
                              Assert.Contains("Footer text", p)
                          End Sub)
        Assert.Contains("dt row 80", pages.Last())
    End Sub
End Class
