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
End Class
