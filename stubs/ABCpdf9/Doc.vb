' Stand-in for the commercial WebSupergoo.ABCpdf9 HTML-to-PDF component (see Types.vb).
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions

Namespace WebSupergoo.ABCpdf9

    ''' <summary>
    ''' A PDF document. Ids index the object soup: 0 is the document, then pages and placed content
    ''' in the order they were added. Nothing is shared between instances.
    ''' </summary>
    Public Class Doc
        Implements IDisposable

        Friend Objects As New List(Of PdfObject)
        Private mPages As New List(Of Integer)
        Private mPage As Integer

        Public ReadOnly Property HtmlOptions As XHtmlOptions
        Public ReadOnly Property SaveOptions As New XSaveOptions
        Public ReadOnly Property ObjectSoup As ObjectSoup
        Public ReadOnly Property MediaBox As New XRect With {.Right = 612, .Top = 792}
        Public ReadOnly Property Rect As New XRect With {.Right = 612, .Top = 792}
        ''' <summary>Horizontal alignment of each placed line: 0 left, 0.5 centred, 1 right.</summary>
        Public Property HPos As Double

        Public Sub New()
            HtmlOptions = New XHtmlOptions(Me)
            ObjectSoup = New ObjectSoup(Me)
            Objects.Add(New PdfObject())
        End Sub

        Public ReadOnly Property License As String
            Get
                Return "No license installed: this PDF component is a stand-in and accepts no key."
            End Get
        End Property

        ''' <summary>The current page's id.</summary>
        Public Property Page As Integer
            Get
                Return mPage
            End Get
            Set(ByVal value As Integer)
                mPage = value
            End Set
        End Property

        Public Property PageNumber As Integer
            Get
                Return mPages.IndexOf(mPage) + 1
            End Get
            Set(ByVal value As Integer)
                mPage = mPages(value - 1)
            End Set
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return mPages.Count
            End Get
        End Property

        ''' <summary>Adds a page after the last and returns its id.</summary>
        Public Function AddPage() As Integer
            Return AddPage(MediaBox.String)
        End Function

        Private Function AddPage(ByVal sMediaBox As String) As Integer
            Objects.Add(New PdfObject With {.MediaBox = sMediaBox})
            mPages.Add(Objects.Count - 1)
            If mPages.Count = 1 Then mPage = mPages(0)
            Return Objects.Count - 1
        End Function

        Private Function AddContent() As PdfObject
            If mPages.Count = 0 Then AddPage()
            Dim obj As New PdfObject With {.PageId = mPage}
            Objects.Add(obj)
            Return obj
        End Function

        ''' <summary>Lays out the HTML of a file:/// address and places its first part in Rect.</summary>
        Public Function AddImageUrl(ByVal url As String) As Integer
            Dim sPath As String = url.Substring("file:///".Length)
            If Path.DirectorySeparatorChar = "/"c AndAlso Not sPath.StartsWith("/") Then sPath = "/" & sPath
            Dim layout As New HtmlLayout(File.ReadAllText(sPath), Rect.Right - Rect.Left)
            Return Place(layout)
        End Function

        Public Function Chainable(ByVal id As Integer) As Boolean
            Return Objects(id).Chain.HasMore
        End Function

        ''' <summary>Places the next part of the chain that id belongs to in Rect of the current page.</summary>
        Public Function AddImageToChain(ByVal id As Integer) As Integer
            Return Place(Objects(id).Chain)
        End Function

        Private Function Place(ByVal layout As HtmlLayout) As Integer
            Dim obj As PdfObject = AddContent()
            obj.Chain = layout
            layout.PlaceNext(obj, Rect, HPos, HtmlOptions.AddLinks)
            Return Objects.Count - 1
        End Function

        ''' <summary>Copies the lines that page iPage of doc holds inside rect into Rect of the current page.</summary>
        Public Function AddImageDoc(ByVal doc As Doc, ByVal iPage As Integer, ByVal rect As XRect) As Integer
            Dim obj As PdfObject = AddContent()
            Dim dx As Double = Me.Rect.Left - rect.Left
            Dim dy As Double = Me.Rect.Top - rect.Top
            Dim pageId As Integer = doc.mPages(iPage - 1)
            For Each src As PdfObject In doc.Objects
                If src.PageId <> pageId Then Continue For
                For Each m As Match In TextLine.Matches(src.Stream.ToString())
                    Dim x As Double = Double.Parse(m.Groups(2).Value, CultureInfo.InvariantCulture)
                    Dim y As Double = Double.Parse(m.Groups(3).Value, CultureInfo.InvariantCulture)
                    If x >= rect.Left AndAlso x <= rect.Right AndAlso y >= rect.Bottom AndAlso y <= rect.Top Then
                        obj.Stream.Append(StreamLine(m.Groups(1).Value, x + dx, y + dy, m.Groups(4).Value))
                    End If
                Next
            Next
            Return Objects.Count - 1
        End Function

        ''' <summary>Adds the pages of doc, with what they hold, after the last page.</summary>
        Public Sub Append(ByVal doc As Doc)
            Dim pageIds As New Dictionary(Of Integer, Integer)
            For Each srcId As Integer In doc.mPages
                pageIds(srcId) = AddPage(doc.Objects(srcId).MediaBox)
            Next
            For Each src As PdfObject In doc.Objects
                If src.PageId < 0 Then Continue For
                Dim obj As New PdfObject With {.PageId = pageIds(src.PageId), .Info = New Dictionary(Of String, String)(src.Info)}
                obj.Stream.Append(src.Stream.ToString())
                obj.Links.AddRange(src.Links)
                Objects.Add(obj)
            Next
        End Sub

        ''' <summary>"Stream" replaces an object's content; "Decompress" and "Compress" leave it readable.</summary>
        Public Sub SetInfo(ByVal id As Integer, ByVal name As String, ByVal value As String)
            If name = "Stream" Then
                Objects(id).Stream.Clear().Append(value)
            Else
                Objects(id).Info(name) = value
            End If
        End Sub

        Public Function GetInfo(ByVal id As Integer, ByVal name As String) As String
            Select Case name
                Case "Stream"
                    Return Objects(id).Stream.ToString()
                Case "Decompress", "Compress"
                    Return ""
            End Select
            Dim value As String = Nothing
            If Objects(id).Info.TryGetValue(name, value) Then Return value
            Return ""
        End Function

        ''' <summary>ScrollHeight is the laid-out content's height in CSS pixels.</summary>
        Public Function GetInfoInt(ByVal id As Integer, ByVal name As String) As Integer
            Select Case name
                Case "ScrollHeight"
                    Return Objects(id).Chain.ScrollHeight
            End Select
            Dim value As Integer
            Integer.TryParse(GetInfo(id, name), value)
            Return value
        End Function

        ''' <summary>Content is kept as one layer per page already, so there is nothing to merge.</summary>
        Public Sub Flatten()
        End Sub

        Public Sub Save(ByVal sPath As String)
            PdfFile.Write(sPath, mPages.ConvertAll(Function(id) Objects(id).MediaBox), _
                          mPages.ConvertAll(Function(id) PageContent(id)), mPages.ConvertAll(Function(id) PageLinks(id)))
        End Sub

        Private Function PageContent(ByVal pageId As Integer) As String
            Dim sb As New Text.StringBuilder()
            For Each obj As PdfObject In Objects
                If obj.PageId = pageId Then sb.Append(obj.Stream.ToString())
            Next
            Return sb.ToString()
        End Function

        ''' <summary>The page's link annotations.</summary>
        Private Function PageLinks(ByVal pageId As Integer) As String
            Dim sb As New Text.StringBuilder()
            For Each obj As PdfObject In Objects
                If obj.PageId <> pageId Then Continue For
                For Each link As PlacedTag In obj.Links
                    sb.Append("<< /Type /Annot /Subtype /Link /Rect [" & link.Rect.String.Replace(",", ".") & "] /Border [0 0 0] " & _
                              "/A << /S /URI /URI (" & link.Id.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") >> >> ")
                Next
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Loads a PDF that Save wrote: one content object per page.</summary>
        Public Sub Read(ByVal sPath As String)
            Clear()
            For Each page As KeyValuePair(Of String, String) In PdfFile.Read(sPath)
                AddPage(page.Key)
                Dim content As New PdfObject With {.PageId = mPages(mPages.Count - 1)}
                content.Stream.Append(page.Value)
                Objects.Add(content)
            Next
        End Sub

        Public Sub Clear()
            Objects.Clear()
            Objects.Add(New PdfObject())
            mPages.Clear()
            mPage = 0
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub

        Friend Shared ReadOnly TextLine As New Regex("BT /F1 ([\d.]+) Tf ([-\d.]+) ([-\d.]+) Td \((.*)\) Tj ET")

        ''' <summary>One line of text; sText is already escaped for a PDF string literal.</summary>
        Friend Shared Function StreamLine(ByVal sSize As String, ByVal x As Double, ByVal y As Double, ByVal sText As String) As String
            Return "BT /F1 " & sSize & " Tf " & x.ToString("0.##", CultureInfo.InvariantCulture) & " " & _
                y.ToString("0.##", CultureInfo.InvariantCulture) & " Td (" & sText & ") Tj ET" & vbLf
        End Function
    End Class

End Namespace
