' Stand-in for the commercial WebSupergoo.ABCpdf9 HTML-to-PDF component, which no registry here
' serves. It holds only the members that rdPdf8 calls, written from those calls: a plain text-only
' HTML layout and a plain PDF writer and reader. It is not the vendor's code.
Imports System.Globalization

Namespace WebSupergoo.ABCpdf9

    Public Enum EngineType
        MSHtml = 0
        Gecko = 1
    End Enum

    ''' <summary>Licence installation. The stand-in has no licence and refuses every key.</summary>
    Public NotInheritable Class XSettings
        Private Sub New()
        End Sub

        Public Shared Function InstallLicense(ByVal key As String) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>A rectangle in points, origin at the bottom left.</summary>
    Public Class XRect
        Public Property Left As Double
        Public Property Bottom As Double
        Public Property Right As Double
        Public Property Top As Double

        Public ReadOnly Property Height As Double
            Get
                Return Top - Bottom
            End Get
        End Property

        ''' <summary>"left bottom right top".</summary>
        Public Property [String] As String
            Get
                Return Left & " " & Bottom & " " & Right & " " & Top
            End Get
            Set(ByVal value As String)
                Dim parts() As String = value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Left = Double.Parse(parts(0), CultureInfo.CurrentCulture)
                Bottom = Double.Parse(parts(1), CultureInfo.CurrentCulture)
                Right = Double.Parse(parts(2), CultureInfo.CurrentCulture)
                Top = Double.Parse(parts(3), CultureInfo.CurrentCulture)
            End Set
        End Property

        ''' <summary>Moves the rectangle so that its bottom left corner is at (x, y).</summary>
        Public Sub Position(ByVal x As Double, ByVal y As Double)
            Dim w As Double = Right - Left
            Dim h As Double = Top - Bottom
            Left = x
            Bottom = y
            Right = x + w
            Top = y + h
        End Sub
    End Class

    Public Class XSaveOptions
        Public Property Linearize As Boolean
    End Class

    Public Class ObjectSoup
        Private ReadOnly mDoc As Doc

        Friend Sub New(ByVal doc As Doc)
            mDoc = doc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mDoc.Objects.Count
            End Get
        End Property
    End Class

    Public Class XHtmlOptions
        Private ReadOnly mDoc As Doc

        Friend Sub New(ByVal doc As Doc)
            mDoc = doc
        End Sub

        Public Property Engine As EngineType = EngineType.Gecko
        Public Property BrowserWidth As Integer
        Public Property AddTags As Boolean
        Public Property AddLinks As Boolean
        Public Property RetryCount As Integer
        Public Property Timeout As Integer
        Public Property FontEmbed As Boolean
        Public Property FontSubstitute As Boolean
        Public Property FontProtection As Boolean
        Public Property HostWebBrowser As Boolean
        Public Property OnLoadScript As String = ""

        ''' <summary>The onload script asks for the scroll height: the content's height in CSS pixels.</summary>
        Public Function GetScriptReturn(ByVal id As Integer) As String
            Return CStr(mDoc.Objects(id).Chain.ScrollHeight)
        End Function

        Public Function GetTagRects(ByVal id As Integer) As XRect()
            Return mDoc.Objects(id).Tags.ConvertAll(Function(t) t.Rect).ToArray()
        End Function

        Public Function GetTagIDs(ByVal id As Integer) As String()
            Return mDoc.Objects(id).Tags.ConvertAll(Function(t) t.Id).ToArray()
        End Function
    End Class

    ''' <summary>A tagged element as placed on a page.</summary>
    Friend Class PlacedTag
        Public Id As String
        Public Rect As XRect
    End Class

    ''' <summary>One entry of the object soup: the document (id 0), a page, or placed content.</summary>
    Friend Class PdfObject
        Public PageId As Integer = -1
        Public MediaBox As String
        Public Stream As New Text.StringBuilder()
        Public Info As New Dictionary(Of String, String)
        Public Tags As New List(Of PlacedTag)
        ''' <summary>Link areas and their addresses, placed when HtmlOptions.AddLinks is set.</summary>
        Public Links As New List(Of PlacedTag)
        Public Chain As HtmlLayout
    End Class

End Namespace
