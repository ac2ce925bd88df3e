' Stand-in for the commercial WebSupergoo.ABCpdf9 HTML-to-PDF component (see Types.vb).
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace WebSupergoo.ABCpdf9

    ''' <summary>An element or, where Name is Nothing, a run of text.</summary>
    Friend Class HtmlNode
        Public Name As String
        Public Text As String
        Public Attrs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Children As New List(Of HtmlNode)

        Public Function Attr(ByVal sName As String) As String
            Dim value As String = Nothing
            If Attrs.TryGetValue(sName, value) Then Return value
            Return ""
        End Function

        Public Function StyleHas(ByVal sPattern As String) As Boolean
            Return Regex.IsMatch(Attr("style"), sPattern, RegexOptions.IgnoreCase)
        End Function
    End Class

    ''' <summary>A vertical slice of the layout: a line, a table row, or a page break.</summary>
    Friend Class LayoutUnit
        Public Height As Double
        Public IsBreak As Boolean
        ''' <summary>Lines of text: box left, box width, top within the unit, text.</summary>
        Public Texts As New List(Of Tuple(Of Double, Double, Double, String))
        ''' <summary>Tagged boxes: id, left, top within the unit, width, height.</summary>
        Public Tags As New List(Of Tuple(Of String, Double, Double, Double, Double))
    End Class

    ''' <summary>
    ''' Text-only layout of an HTML document in Helvetica 10 pt at a fixed line height: HEAD, SCRIPT,
    ''' STYLE, TITLE and display:none skipped, white space collapsed, block elements on new lines,
    ''' table cells sharing their row's width equally, words wrapped by an estimated width.
    ''' </summary>
    Friend Class HtmlLayout
        ''' <summary>
        ''' All text is set at 10 points on 12-point lines and measured at a fixed 5 points per
        ''' character. The library's HTML engine uses real fonts, CSS font sizes and line heights,
        ''' so line breaks and heights here differ from its output.
        ''' </summary>
        Private Const FontSize As Double = 10
        Private Const LineHeight As Double = 12
        Private Const CharWidth As Double = 5
        Private Shared ReadOnly BlockNames As New HashSet(Of String)(Split("div p tr table h1 h2 h3 h4 h5 h6 li ul ol body html"))
        ''' <summary>
        ''' An IMG element becomes an empty node and is never drawn, whereas the library renders
        ''' images into the PDF.
        ''' </summary>
        Private Shared ReadOnly VoidNames As New HashSet(Of String)(Split("br img hr meta link input col base area wbr"))
        Private Shared ReadOnly SkipNames As New HashSet(Of String)(Split("head script style title"))
        Private Shared ReadOnly HeadNames As New HashSet(Of String)(Split("head title script style meta link base noscript"))
        Private Const TagPattern As String = "abcpdf-tag-visible\s*:\s*true"
        ''' <summary>Marks a link's address among the tag ids of a line.</summary>
        Private Const LinkMark As Char = ChrW(1)

        Private ReadOnly mUnits As New List(Of LayoutUnit)
        Private mNext As Integer

        Public Sub New(ByVal sHtml As String, ByVal width As Double)
            Dim inline As New InlineRun()
            LayoutChildren(Parse(sHtml), 0, width, mUnits, inline)
            Flush(inline, 0, width, mUnits)
        End Sub

        ''' <summary>Height in CSS pixels, with the body's default 8 px margin above and below.</summary>
        Public ReadOnly Property ScrollHeight As Integer
            Get
                Dim h As Double = 0
                For Each u As LayoutUnit In mUnits
                    h += u.Height
                Next
                Return CInt(Math.Ceiling(h * 96 / 72)) + 16
            End Get
        End Property

        Public ReadOnly Property HasMore As Boolean
            Get
                For i As Integer = mNext To mUnits.Count - 1
                    If Not mUnits(i).IsBreak Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Places units from the top of rect down while they fit; a page break ends the part. The
        ''' first unit is placed even when it is taller than rect, so every call makes progress.
        ''' </summary>
        Public Sub PlaceNext(ByVal obj As PdfObject, ByVal rect As XRect, ByVal hPos As Double, ByVal bLinks As Boolean)
            Dim used As Double = 0
            Dim placed As Integer = 0
            While mNext < mUnits.Count
                Dim u As LayoutUnit = mUnits(mNext)
                If u.IsBreak Then
                    mNext += 1
                    If placed > 0 Then Exit While
                    Continue While
                End If
                If placed > 0 AndAlso used + u.Height > rect.Height Then Exit While
                Dim top As Double = rect.Top - used
                For Each t In u.Texts
                    Dim x As Double = rect.Left + t.Item1 + Math.Max(0, t.Item2 - t.Item4.Length * CharWidth) * hPos
                    obj.Stream.Append(Doc.StreamLine(FontSize.ToString(CultureInfo.InvariantCulture), x, top - t.Item3 - 9, Escape(t.Item4)))
                Next
                For Each tg In u.Tags
                    Dim r As New XRect With {.Left = rect.Left + tg.Item2, .Right = rect.Left + tg.Item2 + tg.Item4, _
                                             .Top = top - tg.Item3, .Bottom = top - tg.Item3 - tg.Item5}
                    If tg.Item1.StartsWith(LinkMark) Then
                        If bLinks Then obj.Links.Add(New PlacedTag With {.Id = tg.Item1.Substring(1), .Rect = r})
                    Else
                        obj.Tags.Add(New PlacedTag With {.Id = tg.Item1, .Rect = r})
                    End If
                Next
                used += u.Height
                placed += 1
                mNext += 1
            End While
        End Sub

        ''' <summary>A PDF string literal in WinAnsi: Latin-1 characters as octal escapes, others as "?".</summary>
        Private Shared Function Escape(ByVal s As String) As String
            Dim sb As New StringBuilder()
            For Each c As Char In s
                Dim code As Integer = AscW(c)
                If c = "\"c OrElse c = "("c OrElse c = ")"c Then
                    sb.Append("\"c).Append(c)
                ElseIf code = &HA0 Then
                    sb.Append(" "c)
                ElseIf code >= 32 AndAlso code < 127 Then
                    sb.Append(c)
                ElseIf code < 256 Then
                    sb.Append("\" & Convert.ToString(code, 8).PadLeft(3, "0"c))
                Else
                    sb.Append("?"c)
                End If
            Next
            Return sb.ToString()
        End Function

#Region "Parsing"
        Private Shared ReadOnly Token As New Regex( _
            "<!--.*?-->|<![^>]*>|<\?[^>]*>|</\s*([a-zA-Z][\w:-]*)[^>]*>|<([a-zA-Z][\w:-]*)((?:[^>""']|""[^""]*""|'[^']*')*)>|[^<]+|<", _
            RegexOptions.Singleline)
        Private Shared ReadOnly AttrToken As New Regex("([^\s=/>]+)(?:\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+)))?")

        ''' <summary>Builds the element tree the way a browser would for the markup rdPdf8 writes.</summary>
        Friend Shared Function Parse(ByVal sHtml As String) As HtmlNode
            Dim root As New HtmlNode With {.Name = "#root"}
            Dim stack As New List(Of HtmlNode) From {root}
            Dim pos As Integer = 0
            While pos < sHtml.Length
                Dim m As Match = Token.Match(sHtml, pos)
                pos = m.Index + m.Length
                Dim cur As HtmlNode = stack(stack.Count - 1)
                If m.Groups(2).Success Then
                    Dim name As String = m.Groups(2).Value.ToLowerInvariant()
                    If Not HeadNames.Contains(name) Then CloseHead(stack)
                    Dim node As New HtmlNode With {.Name = name}
                    For Each a As Match In AttrToken.Matches(m.Groups(3).Value)
                        node.Attrs(a.Groups(1).Value) = WebUtility.HtmlDecode(a.Groups(2).Value & a.Groups(3).Value & a.Groups(4).Value)
                    Next
                    If name = "body" Then Continue While
                    stack(stack.Count - 1).Children.Add(node)
                    If name = "script" OrElse name = "style" Then
                        Dim iEnd As Integer = sHtml.IndexOf("</" & name, pos, StringComparison.OrdinalIgnoreCase)
                        pos = If(iEnd = -1, sHtml.Length, iEnd)
                    ElseIf Not VoidNames.Contains(name) AndAlso Not m.Groups(3).Value.TrimEnd().EndsWith("/") Then
                        stack.Add(node)
                    End If
                ElseIf m.Groups(1).Success Then
                    Dim name As String = m.Groups(1).Value.ToLowerInvariant()
                    For i As Integer = stack.Count - 1 To 1 Step -1
                        If stack(i).Name = name Then
                            stack.RemoveRange(i, stack.Count - i)
                            Exit For
                        End If
                    Next
                ElseIf Not m.Value.StartsWith("<!") AndAlso Not m.Value.StartsWith("<?") Then
                    If m.Value.Trim().Length > 0 AndAlso cur.Name <> "title" Then CloseHead(stack)
                    stack(stack.Count - 1).Children.Add(New HtmlNode With {.Text = WebUtility.HtmlDecode(m.Value)})
                End If
            End While
            Return root
        End Function

        ''' <summary>Content that cannot stand in HEAD ends it, as a BODY start tag does.</summary>
        Private Shared Sub CloseHead(ByVal stack As List(Of HtmlNode))
            Dim i As Integer = stack.FindIndex(Function(n) n.Name = "head")
            If i <> -1 Then stack.RemoveRange(i, stack.Count - i)
        End Sub
#End Region

#Region "Layout"
        ''' <summary>Inline text waiting to be cut into lines, with the tags that stand in it.</summary>
        Private Class InlineRun
            Public Text As New StringBuilder()
            Public Marks As New List(Of KeyValuePair(Of Integer, String))
        End Class

        Private Sub LayoutChildren(ByVal node As HtmlNode, ByVal x As Double, ByVal width As Double, ByVal units As List(Of LayoutUnit), ByVal inline As InlineRun)
            For Each child As HtmlNode In node.Children
                LayoutNode(child, x, width, units, inline)
            Next
        End Sub

        Private Sub LayoutNode(ByVal node As HtmlNode, ByVal x As Double, ByVal width As Double, ByVal units As List(Of LayoutUnit), ByVal inline As InlineRun)
            If node.Name Is Nothing Then
                Dim s As String = Regex.Replace(node.Text.Replace(ChrW(&HFEFF), ""), "[ \t\r\n\f]+", " ")
                If s.StartsWith(" ") AndAlso (inline.Text.Length = 0 OrElse inline.Text(inline.Text.Length - 1) = " "c) Then s = s.Substring(1)
                inline.Text.Append(s)
                Return
            End If
            ' Only an inline display:none style is honoured. STYLE elements and linked style
            ' sheets are skipped entirely, while the library applies them.
            If SkipNames.Contains(node.Name) OrElse node.StyleHas("display\s*:\s*none") Then Return
            Dim bBlock As Boolean = BlockNames.Contains(node.Name)
            If node.StyleHas("page-break-before\s*:\s*always") Then
                Flush(inline, x, width, units)
                units.Add(New LayoutUnit With {.IsBreak = True})
            End If
            If node.StyleHas(TagPattern) AndAlso node.Name <> "td" AndAlso node.Name <> "th" Then
                If bBlock Then Flush(inline, x, width, units)
                inline.Marks.Add(New KeyValuePair(Of Integer, String)(inline.Text.Length, node.Attr("id")))
            End If
            If node.Name = "a" AndAlso node.Attr("href").Length > 0 Then
                inline.Marks.Add(New KeyValuePair(Of Integer, String)(inline.Text.Length, LinkMark & node.Attr("href")))
            End If
            If node.Name = "br" Then
                Flush(inline, x, width, units, True)
            ElseIf node.Name = "table" Then
                Flush(inline, x, width, units)
                LayoutTable(node, x, width, units)
            ElseIf node.Name = "tr" OrElse node.Name = "td" OrElse node.Name = "th" Then
                Flush(inline, x, width, units)
                LayoutRow(If(node.Name = "tr", node, New HtmlNode With {.Children = New List(Of HtmlNode) From {node}}), x, width, units)
            ElseIf bBlock Then
                Flush(inline, x, width, units)
                LayoutChildren(node, x, width, units, inline)
                Flush(inline, x, width, units)
            Else
                LayoutChildren(node, x, width, units, inline)
            End If
            If node.StyleHas("page-break-after\s*:\s*always") Then
                Flush(inline, x, width, units)
                units.Add(New LayoutUnit With {.IsBreak = True})
            End If
        End Sub

        ''' <summary>Rows of the table, through THEAD, TBODY and TFOOT; other content stands on its own lines.</summary>
        Private Sub LayoutTable(ByVal node As HtmlNode, ByVal x As Double, ByVal width As Double, ByVal units As List(Of LayoutUnit))
            For Each child As HtmlNode In node.Children
                If child.Name = "thead" OrElse child.Name = "tbody" OrElse child.Name = "tfoot" Then
                    LayoutTable(child, x, width, units)
                ElseIf child.Name IsNot Nothing OrElse child.Text.Trim().Length > 0 Then
                    Dim inline As New InlineRun()
                    LayoutNode(child, x, width, units, inline)
                    Flush(inline, x, width, units)
                End If
            Next
        End Sub

        ''' <summary>The cells share the row's width equally; the row is as tall as its tallest cell.</summary>
        Private Sub LayoutRow(ByVal tr As HtmlNode, ByVal x As Double, ByVal width As Double, ByVal units As List(Of LayoutUnit))
            Dim cells As List(Of HtmlNode) = tr.Children.FindAll(Function(c) c.Name = "td" OrElse c.Name = "th")
            If cells.Count = 0 Then Return
            Dim row As New LayoutUnit()
            Dim cellTags As New List(Of Tuple(Of Integer, String, Double))
            ' Cells always get equal widths, and colspan, CSS widths, borders and padding are
            ' ignored. The library lays tables out as a browser does.
            Dim cw As Double = width / cells.Count
            For i As Integer = 0 To cells.Count - 1
                Dim cx As Double = x + i * cw
                Dim cellUnits As New List(Of LayoutUnit)
                Dim inline As New InlineRun()
                LayoutChildren(cells(i), cx, cw, cellUnits, inline)
                Flush(inline, cx, cw, cellUnits)
                If cells(i).StyleHas(TagPattern) Then
                    cellTags.Add(Tuple.Create(row.Tags.Count, cells(i).Attr("id"), cx))
                End If
                Dim y As Double = 0
                For Each u As LayoutUnit In cellUnits
                    If u.IsBreak AndAlso (units.Count = 0 OrElse Not units(units.Count - 1).IsBreak) Then
                        units.Add(New LayoutUnit With {.IsBreak = True})
                    End If
                    For Each t In u.Texts
                        row.Texts.Add(Tuple.Create(t.Item1, t.Item2, t.Item3 + y, t.Item4))
                    Next
                    For Each tg In u.Tags
                        row.Tags.Add(Tuple.Create(tg.Item1, tg.Item2, tg.Item3 + y, tg.Item4, tg.Item5))
                    Next
                    y += u.Height
                Next
                row.Height = Math.Max(row.Height, y)
            Next
            For i As Integer = cellTags.Count - 1 To 0 Step -1
                row.Tags.Insert(cellTags(i).Item1, Tuple.Create(cellTags(i).Item2, cellTags(i).Item3, 0.0, cw, row.Height))
            Next
            units.Add(row)
        End Sub

        ''' <summary>
        ''' Cuts the waiting inline text into lines that fit width. A tag goes with the line in which
        ''' its content starts; a tag with no content after it gets a line of its own.
        ''' </summary>
        Private Sub Flush(ByVal inline As InlineRun, ByVal x As Double, ByVal width As Double, ByVal units As List(Of LayoutUnit), Optional ByVal bForceLine As Boolean = False)
            Dim text As String = inline.Text.ToString()
            Dim maxChars As Integer = Math.Max(1, CInt(Math.Floor(width / CharWidth)))
            Dim lines As New List(Of LayoutUnit)
            Dim line As New StringBuilder()
            Dim marks As New Queue(Of KeyValuePair(Of Integer, String))(inline.Marks)
            Dim lineTags As New List(Of String)
            Dim pos As Integer = 0
            For Each word As String In text.Split(" "c)
                If word.Length > 0 Then
                    If line.Length > 0 AndAlso line.Length + 1 + word.Length > maxChars Then
                        lines.Add(MakeLine(line.ToString(), lineTags, x, width))
                        line.Clear()
                        lineTags = New List(Of String)
                    End If
                    While marks.Count > 0 AndAlso marks.Peek().Key <= pos + word.Length
                        lineTags.Add(marks.Dequeue().Value)
                    End While
                    If line.Length > 0 Then line.Append(" "c)
                    line.Append(word)
                End If
                pos += word.Length + 1
            Next
            While marks.Count > 0
                lineTags.Add(marks.Dequeue().Value)
            End While
            If line.Length > 0 OrElse lineTags.Count > 0 OrElse (bForceLine AndAlso lines.Count = 0) Then
                lines.Add(MakeLine(line.ToString(), lineTags, x, width))
            End If
            units.AddRange(lines)
            inline.Text.Clear()
            inline.Marks.Clear()
        End Sub

        Private Shared Function MakeLine(ByVal sText As String, ByVal tags As List(Of String), ByVal x As Double, ByVal width As Double) As LayoutUnit
            Dim u As New LayoutUnit With {.Height = LineHeight}
            If sText.Trim().Length > 0 Then u.Texts.Add(Tuple.Create(x, width, 0.0, sText))
            For Each sId As String In tags
                u.Tags.Add(Tuple.Create(sId, x, 0.0, width, LineHeight))
            Next
            Return u
        End Function
#End Region
    End Class

End Namespace
