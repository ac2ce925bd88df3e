Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports Xunit

''' <summary>The application host, made once over a test folder whose bin/ is this test's output.</summary>
Friend Module AppHost
    ''' <summary>
    ''' Shared by every test in this process: the first call to Host makes the application domain,
    ''' and later calls reuse it, so hosted tests share its Application and Trace state.
    ''' </summary>
    Private mHost As HostedExport

    Function Host() As HostedExport
        If mHost Is Nothing Then
            Dim sApp As String = NewFolder()
            ' ApplicationHost loads HostedExport's assembly from bin/ under the application's
            ' physical folder, so the test output folder is linked there with ln -s. The trailing
            ' slash is trimmed so the link names the folder itself.
            RunTool("ln", "-s """ & AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & """ """ & Path.Combine(sApp, "bin") & """")
            ' The result is a proxy into the new application domain, which is why HostedExport
            ' inherits MarshalByRefObject.
            mHost = CType(ApplicationHost.CreateApplicationHost(GetType(HostedExport), "/", sApp), HostedExport)
        End If
        Return mHost
    End Function
End Module

''' <summary>
''' Runs inside an ASP.NET application domain that Mono's ApplicationHost makes over a test folder
''' whose bin/ is this test's output (with the PhantomJS stand-in), so the application's physical
''' folder is known.
''' </summary>
Public Class HostedExport
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The constants array alternates name and value. For example, {"rdPhantomjsFilename",
    ''' "hang.sh"} sets Application("rdConstant-rdPhantomjsFilename") to "hang.sh". An array of odd
    ''' length reads past its end and throws IndexOutOfRangeException.
    ''' </summary>
    Private Shared Function NewHostedRequest(ByVal constants() As String) As HttpContext
        Dim ctx As HttpContext = NewRequest("", True)
        For i As Integer = 0 To constants.Length - 1 Step 2
            ctx.Application("rdConstant-" & constants(i)) = constants(i + 1)
        Next
        Return ctx
    End Function

    ''' <summary>Exports the HTML and returns the PDF's path and what the debug trace received.</summary>
    Public Function Export(ByVal sHtml As String, ByVal constants() As String) As String()
        NewHostedRequest(constants)
        Dim listener As New StringWriter()
        ' The listener is added inside the hosted domain, since listeners in the caller's domain
        ' do not see this domain's Trace. Its text becomes the second element of the result.
        Trace.Listeners.Add(New TextWriterTraceListener(listener, "hosted"))
        Try
            Dim sPdf As String = ExportStream(sHtml, Definition())
            ' Flushing before ToString makes sure buffered trace text reaches the StringWriter.
            Trace.Flush()
            Return {sPdf, listener.ToString()}
        Finally
            ' The listener is removed by name in Finally, so a failed export does not leave it
            ' gathering text from later exports in this shared domain.
            Trace.Listeners.Remove("hosted")
        End Try
    End Function

    ''' <summary>Checks a definition that needs a right the user lacks; returns where the response redirects.</summary>
    Public Function RedirectForMissingRight(ByVal sAccessDeniedUrl As String) As String
        Dim ctx As HttpContext = NewHostedRequest({})
        ' The session turns security on and gives the user only the View right. The definition
        ' below asks for Delete, so the check fails and sends the response to sAccessDeniedUrl.
        ctx.Session("rdSecurityEnabled") = True
        ctx.Session("rdUserRights") = "View"
        ctx.Session("rdSecurity") = New rdSecurity() With {.AccessDeniedUrl = sAccessDeniedUrl}
        Dim xmlDef As New Xml.XmlDocument()
        xmlDef.LoadXml("<Report SecurityReportRightID=""Delete"" />")
        Try
            rdSecurityUtil.subCheckDefinitionSecurityRights(xmlDef, New rdState())
        Catch ex As Threading.ThreadAbortException
            Threading.Thread.ResetAbort()
        End Try
        Return ctx.Response.RedirectLocation
    End Function
End Class

Public Class BrowserBornTests
    <Fact>
    Public Sub BrowserBornElementIsRenderedByPhantomJsIntoThePdf()
        ' The Before and After DIVs around the element let the test check that the rendered SVG
        ' text lands in the PDF between them, in order.
        Dim sElement As String = rdBrowserBornElementRenderer.WrapHtmlToBrowserBornTag("<svg><text>Chart of sales</text></svg>", BrowserBornRenderType.Svg)
        Dim result() As String = Host().Export(Report("<DIV>Before</DIV>" & sElement & "<DIV>After</DIV>" & DataTable("dt", 5)), {})
        ' The pages are joined so that the order check still holds if a page break falls between
        ' the parts.
        Dim sText As String = String.Join("", PdfPages(result(0)))
        Assert.Matches("Before\s+Chart of sales\s+After", sText)
        Dim sId As String = Text.RegularExpressions.Regex.Match(sElement, "id=""([^""]+)""").Groups(1).Value
        ' The PhantomJS program in the test output prints "Rendered element " and the element's
        ' id. The trace is expected to show that line under "Console output".
        Assert.Contains("Console output: Rendered element " & sId, result(1))
        ' The next export's console output is its own alone.
        Dim sNext As String = Host().Export(Report(rdBrowserBornElementRenderer.WrapHtmlToBrowserBornTag("<svg />", BrowserBornRenderType.Svg)), {})(1)
        ' The second export must show exactly one such line, and no trace of the first element's
        ' id.
        Assert.Equal(1, Count(sNext, "Rendered element "))
        Assert.DoesNotContain(sId, sNext)
    End Sub

    <Fact>
    Public Sub PhantomJsThatDoesNotEndInTimeIsReportedAsError()
        ' A script that sleeps for 30 seconds takes PhantomJS's place. With
        ' rdExportPhantomjsTimeout set to 1, the export is expected to give up long before the
        ' script ends.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hang.sh"), "#!/bin/sh" & vbLf & "exec sleep 30" & vbLf)
        ' The script must be executable so it can be started directly; its #!/bin/sh line picks
        ' the shell.
        RunTool("chmod", "+x """ & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hang.sh") & """")
        Dim sElement As String = rdBrowserBornElementRenderer.WrapHtmlToBrowserBornTag("<svg />", BrowserBornRenderType.Svg)
        ' ThrowsAny accepts any exception type, because only the message is checked.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Host().Export(Report(sElement), {"rdPhantomjsFilename", "hang.sh", "rdExportPhantomjsTimeout", "1"}))
        Assert.Contains("Component PhantomJS timed out", ex.Message)
    End Sub

    <Fact>
    Public Sub FixSvgForExportMakesEachImageLinkAnXlinkOnce()
        ' The first clip-path reference carries a file name before the fragment
        ' (report.pdf#highcharts-1); the second uses a bare fragment. The image uses a plain href.
        Dim sSvg As String = "<svg xmlns=""http://www.w3.org/2000/svg"" xmlns:xlink=""http://www.w3.org/1999/xlink"">" & _
            "<clipPath id=""highcharts-1""><rect /></clipPath><clipPath id=""highcharts-2""><rect /></clipPath>" & _
            "<g clip-path=""url(report.pdf#highcharts-1)""><image href=""logo.png"" /></g><g clip-path=""url(#highcharts-2)"" /></svg>"
        Dim sFixed As String = rdBrowserBornElementRenderer.FixSvgForExport(sSvg)
        Dim xml As New Xml.XmlDocument()
        ' Loading the result checks that it is still well-formed XML.
        xml.LoadXml(sFixed)
        ' The single image link must come out as xlink:href exactly once, not doubled.
        Assert.Equal(1, Count(sFixed, "xlink:href="))
        Assert.DoesNotContain("report.pdf", sFixed)
        ' No attribute value may end in highcharts-1, so id="highcharts-1" must not remain as
        ' written.
        Assert.DoesNotContain("highcharts-1""", sFixed)
    End Sub
End Class
