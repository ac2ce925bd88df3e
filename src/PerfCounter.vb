Option Explicit On
Imports System.Runtime.InteropServices
Imports System.ComponentModel

''' <summary>
''' Provides a performance measure using QueryPerformanceCounter, 
''' QueryPerformanceFrequency kernel APIs.  For performance-critical pieces
''' of code, it is useful to take timing measurements to detect regressions
''' and measure improvements in performance.
'''  
''' Usage:
''' Private Sub ComputeMd5()
'''   Dim start As Long
'''   Dim freq As Long
'''   Dim md5 As System.Security.Cryptography.MD5CryptoServiceProvider
'''
'''   PerfCounter.Start(start, freq)
'''   For i As Int32 = 0 To 100
'''     md5.ComputeHash(Settings)
'''   Next
'''   Console.WriteLine("{0:F3} us per hash.", (PerfCounter.Duration(start, freq) * 1000000.0))
''' End Sub
'''  
''' </summary>
<Serializable()> _
Public Class PerfCounter
    Public Declare Auto Function QueryPerformanceCounter _
        Lib "kernel32.dll" (ByRef Counter As Long) As Integer

    Public Declare Auto Function QueryPerformanceFrequency _
        Lib "kernel32.dll" (ByRef counter As Long) As Integer

    Public Shared Sub Start(ByRef lStart As Long, ByRef lFrequency As Long)
        If QueryPerformanceFrequency(lFrequency) = 0 Then
            Throw New Win32Exception()
        End If
        QueryPerformanceCounter(lStart)
    End Sub

    Public Shared Function Duration(ByVal lStart As Long, ByVal lFrequency As Long) As Double
        Dim lEnd As Long

        If lStart = 0 Then
            Debugger.Break() ' error
        End If
        QueryPerformanceCounter(lEnd)
        Return CDbl(lEnd - lStart) / CDbl(lFrequency)
    End Function

End Class
