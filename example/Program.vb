Imports System.IO
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Hosts ASP.NET in-process over app/ and sends one export request, as the web application would.
''' Usage: rdPdf8Example report.htm definition.xml output.pdf [tableId [pageWidth pageHeight]]
''' </summary>
Module Program
    ''' <summary>
    ''' Fewer than three arguments returns 2. That keeps a usage error apart from 1, which Main
    ''' returns when the export answers with an error.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("Usage: rdPdf8Example report.htm definition.xml output.pdf [tableId [pageWidth pageHeight]]")
            Return 2
        End If
        ' The application root is the parent of the folder holding this assembly. For example,
        ' app/bin/rdPdf8Example.exe gives app/bin and then app.
        Dim sAppDir As String = Path.GetDirectoryName(Path.GetDirectoryName(GetType(ExportHost).Assembly.Location))
        ' CreateApplicationHost starts a separate application domain rooted at that folder and
        ' hands back an ExportHost living there. ExportHost inherits MarshalByRefObject so that
        ' calls cross into that domain.
        Dim host As ExportHost = CType(ApplicationHost.CreateApplicationHost(GetType(ExportHost), "/", sAppDir), ExportHost)
        ' Arguments pair with these names by position, so a page width can only be given after a
        ' table id.
        Dim names() As String = {"html", "definition", "pdf", "table", "width", "height"}
        Dim query As New List(Of String)
        For i As Integer = 0 To args.Length - 1
            ' The first three arguments are file paths and are made absolute before URL-encoding.
            ' For example, output.pdf becomes pdf= followed by its encoded full path.
            query.Add(names(i) & "=" & HttpUtility.UrlEncode(If(i < 3, Path.GetFullPath(args(i)), args(i))))
        Next
        Dim sAnswer As String = host.Run("export.axd", String.Join("&", query))
        Console.WriteLine(sAnswer)
        ' The handler answers with either the PDF path or text starting with "Error", so that
        ' prefix alone decides the exit code.
        Return If(sAnswer.StartsWith("Error"), 1, 0)
    End Function
End Module

''' <summary>Lives in the ASP.NET application domain and runs requests there.</summary>
Public Class ExportHost
    Inherits MarshalByRefObject

    Public Function Run(ByVal sPage As String, ByVal sQuery As String) As String
        Dim output As New StringWriter()
        ' SimpleWorkerRequest writes the response body into output, so whatever the handler wrote
        ' returns to Main as one string.
        HttpRuntime.ProcessRequest(New SimpleWorkerRequest(sPage, sQuery, output))
        Return output.ToString()
    End Function
End Class

''' <summary>The caller's part: exports the report named by the request and answers with the PDF's path.</summary>
Public Class ExportHandler
    Implements IHttpHandler, SessionState.IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Because this class implements IRequiresSessionState, context.Session has a value here; the
    ''' session write below depends on that.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim q As Specialized.NameValueCollection = context.Request.QueryString
        Try
            Dim sCache As String = Path.Combine(context.Request.PhysicalApplicationPath, "rdDownload")
            Directory.CreateDirectory(sCache)
            ' rdDataCacheLocation is put in the session before BuildPdf runs. It points at
            ' rdDownload under the application root, which is created first so that the folder
            ' exists.
            context.Session("rdDataCacheLocation") = sCache
            Dim xmlDefinition As New Xml.XmlDocument()
            xmlDefinition.Load(q("definition"))
            ' The HTML is read fully into memory, so BuildPdf gets a seekable stream with no file
            ' left open.
            Dim stream As IO.Stream = New MemoryStream(File.ReadAllBytes(q("html")))
            ' File.Delete does not fail when the file is absent. A PDF left over from an earlier
            ' run is removed, so it cannot pass for this run's output.
            File.Delete(q("pdf"))
            Dim pdf As New rdPdf8.rdPdf8()
            ' Table, width and height that are absent from the query are passed as empty strings.
            pdf.BuildPdf(stream, q("pdf"), xmlDefinition, If(q("table"), ""), If(q("width"), ""), If(q("height"), ""))
            context.Response.Write(q("pdf"))
        Catch ex As Exception
            ' Any failure, such as a bad path or invalid XML, ends as one line starting with
            ' "Error". The inner exception's message is appended when there is one.
            context.Response.Write("Error: " & ex.Message & If(ex.InnerException Is Nothing, "", " " & ex.InnerException.Message))
        End Try
    End Sub
End Class
