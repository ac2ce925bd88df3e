Imports System
Imports System.Collections

Public Class rdUtilIntComparer
    Implements IComparer

    ''' <summary>
    ''' Converts both arguments with Convert.ToInt32, so numeric strings and boxed numbers compare
    ''' by value and Nothing counts as 0.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim xi As Integer = Convert.ToInt32(x)
        Dim yi As Integer = Convert.ToInt32(y)

        If xi > yi Then
            Return 1
        ElseIf xi < yi Then
            Return -1
        End If
        Return 0
    End Function

End Class
