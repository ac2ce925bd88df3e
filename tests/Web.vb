Imports System.IO
Imports System.Text
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState

' The library keeps state in Application and in shared fields: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests need of an ASP.NET request: a context built by hand (Session, Application,
''' request variables), report HTML as the application renders it, and the text of a PDF.
''' </summary>
Friend Module Web

    ''' <summary>What the last request built by NewRequest sent to the client.</summary>
    Friend Output As StringWriter

    ''' <summary>A request with a new session and empty Application; bHosted inside the application host.</summary>
    Function NewRequest(Optional ByVal sQuery As String = "", Optional ByVal bHosted As Boolean = False) As HttpContext
        ' Trace reads its settings once; outside a hosted application that must happen before a
        ' request context exists, or Mono looks them up in a web.config it cannot map.
        HttpContext.Current = Nothing
        Dim bGlobalLock As Boolean = Trace.UseGlobalLock
        Output = New StringWriter()
        Dim ctx As New HttpContext(If(bHosted, New SimpleWorkerRequest("report.aspx", sQuery, Output), _
            New SimpleWorkerRequest("/", AppDomain.CurrentDomain.BaseDirectory, "report.aspx", sQuery, Output)))
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(Guid.NewGuid().ToString("N"), _
            New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseUri, SessionStateMode.InProc, False))
        ctx.Application.Clear()
        HttpContext.Current = ctx
        Return ctx
    End Function

    Function NewFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "rdPdf8Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>A page as the application renders it: head, page header, body, page footer.</summary>
    Function Report(ByVal sBody As String, Optional ByVal sHeader As String = "<DIV>Quarterly Sales Report</DIV>", _
                    Optional ByVal sFooter As String = "Page rdPrintablePageNr of rdPrintablePageCount") As String
        Return "<HTML><HEAD><TITLE>Sales</TITLE><SCRIPT TYPE=""text/javascript"">var rdReport = 1;</SCRIPT></HEAD><BODY>" & _
            "<SPAN id=""rdPageHeader"">" & sHeader & "</SPAN><SPAN id=""rdPageHeader-end""></SPAN>" & vbLf & _
            "<div id=""rdMainBody"" class=""rdMainBody"">" & sBody & "</div><div id=""rdMainBodyEnd""></div>" & vbLf & _
            "<SPAN id=""rdPageFooter"">" & sFooter & "</SPAN><SPAN id=""rdPageFooter-end""></SPAN></BODY></HTML>"
    End Function

    ''' <summary>A data table with tagged header cells, rows ending in rdRowEnd, and the end marker.</summary>
    Function DataTable(ByVal sId As String, ByVal iRows As Integer, Optional ByVal sRowAttrs As String = "") As String
        Dim sb As New StringBuilder()
        sb.Append("<TABLE id=""" & sId & """ CLASS=""rdDataTable""><COL class=""c""><COL class=""c""><THEAD><TR>")
        sb.Append("<TH abcpdf-tag="""" id=""" & sId & "Name-TH"">" & sId & " Name</TH><TH abcpdf-tag="""" id=""" & sId & "Amount-TH"">Amount</TH></TR></THEAD><TBODY>" & vbLf)
        For i As Integer = 1 To iRows
            sb.Append("<TR" & sRowAttrs & "><TD>" & sId & " row " & i & "</TD><TD>" & i * 10 & "</TD></TR><rdRowEnd />" & vbLf)
        Next
        sb.Append("</TBODY></TABLE><IMG style=""abcpdf-tag-visible:true; border: 1px solid transparent"" id=""rdDataTablePdfEnd"" width=""0"" height=""0"">")
        Return sb.ToString()
    End Function

    ''' <summary>A report definition with PrintablePaging, a page header and footer, and the given body.</summary>
    Function Definition(Optional ByVal sBody As String = "<DataTable ID=""dt""><DataTableColumn ID=""n"" Header=""Name"" /><DataTableColumn ID=""a"" Header=""Amount"" /></DataTable>") As Xml.XmlDocument
        Dim xml As New Xml.XmlDocument()
        xml.LoadXml("<Report ID=""r""><PrintablePaging MarginLeft=""0.5"" MarginRight=""0.5"" MarginTop=""0.75"" MarginBottom=""0.75"">" & _
                    "<PageHeader /><PageFooter /></PrintablePaging><Body>" & sBody & "</Body></Report>")
        Return xml
    End Function

    ''' <summary>Exports through the stream form of BuildPdf and returns the PDF's path.</summary>
    Function ExportStream(ByVal sHtml As String, ByVal xmlDef As Xml.XmlDocument, Optional ByVal sTableId As String = "", _
                          Optional ByVal sWidth As String = "", Optional ByVal sHeight As String = "") As String
        Dim sDir As String = NewFolder()
        HttpContext.Current.Session("rdDataCacheLocation") = sDir
        Dim sPdf As String = Path.Combine(sDir, "report.pdf")
        Dim stream As Stream = New MemoryStream(Encoding.UTF8.GetBytes(sHtml))
        Dim pdf As New rdPdf8()
        pdf.BuildPdf(stream, sPdf, xmlDef, sTableId, sWidth, sHeight)
        Return sPdf
    End Function

    ''' <summary>Each page's text as pdftotext reads it.</summary>
    Function PdfPages(ByVal sPdf As String) As String()
        Dim pages() As String = RunTool("pdftotext", """" & sPdf & """ -").Split(ChrW(12))
        Return pages.Take(pages.Length - 1).ToArray()
    End Function

    Function RunTool(ByVal sTool As String, ByVal sArgs As String) As String
        Dim psi As New ProcessStartInfo(sTool, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(psi)
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sOut
        End Using
    End Function

    Function Count(ByVal sText As String, ByVal sPart As String) As Integer
        Return (sText.Length - sText.Replace(sPart, "").Length) \ sPart.Length
    End Function
End Module
