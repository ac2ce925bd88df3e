''' <summary>
''' Debug trace of one transaction. Every record goes to System.Diagnostics.Trace under the
''' trace's id, so a listener of the caller sees it.
''' </summary>
Public Class rdDebug
    Private msId As String

    Public Sub New()
        Me.New(Guid.NewGuid().ToString())
    End Sub

    Public Sub New(ByVal sId As String)
        msId = sId
    End Sub

    Public Sub NewTransaction(ByVal bStart As Boolean, ByVal bAppend As Boolean, ByVal bKeep As Boolean)
        Trace.WriteLine("New transaction", "rdDebug " & msId)
    End Sub

    Public Sub AddDebugMessage(ByVal sCategory As String, ByVal sTitle As String, ByVal sMessage As String, _
                               ByVal oDetail As Object, ByVal oData As Object, ByVal bError As Boolean)
        Trace.WriteLine(sCategory & ": " & sTitle & ": " & sMessage, "rdDebug " & msId)
    End Sub

    Public Sub subReportGeneralError(ByVal ex As Exception, ByVal bRedirect As Boolean, ByVal bEndResponse As Boolean, ByVal bRethrow As Boolean)
        Trace.WriteLine("Error: " & ex.ToString(), "rdDebug " & msId)
    End Sub
End Class
