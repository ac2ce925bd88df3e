Imports System.Text

''' <summary>
''' Runs the PhantomJS executable from the application's bin folder with caller-supplied arguments,
''' gathers its console output through asynchronous event handlers into instance buffers, and turns
''' a run that outlives the configured timeout into an exception.
''' </summary>
Public Class rdPhantomjsWrapper
    Private dbug As rdDebug
    Private st As rdState


    ''' <summary>
    ''' Instance this to have access to ExecutePhantomJs method.
    ''' </summary>
    Public Sub New(ByRef dbug As rdDebug, ByRef st As rdState)
        Me.dbug = dbug
        Me.st = st
    End Sub

    ''' <summary>
    ''' The arguments string becomes the process command line unchanged; the result is True whenever
    ''' the process exits within the timeout, regardless of its exit code, and a timed-out run never
    ''' returns because it throws.
    ''' </summary>
    Public Function ExecutePhantomJs(ByVal arguments As String) As Boolean
        Dim slash As String = rdState.GetSlash()

        ' get location of PhantomJS
        Dim sPhantomjsFilename As String = st.sReplaceTokens(String.Format("@Constant.{0}~", "rdPhantomjsFilename"), False, Nothing, "", False, Nothing, False, False, Nothing)
        ' Both settings are read as application constants by resolving the "@Constant.name~" token
        ' through the shared state object.
        Dim sPhantomjsTimeout As String = st.sReplaceTokens(String.Format("@Constant.{0}~", "rdExportPhantomjsTimeout"), False, Nothing, "", False, Nothing, False, False, Nothing)
        Dim timeout As Integer = 60
        ' TryParse writes 0 into timeout when it fails, so the reset restores the 60-second
        ' default; an empty setting skips parsing and keeps 60 as well.
        If Not String.IsNullOrEmpty(sPhantomjsTimeout) AndAlso Not Integer.TryParse(sPhantomjsTimeout, timeout) Then
            timeout = 60
        End If

        If String.IsNullOrEmpty(sPhantomjsFilename) Then sPhantomjsFilename = "phantomjs.exe"


        ' The full path is the application's physical root, then bin, then the file name, joined
        ' with the platform's path separator.
        Dim sPhantomjsFullPath As String = rdState.sGetPhysicalPath() & slash & "bin" & slash & sPhantomjsFilename

        ' run PhantomJS
        Dim oProcessInfo As New ProcessStartInfo(sPhantomjsFullPath, arguments)
        ' Stream redirection requires UseShellExecute to be False.
        oProcessInfo.UseShellExecute = False
        oProcessInfo.CreateNoWindow = True
        oProcessInfo.RedirectStandardError = True
        oProcessInfo.RedirectStandardOutput = True

        Dim oProcess As New Process()
        oProcess.StartInfo = oProcessInfo
        AddHandler oProcess.OutputDataReceived, AddressOf OutputFromProcessHandler
        AddHandler oProcess.ErrorDataReceived, AddressOf ErrorFromProcessHandler

        oProcess.Start()
        ' Both streams are drained asynchronously once the process has started, so a full pipe
        ' buffer cannot stall the child while this thread waits.
        oProcess.BeginOutputReadLine()
        oProcess.BeginErrorReadLine()

        ' Converts seconds to milliseconds for WaitForExit, e.g. the default 60 becomes 60000.
        timeout = timeout * 1000

        ' The Boolean result is ignored here; HasExited is checked below instead.
        oProcess.WaitForExit(timeout)


        If Not IsNothing(Me.st) Then
            Try
                dbug.AddDebugMessage("Phantomjs Javascript Renderer", "Console output", outputFromProcess.ToString, Nothing, Nothing, False)
            Catch ex As Exception
            End Try
        End If

        ' The process is killed before throwing, and any collected output is appended to the
        ' message so the log shows what PhantomJS printed.
        If Not oProcess.HasExited Then
            oProcess.Kill()

            Dim sError As String = "There was an error exporting a javascript-generated element to PDF.  Component PhantomJS timed out.  This can be caused by problems with access rights to files in the web application’s folder.  In rare cases, there may be a problem with a video card or card setting."

            dbug.AddDebugMessage("Phantomjs Javascript Renderer", "Console output", outputFromProcess.ToString, Nothing, Nothing, False)

            If outputFromProcess.Length > 0 Then
                sError = String.Format("{0}{1}Output: {2}", sError, vbCrLf, outputFromProcess.ToString)
            End If

            Throw New Exception(sError)
        End If

        Return True
    End Function

    ' get console output from process
    Private outputFromProcess As New StringBuilder()
    Private errorFromProcess As New StringBuilder()

    ''' <summary>
    ''' Runs on a thread-pool thread for each line; a null Data marks end of stream and blank lines
    ''' are dropped.
    ''' </summary>
    Private Sub OutputFromProcessHandler(ByVal sendingProcess As Object, _
            ByVal outLine As DataReceivedEventArgs)
        ' Collect the process output.
        If Not String.IsNullOrEmpty(outLine.Data) Then
            ' Add the text to the collected output.
            outputFromProcess.AppendLine(outLine.Data)
        End If
    End Sub

    Private Sub ErrorFromProcessHandler(ByVal sendingProcess As Object, _
            ByVal outLine As DataReceivedEventArgs)
        ' Collect the process error output.
        If Not String.IsNullOrEmpty(outLine.Data) Then
            ' Add the text to the collected output.
            errorFromProcess.AppendLine(outLine.Data)
        End If
    End Sub


End Class
