Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports Xunit
Imports Xunit.Abstractions

Public Class Scratch
    Private ReadOnly o As ITestOutputHelper
    Public Sub New(o As ITestOutputHelper)
        Me.o = o
    End Sub
    <Fact>
    Public Sub Ctx()
        Dim wr As New SimpleWorkerRequest("/", "/tmp/app/", "default.aspx", "rdShowLinksInPdf=True", New IO.StringWriter())
        Dim c As New HttpContext(wr)
        HttpContext.Current = c
        SessionStateUtility.AddHttpSessionStateToContext(c, New HttpSessionStateContainer("abc", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseUri, SessionStateMode.InProc, False))
        c.Session("x") = 1
        o.WriteLine("session " & c.Session("x") & " " & c.Session.SessionID)
        Try
        c.Application("rdConstant-A") = "b"
        o.WriteLine("app " & c.Application("rdConstant-A"))
        Catch ex As Exception
          o.WriteLine(ex.ToString)
        End Try
        Try
        o.WriteLine("phys " & c.Request.PhysicalApplicationPath)
        Catch ex As Exception
          o.WriteLine(ex.ToString)
        End Try
        o.WriteLine("qs " & c.Request.QueryString("rdShowLinksInPdf"))
        o.WriteLine("url " & c.Request.Url.AbsoluteUri)
        o.WriteLine("lang " & (c.Request.UserLanguages Is Nothing))
    End Sub
End Class
