' Stand-in for the commercial WebSupergoo.ABCpdf9 HTML-to-PDF component (see Types.vb).
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Namespace WebSupergoo.ABCpdf9

    ''' <summary>Writes a plain PDF 1.4 file with uncompressed content, and reads such files back.</summary>
    Friend Module PdfFile

        Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        Sub Write(ByVal sPath As String, ByVal mediaBoxes As List(Of String), ByVal contents As List(Of String), ByVal annots As List(Of String))
            Dim objs As New List(Of String)
            Dim kids As New StringBuilder()
            For i As Integer = 0 To mediaBoxes.Count - 1
                kids.Append(4 + 2 * i & " 0 R ")
            Next
            objs.Add("<< /Type /Catalog /Pages 2 0 R >>")
            objs.Add("<< /Type /Pages /Kids [" & kids.ToString() & "] /Count " & mediaBoxes.Count & " >>")
            objs.Add("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>")
            For i As Integer = 0 To mediaBoxes.Count - 1
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [" & mediaBoxes(i).Replace(",", ".") & "] " & _
                         "/Resources << /Font << /F1 3 0 R >> >> /Contents " & 5 + 2 * i & " 0 R /Annots [" & annots(i) & "] >>")
                objs.Add("<< /Length " & contents(i).Length & " >>" & vbLf & "stream" & vbLf & contents(i) & vbLf & "endstream")
            Next
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objs.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & objs.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset As Integer In offsets
                pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & objs.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            File.WriteAllText(sPath, pdf.ToString(), Latin1)
        End Sub

        ''' <summary>Each page's MediaBox and content, in page order.</summary>
        Function Read(ByVal sPath As String) As List(Of KeyValuePair(Of String, String))
            Dim text As String = File.ReadAllText(sPath, Latin1)
            Dim streams As New Dictionary(Of String, String)
            ' Streams are found only when laid out exactly as Write emits them, and the xref table
            ' is never consulted, so this reads back only this module's own files; the real ABCpdf
            ' Doc.Read parses general PDF files, including compressed streams.
            For Each m As Match In Regex.Matches(text, "(\d+) 0 obj\n<< /Length (\d+) >>\nstream\n")
                streams(m.Groups(1).Value) = text.Substring(m.Index + m.Length, CInt(m.Groups(2).Value))
            Next
            Dim pages As New List(Of KeyValuePair(Of String, String))
            For Each m As Match In Regex.Matches(text, "/Type /Page /Parent 2 0 R /MediaBox \[([^\]]*)\].*?/Contents (\d+) 0 R")
                pages.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, streams(m.Groups(2).Value)))
            Next
            Return pages
        End Function
    End Module

End Namespace
