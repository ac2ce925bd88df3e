Imports System
Public Class StringUtility
    ''' <summary>
    ''' True only for a non-Nothing, non-empty string; a string of spaces counts as not blank.
    ''' </summary>
    Public Shared Function isStringNotBlank(ByVal testMe As String) As Boolean
        If Not testMe Is Nothing Then
            If Not testMe = String.Empty Then
                Return True
            End If
        End If
        Return False
    End Function 'isStringNotBlank

    Public Shared Function isStringBlank(ByVal testMe As String) As Boolean
        Return Not isStringNotBlank(testMe)
    End Function 'isStringBlank

    ''' <summary>
    ''' Replaces only the first match, e.g. ("a-b-a", "a", "x") gives "x-b-a"; text without the
    ''' search string comes back unchanged.
    ''' </summary>
    Public Shared Function replaceFirst(ByVal text As String, ByVal search As String, ByVal replace As String) As String
        Dim pos As Integer = text.IndexOf(search)
        If pos < 0 Then
            Return text
        Else
            Return text.Substring(0, pos) + replace + text.Substring(pos + search.Length)
        End If
    End Function 'replaceFirst
End Class 'StringUtility
