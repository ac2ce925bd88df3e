''' <summary>
''' Evaluates the JavaScript conditions of conditional header and footer parts.
''' </summary>
Public Class rdScriptEvaluator

    Public Sub New()
    End Sub

    Public Function Eval(ByVal sScript As String, ByVal oContext As Object, ByVal iRow As Integer) As String
        Return New Jint.Engine().Evaluate(sScript).ToString()
    End Function
End Class
