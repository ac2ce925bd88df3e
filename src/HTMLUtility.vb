Imports System
Public Class HTMLUtility
    ''' <summary>
    ''' Adds name="text" only when the element does not already contain the name followed by '='.
    ''' The search runs on a lowercased copy, so an existing attribute is found only when
    ''' attributeName is passed in lower case.
    ''' </summary>
    Public Shared Sub addAttribute(ByVal attributeName As String, ByVal attributeText As String, ByRef htmlElement As String)
        Dim attIndex As Integer
        Dim testText As String
        Dim insertPoint As Integer

        testText = htmlElement.ToLower()
        attIndex = testText.IndexOf(attributeName + "=")
        insertPoint = testText.IndexOf(">")

        ' Text with no '>' is left unchanged.
        If insertPoint = -1 Then
            'not a real html element
            Exit Sub
        End If

        ' The new attribute goes just before the first '>', e.g. addAttribute("id", "x", "<div>")
        ' gives <div id="x">.
        If attIndex = -1 Then
            'doesn't exist
            htmlElement = htmlElement.Substring(0, insertPoint) + " " + _
                attributeName + "=" + Chr(34) + attributeText + Chr(34) + _
                htmlElement.Substring(insertPoint)
        End If
    End Sub 'addAttribute

    ''' <summary>
    ''' Like addAttribute, but an existing attribute gets attributeText and separator inserted at
    ''' the start of its value instead of being left alone.
    ''' </summary>
    Public Shared Sub appendAttribute(ByVal attributeName As String, ByVal attributeText As String, ByVal separator As String, ByVal createIfNotPresent As Boolean, ByRef htmlElement As String)
        Dim attIndex As Integer
        Dim testText As String
        Dim insertPoint As Integer

        testText = htmlElement.ToLower()
        attIndex = testText.IndexOf(attributeName + "=")
        insertPoint = testText.IndexOf(">")

        If insertPoint = -1 Then
            'not a real html element
            Exit Sub
        End If

        If attIndex <> -1 Then
            'exists; append
            htmlElement = htmlElement.Substring(0, attIndex + attributeName.Length + 2) + _
                attributeText + separator + htmlElement.Substring(attIndex + attributeName.Length + 2)
        Else
            If createIfNotPresent Then
                'doesn't exist, create.
                htmlElement = htmlElement.Substring(0, insertPoint) + " " + _
                    attributeName + "=" + Chr(34) + attributeText + Chr(34) + _
                    htmlElement.Substring(insertPoint)
            End If
        End If
    End Sub 'appendAttribute

    Public Shared Sub addClass(ByVal classText As String, ByRef htmlElement As String)
        addAttribute("class", classText, htmlElement)
    End Sub 'addClass

    Public Shared Sub appendClass(ByVal classText As String, ByRef htmlElement As String)
        appendAttribute("class", classText, " ", True, htmlElement)
    End Sub
End Class 'HTMLUtility
