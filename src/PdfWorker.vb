Imports System.Threading
Public Class PdfWorker
Shared workItemCount As Integer = 0

Private Sub New()
End Sub


Public Shared Sub ProcessPDF(ByVal workerState As Object)
  System.Threading.Interlocked.Increment(workItemCount)
  ' The argument must be a ProcessPdfExportWorkerState; the cast sits outside the Try, so a wrong
  ' type throws without setting isFinished.
  Dim state As ProcessPdfExportWorkerState = DirectCast(workerState, ProcessPdfExportWorkerState)
  Try
    state.theID = state.theDoc.AddImageUrl("file:///" & state.sPdfHtmlFilename)
  Catch ex As Exception
    state.isFailed = True
    state.exception = ex
    state.dbug.subReportGeneralError(ex, False, False, False)
  Finally
    ' Finally marks the state finished whether the add succeeded or failed.
    state.isFinished = True
  End Try
End Sub

End Class
