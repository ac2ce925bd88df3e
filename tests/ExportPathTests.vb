Imports System.IO
Imports System.Web
Imports Xunit

Public Class ExportPathTests

    <Fact>
    Public Sub OneThreadRenderingGivesTheSamePdfAsTwoWorkers()
        NewRequest()
        ' The first export runs with no rdMultiThreadPdfGeneration constant; the second sets it to
        ' "False".
        Dim twoWorkers() As String = PdfPages(ExportStream(Report(DataTable("dt", 120)), Definition()))
        NewRequest().Application("rdConstant-rdMultiThreadPdfGeneration") = "False"
        Dim oneThread() As String = PdfPages(ExportStream(Report(DataTable("dt", 120)), Definition()))
        ' At least three pages make sure the comparison covers page breaks, not a single page.
        Assert.True(oneThread.Length >= 3)
        ' Array equality compares element by element, so both the page count and each page's text
        ' must match.
        Assert.Equal(twoWorkers, oneThread)
    End Sub

    <Fact>
    Public Sub WorkerFailureReachesTheCallerAndTheTrace()
        NewRequest().Session("rdDataCacheLocation") = NewFolder()
        ' A relative name: the work file is written beside the working directory, but its file
        ' address names the root, where the worker cannot read it.
        Dim sRelative As String = Path.Combine("rdPdf8Tests", Guid.NewGuid().ToString("N"))
        ' The folder is created under the current directory and deleted in Finally, even when an
        ' assertion fails.
        Directory.CreateDirectory(sRelative)
        Dim listener As New IO.StringWriter()
        Trace.Listeners.Add(New TextWriterTraceListener(listener, "test"))
        Try
            Dim xmlDef As New Xml.XmlDocument()
            xmlDef.LoadXml("<Report ID=""r""><Body /></Report>")
            ' A small report, and a large one that is cut into chunks.
            For Each sHtml As String In {Report(DataTable("dt", 5)), Report(DataTable("dt", 2600, " title=""" & New String("x"c, 2000) & """"))}
                Dim stream As Stream = New MemoryStream(Text.Encoding.UTF8.GetBytes(sHtml))
                ' "Call" is needed because a VB statement cannot start with New.
                Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New rdPdf8().BuildPdf(stream, Path.Combine(sRelative, "report.pdf"), xmlDef, ""))
                ' The failure must arrive wrapped, with this fixed message and the IOException as
                ' its inner exception.
                Assert.Equal("There was an error generating the PDF.", ex.Message)
                Assert.IsAssignableFrom(Of IOException)(ex.InnerException)
                Trace.Flush()
                ' The trace must name the inner exception's type, for both report sizes.
                Assert.Contains(ex.InnerException.GetType().FullName, listener.ToString())
            Next
        Finally
            Trace.Listeners.Remove("test")
            Directory.Delete(sRelative, True)
        End Try
    End Sub

    <Fact>
    Public Sub MshtmlEnginePatchesPageNumbersIntoStampedHeaderAndFooter()
        ' This constant selects the MSHTML rendering path instead of the default.
        NewRequest().Application("rdConstant-rdPdfRenderingType") = "MSHTML"
        Dim pages() As String = PdfPages(ExportStream(Report(DataTable("dt", 120), "<DIV>Sheet rdPrintablePageNr</DIV>"), Definition()))
        Assert.True(pages.Length >= 3)
        For i As Integer = 0 To pages.Length - 1
            ' Each page must show its own number in the header and "Page n of N" with the final
            ' count. For example, page 2 of 3 reads "Sheet 2" and "Page 2 of 3".
            Assert.Contains("Sheet " & (i + 1), pages(i))
            Assert.Contains("Page " & (i + 1) & " of " & pages.Length, pages(i))
            ' No rdPPN! text may be left on any page.
            Assert.DoesNotContain("rdPPN!", pages(i))
        Next
    End Sub

    <Fact>
    Public Sub DebuggerLinkAndLinksInPdf()
        Dim ctx As HttpContext = NewRequest("rdShowLinksInPdf=True")
        ' The session's debugger style and the item's URL ask for a debugger link in the export.
        ctx.Session("rdDebuggerStyle") = "DebuggerLinks"
        ctx.Items("rdDebuggerUrl") = "rdDebugger.aspx?id=1"
        Dim sPdf As String = ExportStream(Report("<A href=""http://127.0.0.1/detail.aspx"">Detail</A>" & DataTable("dt", 10)), Definition())
        ' The debugger link text is expected on the last page only.
        Assert.Contains("Show the Debugger Trace Report", PdfPages(sPdf).Last())
        Dim sPdfText As String = File.ReadAllText(sPdf)
        Assert.Contains("/URI (http://127.0.0.1/detail.aspx)", sPdfText)
        ' The relative debugger URL must come out as an absolute link on the request's host.
        Assert.Contains("/URI (http://127.0.0.1/rdDebugger.aspx?id=1)", sPdfText)

        NewRequest()
        ' Without rdShowLinksInPdf, even a real anchor must produce no /URI entry.
        Assert.DoesNotContain("/URI", File.ReadAllText(ExportStream(Report("<A href=""http://127.0.0.1/detail.aspx"">Detail</A>"), Definition())))
    End Sub

    <Fact>
    Public Sub DragHeaderRowsAreCleanedAndTheLastGroupBreakIsDropped()
        NewRequest()
        Dim sGroupBreak As String = "<TR><TD><P STYLE=""page-break-before:always""></P></TD></TR>"
        ' The header row gets a lowercase tr with the rdDragHeaderRow class, and the table tag
        ' becomes lowercase. Group breaks follow rows 1 and 3, so the break after row 3 is the
        ' last thing in the table.
        Dim sTable As String = DataTable("dt", 3).Replace("<THEAD><TR>", "<THEAD><tr class=""rdDragHeaderRow"">") _
            .Replace("<TABLE id=""dt""", "<table id=""dt""").Replace("dt row 3</TD><TD>30</TD></TR>", "dt row 3</TD><TD>30</TD></TR>" & sGroupBreak) _
            .Replace("dt row 1</TD><TD>10</TD></TR>", "dt row 1</TD><TD>10</TD></TR>" & sGroupBreak)
        Dim xmlDef As Xml.XmlDocument = Definition("<DataTable ID=""dt""><DataTableColumn ID=""n"" Header=""Name"" /><GroupSummaryRow PrinterPageBreak=""True"" /></DataTable>")
        Dim pages() As String = PdfPages(ExportStream(Report(sTable), xmlDef))
        ' The break after row 1 gives the second page. Exactly two pages means the trailing break
        ' after row 3 did not add an empty third page.
        Assert.Equal(2, pages.Length)
        Assert.Contains("dt row 1", pages(0))
        Assert.Contains("dt row 3", pages(1))
    End Sub

    <Fact>
    Public Sub GetLicenseReportsThePdfComponentsLicence()
        NewRequest()
        ' The licence text must be whatever the PDF component's Doc reports.
        Assert.Equal(New WebSupergoo.ABCpdf9.Doc().License, New rdPdf8().GetLicense())
    End Sub
End Class
