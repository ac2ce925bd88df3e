Imports System.IO
Imports System.Web
Imports Xunit

Public Class PdfExportTests

    ''' <summary>
    ''' Exports a 120-row table with the default definition. The header DIV and the footer text
    ''' containing rdPrintablePageNr and rdPrintablePageCount come from Report's defaults. The
    ''' page-count assertion makes sure there are real page breaks to check.
    ''' </summary>
    <Fact>
    Public Sub ExportStampsHeaderFooterPageNumbersAndRepeatsTableHeader()
        NewRequest()
        Dim pages() As String = PdfPages(ExportStream(Report(DataTable("dt", 120)), Definition()))
        Assert.True(pages.Length >= 3)
        Dim rows As New List(Of Integer)
        For i As Integer = 0 To pages.Length - 1
            Assert.Contains("Quarterly Sales Report", pages(i))
            ' The footer placeholders are expected to become the 1-based page number and the page
            ' total. Every page must carry both, so numbering has to run across the whole
            ' document.
            Assert.Contains("Page " & (i + 1) & " of " & pages.Length, pages(i))
            ' The table header is expected exactly once per page: it repeats after each break but
            ' is never doubled. "Amount" appears only in the header, because the cells under it
            ' hold numbers.
            Assert.Equal(1, Count(pages(i), "dt Name"))
            Assert.Equal(1, Count(pages(i), "Amount"))
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(pages(i), "dt row (\d+)")
                rows.Add(CInt(m.Groups(1).Value))
            Next
        Next
        ' The rows gathered page by page must be exactly 1 to 120 in order, so no break loses,
        ' repeats or reorders a row.
        Assert.Equal(Enumerable.Range(1, 120), rows)
    End Sub

    <Fact>
    Public Sub StringFormExportsWithDefinitionDrivenHeaderAndFooter()
        NewRequest()
        Dim sDir As String = NewFolder()
        Dim sPdf As String = Path.Combine(sDir, "report.pdf")
        ' The Replace matches both "rdPageHeader-end" and "rdPageFooter-end", turning the empty
        ' end spans into self-closing tags. The string form must still find the header and footer
        ' with that markup.
        Dim sHtml As String = Report(DataTable("dt", 80), "<DIV>Title</DIV>", "Footer text") _
            .Replace("-end""></SPAN>", "-end"" />")
        Dim pdf As New rdPdf8()
        pdf.BuildPdf(sHtml, sPdf, Definition(), "")
        Dim pages() As String = PdfPages(sPdf)
        Assert.True(pages.Length >= 2)
        ' The header and footer text are expected on every page, not only on the first and last.
        Assert.All(pages, Sub(p)
                              Assert.Contains("Title", p)
                              Assert.Contains("Footer text", p)
                          End Sub)
        Assert.Contains("dt row 80", pages.Last())
    End Sub

    ''' <summary>
    ''' The expected sizes are in points at 72 per inch, with Definition's margins adding 1 inch
    ''' across and 1.5 inches down. For example, "8" by "6" gives (8+1)×72 = 648 by (6+1.5)×72 =
    ''' 540. LANDSCAPE's 756 x 576 implies a 9.5 by 6.5 inch content area, and PORTRAIT/LETTER's 540
    ''' x 792 implies the same area turned.
    ''' </summary>
    <Theory>
    <InlineData("8", "6", "648 x 540")>
    <InlineData("LANDSCAPE", "LANDSCAPE", "756 x 576")>
    <InlineData("PORTRAIT", "LETTER", "540 x 792")>
    Public Sub PageSizeIsContentSizePlusMargins(ByVal sWidth As String, ByVal sHeight As String, ByVal sSize As String)
        NewRequest()
        ' The path is quoted so that a temporary folder containing spaces still reaches pdfinfo as
        ' one argument.
        Dim sInfo As String = RunTool("pdfinfo", """" & ExportStream(Report(DataTable("dt", 5)), Definition(), "", sWidth, sHeight) & """")
        Assert.Matches("Page size:\s+" & sSize & " pts", sInfo)
    End Sub

    ''' <summary>
    ''' Each case is expected to switch repeated table headers off. The first four do it through a
    ''' column child element or an empty column Header. The last does it through the Application
    ''' constant set to "false".
    ''' </summary>
    <Theory>
    <InlineData("<MoreInfoRow />", "")>
    <InlineData("<SubDataTable />", "")>
    <InlineData("<IncludeFrame />", "")>
    <InlineData("<DataTableColumn ID=""x"" Header="""" />", "")>
    <InlineData("", "false")>
    Public Sub DefinitionRulesTurnRepeatedTableHeadersOff(ByVal sColumnChild As String, ByVal sRepeatConstant As String)
        NewRequest().Application("rdConstant-rdPdfRepeatTableHeaders") = sRepeatConstant
        Dim xmlDef As Xml.XmlDocument = Definition("<DataTable ID=""dt""><DataTableColumn ID=""n"" Header=""Name"" />" & sColumnChild & "</DataTable>")
        Dim pages() As String = PdfPages(ExportStream(Report(DataTable("dt", 120)), xmlDef))
        Assert.True(pages.Length >= 3)
        ' Across pages joined into one string, the header must appear only once, on the first
        ' page.
        Assert.Equal(1, Count(String.Join("", pages), "dt Name"))
    End Sub

    <Fact>
    Public Sub TableOnlyExportKeepsThatTableWithItsHeaderRepeated()
        NewRequest()
        Dim xmlDef As Xml.XmlDocument = Definition("<DataTable ID=""dtA""><DataTableColumn ID=""a"" Header=""A"" /></DataTable>" & _
                                                   "<DataTable ID=""dtB""><DataTableColumn ID=""b"" Header=""B"" /></DataTable>")
        ' Passing "dtB" as the table ID is expected to export that table alone, dropping the intro
        ' DIV and the other table.
        Dim pages() As String = PdfPages(ExportStream(Report("<DIV>Intro text</DIV>" & DataTable("dtA", 10) & DataTable("dtB", 120)), xmlDef, "dtB"))
        Dim sAll As String = String.Join("", pages)
        Assert.DoesNotContain("Intro text", sAll)
        ' Checking for "dtA" alone also rules out dtA's header cell and its rows.
        Assert.DoesNotContain("dtA", sAll)
        Assert.Contains("dtB row 120", sAll)
        Assert.True(pages.Length >= 3)
        Assert.All(pages, Sub(p) Assert.Equal(1, Count(p, "dtB Name")))
    End Sub

    <Fact>
    Public Sub LargeReportIsCutIntoChunksAndStitchedWithEveryRowOnce()
        NewRequest()
        ' A 2,000-character title on every row pushes 5,300 rows past 10,000,000 characters. That
        ' gives the exporter more than one chunk to cut and stitch.
        Dim sRowAttrs As String = " title=""" & New String("x"c, 2000) & """"
        Dim iRows As Integer = 5300
        Dim sHtml As String = Report(DataTable("dt", iRows, sRowAttrs))
        ' Rows near the first cut are followed by a page-break paragraph, so a chunk starts with one.
        Dim iRowLength As Integer = sHtml.Length \ iRows
        For i As Integer = 5000000 \ iRowLength - 4 To 5000000 \ iRowLength + 4
            ' The amount cell is i × 10 and the match starts at ">", so only row i matches. A row
            ' whose amount merely ends in the same digits does not.
            sHtml = sHtml.Replace(">" & i * 10 & "</TD></TR><rdRowEnd />", ">" & i * 10 & "</TD></TR><rdRowEnd /><P STYLE=""page-break-after:always""></P>")
        Next
        Assert.True(sHtml.Length > 10000000)
        Dim pages() As String = PdfPages(ExportStream(sHtml, Definition()))
        Dim rows As New List(Of Integer)
        For i As Integer = 0 To pages.Length - 1
            ' Page numbers must run unbroken across the chunk seams, not restart in each chunk.
            Assert.Contains("Page " & (i + 1) & " of " & pages.Length, pages(i))
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(pages(i), "dt row (\d+)")
                rows.Add(CInt(m.Groups(1).Value))
            Next
        Next
        Assert.Equal(Enumerable.Range(1, iRows), rows)
    End Sub

    <Fact>
    Public Sub TablesThatEndOnThePageWhereTheyStartKeepTheirHeaderRectangles()
        NewRequest()
        ' Fifty-six intro lines fill the first page, so both small tables begin near its end. The
        ' test expects them on the second page.
        Dim sIntro As String = String.Concat(Enumerable.Range(1, 56).Select(Function(i) "<DIV>Intro " & i & "</DIV>"))
        Dim sTables As String = DataTable("dtA", 2) & DataTable("dtB", 2)
        ' Dropping the Amount header cells leaves each table with a single header cell, matching
        ' the single column in the definition.
        sTables = sTables.Replace("<TH abcpdf-tag="""" id=""dtAAmount-TH"">Amount</TH>", "").Replace("<TH abcpdf-tag="""" id=""dtBAmount-TH"">Amount</TH>", "")
        Dim xmlDef As Xml.XmlDocument = Definition("<DataTable ID=""dtA""><DataTableColumn ID=""a"" Header=""A"" /></DataTable>" & _
                                                   "<DataTable ID=""dtB""><DataTableColumn ID=""b"" Header=""B"" /></DataTable>")
        Dim pages() As String = PdfPages(ExportStream(Report(sIntro & sTables), xmlDef))
        Assert.Equal(2, pages.Length)
        Assert.Contains("dtA row 2", pages(1))
        Assert.Contains("dtB row 2", pages(1))
    End Sub
End Class
