' Stand-in for PhantomJS, which no registry here serves. It runs no script and renders nothing: for
' each element of the source HTML whose class holds rdBrowserBorn, it writes the output file for the
' element's id with the element's inner markup, as a browser leaves it when no script runs.
Imports System.IO
Imports System.Text.RegularExpressions

Module Program
    ''' <summary>
    ''' Arguments as rdBrowserBornElementRenderer builds them, joined by "@" where the path separator
    ''' is "/": options, export script, source HTML, output file-name template ({0} is the element's
    ''' id), page width, timeout, check time.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim parts() As String = String.Join(" ", args).Split("@"c)
        If parts.Length < 4 Then
            Console.Error.WriteLine("Usage: phantomjs options@script@source@output-template@width@timeout@check-time")
            Return 1
        End If
        Dim sSource As String = Regex.Replace(parts(2).Trim(), "^file:///", "")
        Dim sHtml As String = File.ReadAllText(sSource)
        For Each m As Match In Regex.Matches(sHtml, "<div\b[^>]*\bclass=""[^""]*\brdBrowserBorn\b[^>]*>", RegexOptions.IgnoreCase)
            Dim sId As String = Regex.Match(m.Value, "\bid=""([^""]*)""").Groups(1).Value
            Dim iStart As Integer = m.Index + m.Length
            Dim iEnd As Integer = iStart
            Dim depth As Integer = 1
            For Each tag As Match In Regex.Matches(sHtml.Substring(iStart), "<(/?)div\b", RegexOptions.IgnoreCase)
                depth += If(tag.Groups(1).Value = "/", -1, 1)
                If depth = 0 Then
                    iEnd = iStart + tag.Index
                    Exit For
                End If
            Next
            Dim sOutput As String = String.Format(parts(3).Trim(), sId)
            File.WriteAllText(sOutput, sHtml.Substring(iStart, iEnd - iStart))
            Console.WriteLine("Rendered element " & sId & " to " & sOutput)
        Next
        Return 0
    End Function
End Module
