''' <summary>
''' Holds the state of a PDF export job: the derived class adds the export id, ABCpdf document and
''' HTML filename to the base's debug object, failure and finish flags, exception slot and id.
''' </summary>
Public Class ProcessPdfExportWorkerState
    Inherits WorkerStateBase
    Public theID As Integer
    Public theDoc As WebSupergoo.ABCpdf9.Doc
    Public sPdfHtmlFilename As String
    Public Sub New(ByVal dbug As rdDebug, ByVal PdfId As Integer, ByRef pdfDoc As WebSupergoo.ABCpdf9.Doc, ByVal pdfFilename As String)
        MyBase.New(dbug)
        theID = PdfId
        theDoc = pdfDoc
        sPdfHtmlFilename = pdfFilename
    End Sub

End Class

Public Class WorkerStateBase
    Public dbug As rdDebug
    Public isFailed As Boolean
    Public isFinished As Boolean
    Public exception As Exception
    Public id As String

    Public Sub New(ByVal _dbug As rdDebug)
        dbug = _dbug
        id = Guid.NewGuid().ToString()
        ' With no debug object passed in, one is made and keyed by the new GUID.
        If IsNothing(dbug) Then
            dbug = New rdDebug(id)
            dbug.NewTransaction(True, False, True)
        End If
    End Sub
End Class
