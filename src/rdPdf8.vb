' Turns report HTML, given either as a stream or as a string, into a PDF with ABCpdf, stamping a
' page header and footer on each page and, where the report definition allows it, repeating table
' headers on continuation pages. The stream overload of BuildPdf cuts the page header and footer
' spans out of the HTML into fields, then calls the string overload with a sentinel text that
' makes it work on rdHS instead of the string. The string overload sizes the page, measures the
' header and footer, and renders the body into xConcat and the same HTML into a second document,
' xConcatTHTM. It walks the tagged elements page by page to record where each table starts and
' ends, then draws headers and footers and pastes each table's header region from the second
' document onto later pages. Inputs longer than iMaxSize are cut into chunk files whose PDFs are
' appended, and two renderings can run on pool threads through ProcessPdfThreadStartWrapper, which
' shares a counter and an event with the waiting caller.
Imports System.IO
Imports System.Web
Imports System.Xml
Imports WebSupergoo.ABCpdf9

''' <summary>
''' Fields carry state from the stream overload of BuildPdf into the string overload. Nothing in
''' this class resets them at the start of a run, so values such as bIsStream and the condition
''' arrays stay as the last run left them.
''' </summary>
<Serializable()> Public Class rdPdf8
#Region "Declarations"

    ''' <summary>
    ''' Page-header document built from the stream: the head part up to but not including
    ''' &lt;/HEAD&gt;, then &lt;BODY&gt;, the header span's contents and &lt;/BODY&gt;. Conditional
    ''' parts that depend on the page, or whose condition evaluated false, are cut out of it.
    ''' </summary>
    Private sStreamHeadHtml As String = Nothing
    ''' <summary>
    ''' Page-footer document built from the stream: the head part and the footer span's contents,
    ''' with every conditional part cut out. Unlike the header, it gets no &lt;BODY&gt; wrapper.
    ''' </summary>
    Private sStreamFootHtml As String = Nothing
    ''' <summary>
    ''' Set only by the stream overload; the string overload reads it only when bIsStream is True.
    ''' </summary>
    Private rdHS As rdServerHtmlStreamer
    ''' <summary>
    ''' Set by the stream overload when the definition has the section and the stream has its span;
    ''' the string overload also sets them from the definition alone for string input.
    ''' </summary>
    Private bDrawHeader As Boolean = False
    Private bDrawFooter As Boolean = False
    ''' <summary>
    ''' Set to True when the string overload receives the sentinel text; no code in this class sets
    ''' it back to False.
    ''' </summary>
    Private bIsStream As Boolean = False
    ''' <summary>
    ''' True only when the header holds at least one rdCondPrintable element whose condition
    ''' mentions the page number or the page count; such headers are rebuilt for each page.
    ''' </summary>
    Private bIsConditionalHeader As Boolean = False
    Private bIsConditionalFooter As Boolean = False
    ''' <summary>
    ''' Header HTML after path rewrites and the trailing &amp;nbsp; span, taken before the hidden
    ''' marker is added; each per-page header is built on top of it.
    ''' </summary>
    Private sHeadHtmlInitial As String = Nothing
    Private sFootHtmlInitial As String = Nothing
    ''' <summary>
    ''' Set when the chunked path runs. The header paste then runs to the last page for a single
    ''' table, and per-page numbering wraps.
    ''' </summary>
    Private bIsPDFStitched As Boolean = False
    ''' <summary>
    ''' Parallel arrays: slot z holds a conditional header element's outer XML and its rdCondition
    ''' text. Declared with upper bound 10, so they hold eleven slots until trimmed to the number
    ''' found.
    ''' </summary>
    Private sCondString(10) As String
    Private sConditionSt(10) As String
    Private sHnFCommonContent As String = Nothing
    ''' <summary>
    ''' Footer counterparts of sCondString and sConditionSt, filled the same way but kept for every
    ''' conditional element, since footer conditions are all evaluated per page.
    ''' </summary>
    Private sCondFootString(10) As String
    Private sConditionFootSt(10) As String
    ''' <summary>
    ''' Set when the page width with margins exceeds the height. It raises the base footer shift
    ''' from 7 to 11 points.
    ''' </summary>
    Private bisExportLandscape As Boolean = False
    ''' <summary>
    ''' Page content size in points before margins are added. 540 by 684 points is 7.5 by 9.5
    ''' inches, which becomes 612 by 792 with the default margins.
    ''' </summary>
    Private nExportPageWidth As Single = 540.0F
    Private nExportPageHeight As Single = 684.0F
    ''' <summary>
    ''' Default margins in points: 36 is half an inch left and right, 54 is three quarters of an
    ''' inch top and bottom. PrintablePaging attributes override them in inches.
    ''' </summary>
    Private nExportMarginLeft As Single = 36.0F
    Private nExportMarginRight As Single = 36.0F
    Private nExportMarginTop As Single = 54.0F
    Private nExportMarginBottom As Single = 54.0F
    ''' <summary>
    ''' Points from the PageFooter attribute PdfPaddingOffset, added to the downward shift of the
    ''' footer rectangle.
    ''' </summary>
    Private nFooterPadding As Integer = 0
    ''' <summary>
    ''' Number of queued rendering workers that have not yet returned; set to 2 before queueing and
    ''' decremented with Interlocked by each worker.
    ''' </summary>
    Private _numerOfThreadsNotYetCompleted As Integer = 0
    ''' <summary>
    ''' Starts unsignalled; the worker that brings the counter to zero sets it, which releases the
    ''' WaitOne in BuildPdf.
    ''' </summary>
    Private _doneEvent As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Captured on the request thread when the instance is created. Pool threads have no current
    ''' HttpContext, so each worker assigns this back before calling code that reads
    ''' HttpContext.Current.
    ''' </summary>
    Private ctx As Object = HttpContext.Current
    ''' <summary>
    ''' GetCurrent(True) returns an identity only if the thread is impersonating, and Nothing
    ''' otherwise. Workers therefore impersonate only when the request did. A platform without
    ''' Windows impersonation has no identity to capture.
    ''' </summary>
    Private ApplicationIdentity As System.Security.Principal.WindowsIdentity = _
      If(Environment.OSVersion.Platform = PlatformID.Win32NT, System.Security.Principal.WindowsIdentity.GetCurrent(True), Nothing)
#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns the license of the PDF component
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetLicense() As String
        ' A new, empty Doc is created only to read its License property; nothing is rendered into
        ' it.
        Dim doc As New Doc()
        GetLicense = doc.License
    End Function
    ''' <summary>
    ''' Build a PDF
    ''' </summary>
    ''' <param name="streamHtml">This is a stream object that contains the html that will be used for the generation of the pdf.</param>
    ''' <param name="sPdfFilename">Defines the name of the pdf that will be created.</param> 
    ''' <param name="xmlReportDefinition">This is the report definition XML that will be used to check if there are any data tables, table headers etc.</param> 
    ''' <param name="sTableId">Defines the ID of the table that needs to be exported</param> 
    ''' <param name="sExpPageWidth">Defines the page width in INCH that needs to be used for the generated PDF.</param> 
    ''' <param name="sExpPageHeight">Defines the page height in INCH that needs to be used for the generated PDF.</param> 
    ''' <remarks></remarks>
    Public Sub BuildPdf(ByRef streamHtml As IO.Stream, _
                   ByVal sPdfFilename As String, _
                   ByRef xmlReportDefinition As System.Xml.XmlDocument, _
                   ByVal sTableId As String, _
                   Optional ByVal sExpPageWidth As String = "", _
                   Optional ByVal sExpPageHeight As String = "", _
                   Optional ByVal sKeepTabHeadMIR As String = _
                   "")
        ' The stream is rewound so rdServerHtmlStreamer receives the whole HTML; the session value
        ' rdDataCacheLocation is passed with it, so this needs a request with session state.
        streamHtml.Position = 0
        rdHS = New rdServerHtmlStreamer(streamHtml, CStr(HttpContext.Current.Session("rdDataCacheLocation")))
        Dim xPrintablePaging As XmlElement
        Dim iLocTHStartPos As Integer
        ' A one-row table of find and replace pairs: column 0 holds the text to find and column 1
        ' its replacement, here the empty string.
        Dim val(0, 1) As String
        val(0, 0) = "^fixme!"
        val(0, 1) = ""
        rdHS.ReplaceStrings(val)
        'code added to remove the TH tag from drag/resize headers in pdf/tiff
        iLocTHStartPos = rdHS.IndexOf("<tr class=""rdDragHeaderRow""", 0)
        If iLocTHStartPos > -1 Then
            Dim iCutFrom As Integer = 0
            While (iLocTHStartPos > -1)
                ' The loop continues only while the text "<TH abc" occurs at or after iCutFrom,
                ' and only while a "<table" lies before the row.
                Dim iLocTHInHead As Integer = rdHS.IndexOf("<TH abc", iCutFrom)
                ' The nearest "<table" before the row is taken as the table that owns it.
                Dim iTableStart As Integer = rdHS.LastIndexOf("<table", iLocTHStartPos)
                If iLocTHInHead > -1 AndAlso iTableStart > -1 Then
                    Dim iTableTag As Integer = rdHS.IndexOf(">", iTableStart)
                    If (iTableTag > -1) Then
                        ' Adding 7 skips "<table" and one more character, so the tag name and the
                        ' space after it stay and only the attributes are later removed.
                        iTableStart = iTableStart + 7
                        ' Adding 4 skips "<tr ", and 23 is the length of class="rdDragHeaderRow".
                        ' The row is edited before the table tag because it lies later in the
                        ' stream, so removing it leaves iTableStart and iTableTag valid.
                        rdHS.Remove(iLocTHStartPos + 4, 23)
                        iCutFrom = iTableStart
                        ' Removes everything between "<table " and the closing ">" of the table
                        ' tag, leaving a bare table tag.
                        rdHS.Remove(iTableStart, iTableTag - iTableStart)
                        ' Positions have shifted after both removals, so the next row is searched
                        ' again from the start.
                        iLocTHStartPos = rdHS.IndexOf("<tr class=""rdDragHeaderRow""", 0)
                    End If
                Else
                    Exit While
                End If
            End While
        End If
        'end of code added
        xPrintablePaging = xmlReportDefinition.SelectSingleNode("//*/PrintablePaging")
        Dim iIndDiff As Integer
        If Not IsNothing(xPrintablePaging) Then
            ' Extra characters to remove beyond the header text. It stays 0 when the end marker is
            ' the self-closing form, so that form is left in the stream.
            iIndDiff = 0
            If Not IsNothing(xPrintablePaging.SelectSingleNode("PageHeader")) Then
                ' A header is drawn only when the definition has PageHeader and the stream holds
                ' the header span; otherwise bDrawHeader is set False.
                If rdHS.IndexOf("<SPAN id=""rdPageHeader""", 0) <> -1 Then
                    bDrawHeader = True
                    Dim sHeadHtml As String = Nothing
                    Dim iPageHeadInd As Integer = 0
                    ' Copies the head part up to but not including </HEAD> and opens a body for
                    ' the stand-alone header document.
                    sStreamHeadHtml = rdHS.SubString(0, rdHS.IndexOf("</HEAD>", 0))
                    sStreamHeadHtml &= "<BODY>"
                    sHeadHtml = rdHS.SubString(0, rdHS.IndexOf("</HEAD>", 0))
                    ' Length from the start of the header span to the start of the end marker.
                    ' When the full end marker is absent, IndexOf returns -1 and the difference is
                    ' negative.
                    iPageHeadInd = rdHS.IndexOf("<SPAN id=""rdPageHeader-end""></SPAN>", 0) - rdHS.IndexOf("<SPAN id=""rdPageHeader""", 0)
                    'Incase existing code doesn't have a complete span tags
                    If iPageHeadInd < 0 Then
                        ' Fallback to the self-closing end marker. iIndDiff stays 0 here, so the
                        ' removal from the stream stops at this marker and leaves it in place.
                        iPageHeadInd = rdHS.IndexOf("<SPAN id=""rdPageHeader-end"" />", 0) - rdHS.IndexOf("<SPAN id=""rdPageHeader""", 0)
                    Else
                        ' 35 is the length of <SPAN id="rdPageHeader-end"></SPAN>, so the later
                        ' removal also takes the end marker with it.
                        iIndDiff = iIndDiff + 35
                    End If
                    ' The copy ends just before the end marker; the marker's length is added to
                    ' iPageHeadInd only afterwards.
                    sStreamHeadHtml &= rdHS.SubString(rdHS.IndexOf("<SPAN id=""rdPageHeader""", 0), iPageHeadInd)
                    ' From here iPageHeadInd is the removal length; it counts the end marker too
                    ' when the full marker form was found.
                    iPageHeadInd = iPageHeadInd + iIndDiff
                    ' Any rdCondPrintable text marks the header conditional for now; the flag is
                    ' cleared below when no condition depends on the page.
                    If sStreamHeadHtml.IndexOf("<rdCondPrintable") <> -1 Then
                        bIsConditionalHeader = True
                    End If

                    If bIsConditionalHeader = True Then
                        Dim bHasPageConditions As Boolean = False
                        Dim bPageDependent As Boolean = False
                        sHnFCommonContent = sHeadHtml
                        ' Takes the header from its span onward. 24 is the length of <SPAN
                        ' id="rdPageHeader">, so the next step skips the opening tag.
                        Dim sHeadCondHtml As String = sStreamHeadHtml.Substring(sStreamHeadHtml.IndexOf("<SPAN id=""rdPageHeader"""))
                        sHeadCondHtml = sHeadCondHtml.Substring(24)
                        ' Drops the last seven characters, then seven more when they are a closing
                        ' </SPAN>, before the text is wrapped in a root element.
                        sHeadCondHtml = sHeadCondHtml.Substring(0, sHeadCondHtml.Length - 7)
                        If sHeadCondHtml.Substring(sHeadCondHtml.Length - 7) = "</SPAN>" Then
                            sHeadCondHtml = sHeadCondHtml.Substring(0, sHeadCondHtml.Length - 7)
                        End If
                        ' Wrapping in <root> turns sibling elements into one document that LoadXml
                        ' can parse.
                        sHeadCondHtml = "<root>" & sHeadCondHtml & "</root>"

                        Dim xDoc As New System.Xml.XmlDocument()
                        ' With no resolver, LoadXml resolves no external entities or DTDs.
                        xDoc.XmlResolver = Nothing
                        Dim xCond As XmlNode = Nothing
                        Dim z As Int32 = 0
                        Dim sChildName As String = Nothing
                        Dim iLengEndIndx As Integer = 0
                        Dim sTagNameEnd As String
                        ' A header that does not parse leaves xDoc empty, so no conditional parts
                        ' are found. The footer load further down does the same.
                        Try
                            xDoc.LoadXml(sHeadCondHtml)
                        Catch
                            'Exception when LoadXml fails
                        End Try
                        ' Starting from the root element, this selects descendants at any depth
                        ' whose local name begins with rdCondPrintable; on an empty xDoc it
                        ' returns no nodes.
                        Dim xCondNodes As XmlNodeList = xDoc.SelectNodes("*//*[starts-with(local-name(), 'rdCondPrintable')]")

                        If xCondNodes.Count <> 0 Then
                            ' One evaluator is reused for every condition that does not depend on
                            ' the page.
                            Dim eval As rdScriptEvaluator = New rdScriptEvaluator()

                            For Each xCond In xCondNodes
                                ' Reset for each element so a page-dependent flag from a previous
                                ' element does not carry over.
                                bPageDependent = False
                                sConditionSt(z) = xCond.Attributes("rdCondition").Value
                                ' A condition that mentions rdPrintablePageNr or
                                ' rdPrintablePageCount can only be decided once pages exist, so it
                                ' is left for the per-page pass.
                                If (sConditionSt(z).Length <> 0 _
                                   AndAlso (sConditionSt(z).IndexOf("rdPrintablePageNr") <> -1 _
                                   Or sConditionSt(z).IndexOf("rdPrintablePageCount") <> -1)) Then
                                    bHasPageConditions = True
                                    bPageDependent = True
                                End If
                                Dim blnEvalFalse As Boolean = False
                                If bPageDependent = False Then
                                    ' The result text must be something CBool accepts, such as
                                    ' "True" or "False"; a false result removes the element from
                                    ' the static header.
                                    Dim cresult As String = eval.Eval(sConditionSt(z), Nothing, -1)
                                    If CBool(cresult) = False Then
                                        blnEvalFalse = True
                                    End If
                                End If
                                ' The outer XML is stored for every element, kept or removed, so
                                ' sCondString(z) stays aligned with sConditionSt(z).
                                sCondString(z) = xCond.OuterXml
                                sChildName = xCond.Name
                                ' Elements whose condition is true and not tied to the page stay
                                ' in the static header; the others are cut out of sStreamHeadHtml.
                                If (sStreamHeadHtml.IndexOf(sChildName) <> -1 AndAlso _
                                    (bPageDependent Or blnEvalFalse)) Then
                                    sTagNameEnd = "</" & sChildName
                                    ' Removal starts one character before the first occurrence of
                                    ' the element name, at its "<", and runs to the start of its
                                    ' closing tag plus 20 characters.
                                    iLengEndIndx = sStreamHeadHtml.IndexOf(sTagNameEnd) - sStreamHeadHtml.IndexOf(sChildName) + 20
                                    sStreamHeadHtml = sStreamHeadHtml.Remove(sStreamHeadHtml.IndexOf(sChildName) - 1, iLengEndIndx)
                                End If
                                ' z counts every element found, whether or not it was removed.
                                z = z + 1
                            Next
                            ' Trims both arrays to z entries. When no element is found the trim is
                            ' skipped and all eleven slots stay Nothing.
                            ReDim Preserve sCondString(z - 1)
                            ReDim Preserve sConditionSt(z - 1)
                        End If
                        ' Without any page-dependent condition the static header is already final,
                        ' so no per-page rebuild is needed.
                        If Not bHasPageConditions Then
                            bIsConditionalHeader = False
                        End If
                    End If

                    ' Cuts the header out of the stream so it is not rendered as part of the body;
                    ' the length includes the end marker when the full form was found.
                    rdHS.Remove(rdHS.IndexOf("<SPAN id=""rdPageHeader""", 0), iPageHeadInd)
                    sStreamHeadHtml &= "</BODY>"
                Else
                    bDrawHeader = False
                End If
            End If
            ' The footer follows the header's steps, with three differences: it is cut from the
            ' stream before its conditions are parsed, no condition is evaluated here, and it gets
            ' no body wrapper.
            If Not IsNothing(xPrintablePaging.SelectSingleNode("PageFooter")) Then
                If rdHS.IndexOf("<SPAN id=""rdPageFooter""", 0) <> -1 Then
                    ' Reset because the header branch may have left 35 in iIndDiff.
                    iIndDiff = 0
                    bDrawFooter = True
                    Dim sFootHtml As String = Nothing
                    Dim iPageFootInd As Integer = 0
                    ' Head part only; the footer document gets no <BODY> tag.
                    sStreamFootHtml = rdHS.SubString(0, rdHS.IndexOf("</HEAD>", 0))
                    sFootHtml = rdHS.SubString(0, rdHS.IndexOf("</HEAD>", 0))
                    iPageFootInd = rdHS.IndexOf("<SPAN id=""rdPageFooter-end""></SPAN>", 0) - rdHS.IndexOf("<SPAN id=""rdPageFooter""", 0)
                    'Incase existing code doesn't have a complete span tags
                    If iPageFootInd < 0 Then
                        ' Self-closing end-marker fallback, as for the header: iIndDiff stays 0
                        ' and the marker stays in the stream.
                        iPageFootInd = rdHS.IndexOf("<SPAN id=""rdPageFooter-end"" />", 0) - rdHS.IndexOf("<SPAN id=""rdPageFooter""", 0)
                    Else
                        ' 35 is also the length of <SPAN id="rdPageFooter-end"></SPAN>.
                        iIndDiff = iIndDiff + 35
                    End If
                    sStreamFootHtml &= rdHS.SubString(rdHS.IndexOf("<SPAN id=""rdPageFooter""", 0), iPageFootInd)
                    iPageFootInd = iPageFootInd + iIndDiff
                    ' The footer leaves the stream here, before the conditional parsing that
                    ' follows.
                    rdHS.Remove(rdHS.IndexOf("<SPAN id=""rdPageFooter""", 0), iPageFootInd)
                    If sStreamFootHtml.IndexOf("<rdCondPrintable") <> -1 Then
                        bIsConditionalFooter = True
                    End If
                    If bIsConditionalFooter = True Then
                        sHnFCommonContent = sFootHtml
                        Dim sFootCondHtml As String = sStreamFootHtml.Substring(sStreamFootHtml.IndexOf("<SPAN id=""rdPageFooter"""))
                        ' 24 is the length of <SPAN id="rdPageFooter">; the trimming and wrapping
                        ' then match the header's.
                        sFootCondHtml = sFootCondHtml.Substring(24)
                        sFootCondHtml = sFootCondHtml.Substring(0, sFootCondHtml.Length - 7)
                        If sFootCondHtml.Substring(sFootCondHtml.Length - 7) = "</SPAN>" Then
                            sFootCondHtml = sFootCondHtml.Substring(0, sFootCondHtml.Length - 7)
                        End If
                        sFootCondHtml = "<root>" & sFootCondHtml & "</root>"

                        Dim xDoc As New System.Xml.XmlDocument()
                        xDoc.XmlResolver = Nothing
                        Dim xCond As XmlNode = Nothing
                        Dim z As Int32 = 0
                        Dim sChildName As String = Nothing
                        Dim iLengEndIndx As Integer = 0
                        Dim sTagNameEnd As String

                        ' A footer that does not parse keeps its parts as they are, with no per-page rebuild.
                        Try
                            xDoc.LoadXml(sFootCondHtml)
                        Catch
                            bIsConditionalFooter = False
                        End Try

                        Dim xCondNodes As XmlNodeList = xDoc.SelectNodes("*//*[starts-with(local-name(), 'rdCondPrintable')]")

                        If xCondNodes.Count <> 0 Then
                            For Each xCond In xCondNodes
                                ' Unlike the header, no condition is evaluated here and
                                ' bIsConditionalFooter is not cleared, so every footer condition
                                ' is evaluated again on each page.
                                sConditionFootSt(z) = xCond.Attributes("rdCondition").Value
                                sCondFootString(z) = xCond.OuterXml
                                sChildName = xCond.Name
                                ' Every conditional footer element found in sStreamFootHtml is cut
                                ' out, using the same start offset and length rule as the header.
                                If (sStreamFootHtml.IndexOf(sChildName) <> -1) Then
                                    sTagNameEnd = "</" & sChildName
                                    iLengEndIndx = sStreamFootHtml.IndexOf(sTagNameEnd) - sStreamFootHtml.IndexOf(sChildName) + 20
                                    sStreamFootHtml = sStreamFootHtml.Remove(sStreamFootHtml.IndexOf(sChildName) - 1, iLengEndIndx)
                                End If
                                z = z + 1
                            Next
                            ' Trims the footer arrays to the number of elements found; without
                            ' any, all eleven slots stay Nothing.
                            ReDim Preserve sCondFootString(z - 1)
                            ReDim Preserve sConditionFootSt(z - 1)
                        End If

                    End If

                    ' PdfPaddingOffset is read with CInt as whole points; "5" adds 5 points to the
                    ' footer's downward shift.
                    If Not IsNothing(xPrintablePaging.SelectSingleNode("PageFooter").Attributes("PdfPaddingOffset")) Then
                        nFooterPadding = CInt(xPrintablePaging.SelectSingleNode("PageFooter").Attributes("PdfPaddingOffset").Value)
                    End If
                Else
                    bDrawFooter = False
                End If
            End If
        End If
        ' 9 is the length of "<TITLE />", so the empty title tag is removed whole.
        If rdHS.IndexOf("<TITLE />", 0) <> -1 Then
            rdHS.Remove(rdHS.IndexOf("<TITLE />", 0), 9)
        End If
        ' Split with no separator breaks on spaces, giving the two debugger styles that add a
        ' link. The link goes after the main body end only for a full report, not a single-table
        ' export.
        If Array.IndexOf(Split("DebuggerLinks DebuggerLinksNoData"), HttpContext.Current.Session("rdDebuggerStyle")) <> -1 AndAlso sTableId = "" Then
            subAddDebugLink(rdHS, "<div id=""rdMainBodyEnd""></div>")
        End If
        ' Sentinel text: the string overload sees it and switches to rdHS, which already holds the
        ' prepared HTML.
        Dim sHtml As String = "This is a stream"
        ' The string overload does the sizing, rendering, table tracking and header stamping for
        ' both input forms.
        BuildPdf(sHtml, sPdfFilename, xmlReportDefinition, sTableId, sExpPageWidth, sExpPageHeight, sKeepTabHeadMIR)
    End Sub

    ''' <summary>
    ''' Renders sHtml, or rdHS when called with the sentinel, to the PDF at sPdfFilename. Work files
    ''' are written beside that path and deleted at the end. xmlReportDefinition is edited in place:
    ''' its AdhocMetadata node is removed.
    ''' </summary>
    Public Sub BuildPdf(ByRef sHtml As String, _
                      ByVal sPdfFilename As String, _
                      ByRef xmlReportDefinition As System.Xml.XmlDocument, _
                      ByVal sTableId As String, _
                      Optional ByVal sExpPageWidth As String = "", _
                      Optional ByVal sExpPageHeight As String = "", _
                      Optional ByVal sKeepTabHeadMIR As String = _
                      "")

        ' Ids returned by AddImageUrl and AddImageToChain for the body chain in xConcat and the
        ' copy chain in xConcatTHTM; each chained page needs the previous id.
        Dim iConcatId As Integer = 0
        Dim iConcatTHTMId As Integer = 0
        Dim iCutPos As Integer = 0
        ' bIsStream is only ever set to True, never cleared, so the sentinel check matters just on
        ' the first call through an instance.
        If sHtml = "This is a stream" Then
            bIsStream = True
        End If

        ' Per-table page records use slots 1 to iTotNumTables, with slot 0 unused. sTagIds and
        ' xTagRects are jagged arrays whose slot k holds the tag ids and rectangles of table k+1.
        Dim iTableStartPages() As Integer
        Dim iTableEndPages() As Integer
        Dim sTagIds()() As String
        Dim xTagRects()() As XRect
        Dim bLegacyPivot As Boolean
        Dim bTableHeadHasbeenInserted As Boolean
        Dim bRepeatTableHeader As Boolean
        Dim bDisableRepeatHeader As Boolean
        Dim bAddBorderToTable As Boolean
        Dim bFooterHasPageFunctions As Boolean
        Dim bDataSetHasGroupbreaks As Boolean
        Dim bHeaderHasPageFunctions As Boolean
        Dim bDrawPageHeadFoot As Boolean
        Dim bIsTable As Boolean = False
        Dim bUseMultiThreadPdfGeneration As Boolean
        Dim iTotNumTables As Integer
        Dim iTotNumDataTables As Integer
        Dim iCurrentArrrayLength As Integer
        Dim iCurrTablIndex As Integer
        Dim iLastTabReb As Integer
        Dim iPrintPgCount As Integer
        Dim sMultiplePages() As String
        Dim dROTHdrHght As Double
        Dim dTableHeadHeight As Double
        Dim sRepeatTableHead As String
        Dim sTableHeadHtmlUrl As String
        Dim sHtmlTabHead As String
        Dim iTagIdx As Integer
        Dim iTotTableNums As Integer
        Dim iTotalNumVar As Integer
        Dim iLastTab As Integer
        Dim iCountOfconAr As Integer
        Dim iLastTabRebY As Integer
        Dim iTabList() As Integer
        Dim iTabListPos As Integer
        Dim bRectHeightCondition As Boolean
        Dim xChainTagRects() As XRect
        Dim cTagRects() As XRect

        ' A non-empty sTableId means only that table is exported.
        Dim sExportTableId As String = Nothing
        If sTableId.Length <> 0 Then
            bIsTable = True
            sExportTableId = sTableId
        End If
        bDataSetHasGroupbreaks = False
        ' Set when any GroupSummaryRow forces a printer page break; the trailing break row is then
        ' removed from the stream.
        Dim xGroupElmnts As XmlNodeList = xmlReportDefinition.SelectNodes("//*/GroupSummaryRow")
        If xGroupElmnts.Count <> 0 Then
            Dim xGElement As XmlElement = Nothing
            For Each xGElement In xGroupElmnts
                ' A plain text search of the element's outer XML, so the attribute anywhere in its
                ' subtree counts.
                If xGElement.OuterXml.IndexOf("PrinterPageBreak=""True""") <> -1 Then
                    bDataSetHasGroupbreaks = True
                End If
            Next
        End If

        ' Only the exact value "False" turns off the two-thread rendering; a missing constant
        ' leaves it on.
        bUseMultiThreadPdfGeneration = (HttpContext.Current.Application.Get("rdConstant-rdMultiThreadPdfGeneration") <> "False")

        ' The extension is taken from the last dot; each work-file name below replaces that
        ' extension text in the path.
        Dim sPdfExtension As String = sPdfFilename.Substring(sPdfFilename.LastIndexOf("."))
        '** Start : Declaration of file names as variables **
        Dim sFirstPDF As String = sPdfFilename.Replace(sPdfExtension, "-Work.pdf")
        Dim sTempPDF As String = sPdfFilename.Replace(sPdfExtension, "-Work2.pdf")
        Dim sTempHtml As String = sPdfFilename.Replace(sPdfExtension, "-Work.htm")
        Dim sTempTableHtml As String = sPdfFilename.Replace(sPdfExtension, "-WorkTableHeader.htm")
        Dim sTempHeadHtml As String = sPdfFilename.Replace(sPdfExtension, "-HtmlHeader.htm")
        Dim sTempHeadCondHtml As String = sPdfFilename.Replace(sPdfExtension, "-HtmlCondHeader.htm")
        Dim sHeadHtmlPdf As String = sPdfFilename.Replace(sPdfExtension, "-HtmlHeader.pdf")
        Dim sTempFootHtml As String = sPdfFilename.Replace(sPdfExtension, "-HtmlFooter.htm")
        Dim sTempFootCondHtml As String = sPdfFilename.Replace(sPdfExtension, "-HtmlCondFooter.htm")
        Dim sFootHtmlPdf As String = sPdfFilename.Replace(sPdfExtension, "-HtmlFooter.pdf")
        Dim sTempTableHeadHtml As String = sPdfFilename.Replace(sPdfExtension, "-HtmlTableHeader.htm")
        Dim sTableHeadPdf As String = sPdfFilename.Replace(sPdfExtension, "-PdfTableHeader.pdf")
        Dim sPdfExportTableHead As String = sPdfFilename.Replace(sPdfExtension, "-landscapeTableHeader.pdf")
        Dim sTempFilename As String = sPdfFilename.Replace(sPdfExtension, "-TableHeaderSource.pdf")
        '**End : Declaration of file names as variables **

        bDrawPageHeadFoot = False
        ' bDisableRepeatHeader stays False through the rest of the method, so only the checks
        ' below decide header repetition.
        bDisableRepeatHeader = False
        bTableHeadHasbeenInserted = False
        iLastTabReb = 0
        ' The HTML engine: MSHtml when the rendering type is MSHTML, Gecko otherwise.
        Dim eHtmlEngine As EngineType = EngineType.Gecko
        ' The rendering-type constant is compared after ToUpper, so any letter case of MSHTML
        ' selects that engine.
        If rdState.GetApplicationConstant("rdConstant-rdPdfRenderingType").ToUpper = "MSHTML" Then
            eHtmlEngine = EngineType.MSHtml
        End If
        Dim xmlPrintablePaging As XmlElement = xmlReportDefinition.SelectSingleNode("//*/PrintablePaging")
        ' For string input the header and footer flags follow the definition alone, without
        ' checking that the HTML has the spans.
        If bIsStream = False AndAlso IsNothing(xmlPrintablePaging) = False Then
            bDrawPageHeadFoot = True
            Dim xmlPageHeader As XmlElement = xmlPrintablePaging.SelectSingleNode("PageHeader")
            If IsNothing(xmlPageHeader) = False Then
                bDrawHeader = True
            End If
            If IsNothing(xmlPrintablePaging.SelectSingleNode("PageFooter")) = False Then
                bDrawFooter = True
            End If
        End If

        If IsNothing(xmlPrintablePaging) = False Then
            ' Margins are given in inches and turned into points at 72 per inch; MarginLeft="0.5"
            ' gives 36.
            If (xmlPrintablePaging.GetAttribute("MarginLeft").Length > 0) Then
                nExportMarginLeft = CSng(CDbl(xmlPrintablePaging.GetAttribute("MarginLeft")) * 72)
            End If
            If (xmlPrintablePaging.GetAttribute("MarginBottom").Length > 0) Then
                nExportMarginBottom = CSng(CDbl(xmlPrintablePaging.GetAttribute("MarginBottom")) * 72)
            End If
            If (xmlPrintablePaging.GetAttribute("MarginTop").Length > 0) Then
                nExportMarginTop = CSng(CDbl(xmlPrintablePaging.GetAttribute("MarginTop")) * 72)
            End If
            If (xmlPrintablePaging.GetAttribute("MarginRight").Length > 0) Then
                nExportMarginRight = CSng(CDbl(xmlPrintablePaging.GetAttribute("MarginRight")) * 72)
            End If

            ' Page size is read only when PrintablePaging exists. A number is taken as inches; a
            ' keyword picks a preset in points, and unknown text falls back to the portrait value.
            If (sExpPageHeight.Length > 0) Then
                If IsNumeric(sExpPageHeight) Then
                    nExportPageHeight = CSng(CDbl(sExpPageHeight) * 72)
                Else
                    ' Height presets: 684 points (9.5 inches) for portrait or letter, 468 points
                    ' (6.5 inches) for landscape.
                    Select Case sExpPageHeight.ToUpper
                        Case "PORTRAIT", "LETTER"
                            nExportPageHeight = 684
                        Case "LANDSCAPE"
                            nExportPageHeight = 468
                        Case Else
                            nExportPageHeight = 684
                    End Select
                End If
            End If

            ' Width presets mirror the height: 468 for portrait or letter, 684 for landscape, so
            ' LANDSCAPE in both swaps the axes.
            If (sExpPageWidth.Length > 0) Then
                If IsNumeric(sExpPageWidth) Then
                    nExportPageWidth = CSng(CDbl(sExpPageWidth) * 72)
                Else
                    Select Case sExpPageWidth.ToUpper
                        Case "PORTRAIT", "LETTER"
                            nExportPageWidth = 468
                        Case "LANDSCAPE"
                            nExportPageWidth = 684
                        Case Else
                            nExportPageWidth = 468
                    End Select
                End If
            End If
        End If

        ' Margins are added to the content size to give the media box. With the defaults, 540 + 36
        ' + 36 = 612 and 684 + 54 + 54 = 792, a letter page in points.
        nExportPageWidth = nExportPageWidth + nExportMarginLeft + nExportMarginRight
        nExportPageHeight = nExportPageHeight + nExportMarginTop + nExportMarginBottom

        ' With LANDSCAPE for both size values and default margins the page is 756 by 576, wider
        ' than high, so the flag is set.
        If nExportPageWidth > nExportPageHeight Then
            bisExportLandscape = True
        End If

        Dim sHeaderUrl As String = Nothing
        Dim sFooterUrl As String = Nothing
        Dim sHeadHtml As String = Nothing
        Dim sFootHtml As String = Nothing
        If IsNothing(xmlPrintablePaging) = False Then
            If bDrawHeader = True Then
                If bIsStream = True Then
                    sHeadHtml = sStreamHeadHtml
                Else
                    ' String input: the head part plus the header span up to the self-closing end
                    ' marker only. The span is cut out of sHtml, while the marker itself stays.
                    sHeadHtml = sHtml.Substring(0, sHtml.IndexOf("</HEAD>"))
                    Dim iPageHeadInd As Integer = sHtml.IndexOf("<SPAN id=""rdPageHeader-end"" />") - sHtml.IndexOf("<SPAN id=""rdPageHeader""")
                    sHeadHtml &= sHtml.Substring(sHtml.IndexOf("<SPAN id=""rdPageHeader"""), iPageHeadInd)
                    sHtml = sHtml.Remove(sHtml.IndexOf("<SPAN id=""rdPageHeader"""), iPageHeadInd)
                End If
                ' The work files are written next to the target PDF, not beside the page the HTML
                ' came from, so relative references get extra "../" levels. Each replace runs only
                ' when its text is present.
                If sHeadHtml.IndexOf("_StyleSheets/") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("_StyleSheets/", "../../_StyleSheets/")
                End If
                If sHeadHtml.IndexOf("""rdTemplate/") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("""rdTemplate/", """../../rdTemplate/")
                End If
                If sHeadHtml.IndexOf("""_Themes/") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("""_Themes/", """../../_Themes/")
                End If
                ' Every IMG src gets "../", absolute ones included; the step after next turns the
                ' http form back into an absolute address.
                If sHeadHtml.IndexOf("IMG src=""") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("IMG src=""", "IMG src=""../")
                End If
                If sHeadHtml.IndexOf("_Images/") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("_Images/", "../_Images/")
                End If
                If sHeadHtml.IndexOf("IMG src=""../http") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("IMG src=""../http", "IMG src =""http")
                End If
                ' First every _SupportFiles/ gains one level, then a path that already had a
                ' leading "/" is restored. The next step adds a second level to quoted ones:
                ' "_SupportFiles/x.css" in quotes ends as "../../_SupportFiles/x.css".
                If sHeadHtml.IndexOf("_SupportFiles/") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("_SupportFiles/", "../_SupportFiles/").Replace("/../_SupportFiles/", "/_SupportFiles/")
                End If
                If sHeadHtml.IndexOf("""../_SupportFiles/") <> -1 Then
                    sHeadHtml = sHeadHtml.Replace("""../_SupportFiles/", """../../_SupportFiles/")
                End If
                ' The trailing non-breaking space keeps the header body from ending empty.
                sHeadHtml &= "<SPAN>&nbsp;</SPAN>"
                ' Saved before the hidden marker so per-page rebuilds start from the rewritten
                ' static header without that marker.
                sHeadHtmlInitial = sHeadHtml
                ' The hidden "Page Header" span goes only into the header file that is measured
                ' and used when no per-page rebuild runs, and only when conditional parts were
                ' captured.
                If Not IsNothing(sCondString(0)) Then
                    sHeadHtml &= "<SPAN style=""display:none"">Page Header</SPAN>"
                End If
                sHeaderUrl = CreateHeaderUrl(sHeadHtml, sTempHeadHtml)
            End If
            If bDrawFooter = True Then
                If bIsStream = True Then
                    ' Stream input: sStreamFootHtml already has its conditional parts removed and
                    ' carries no <BODY> wrapper.
                    sFootHtml = sStreamFootHtml
                Else
                    sFootHtml = sHtml.Substring(0, sHtml.IndexOf("</HEAD>"))
                    ' String input: as for the header, only the self-closing footer end marker is
                    ' handled, and it stays in sHtml.
                    Dim iPageFootInd As Integer = sHtml.IndexOf("<SPAN id=""rdPageFooter-end"" />") - sHtml.IndexOf("<SPAN id=""rdPageFooter""")
                    sFootHtml &= sHtml.Substring(sHtml.IndexOf("<SPAN id=""rdPageFooter"""), iPageFootInd)
                    sHtml = sHtml.Remove(sHtml.IndexOf("<SPAN id=""rdPageFooter"""), iPageFootInd)
                End If
                ' Same rewrites as the header, in the same order, because the footer file is
                ' written to the same folder.
                If sFootHtml.IndexOf("_StyleSheets/") <> -1 Then
                    sFootHtml = sFootHtml.Replace("_StyleSheets/", "../../_StyleSheets/")
                End If
                If sFootHtml.IndexOf("""rdTemplate/") <> -1 Then
                    sFootHtml = sFootHtml.Replace("""rdTemplate/", """../../rdTemplate/")
                End If
                If sFootHtml.IndexOf("""_Themes/") <> -1 Then
                    sFootHtml = sFootHtml.Replace("""_Themes/", """../../_Themes/")
                End If
                If sFootHtml.IndexOf("IMG src=""") <> -1 Then
                    sFootHtml = sFootHtml.Replace("IMG src=""", "IMG src=""../")
                End If
                If sFootHtml.IndexOf("_Images/") <> -1 Then
                    sFootHtml = sFootHtml.Replace("_Images/", "../_Images/")
                End If
                If sFootHtml.IndexOf("IMG src=""../http") <> -1 Then
                    sFootHtml = sFootHtml.Replace("IMG src=""../http", "IMG src =""http")
                End If
                If sFootHtml.IndexOf("_SupportFiles/") <> -1 Then
                    sFootHtml = sFootHtml.Replace("_SupportFiles/", "../_SupportFiles/").Replace("/../_SupportFiles/", "/_SupportFiles/")
                End If
                If sFootHtml.IndexOf("""../_SupportFiles/") <> -1 Then
                    sFootHtml = sFootHtml.Replace("""../_SupportFiles/", """../../_SupportFiles/")
                End If
                ' Same trailing &nbsp; span as the header; sFootHtmlInitial is taken without the
                ' hidden marker.
                sFootHtml &= "<SPAN>&nbsp;</SPAN>"
                sFootHtmlInitial = sFootHtml
                ' This tests the stored outer XML of the first conditional footer element, which
                ' is set only when at least one was found.
                If Not IsNothing(sCondFootString(0)) Then
                    sFootHtml &= "<SPAN style=""display:none"">Page Footer</SPAN>"
                End If
                sFooterUrl = CreateHeaderUrl(sFootHtml, sTempFootHtml)
            End If
        End If

        ' Affects only string input; with the sentinel, sHtml holds no HTML.
        If sHtml.IndexOf("rdDownload/") <> -1 Then
            sHtml = sHtml.Replace("rdDownload/", "")
        End If
        If bIsTable = True Then
            If bIsStream = True Then
                ' Single-table export from the stream: the table is found by its id attribute, and
                ' the nearest "<TABLE" before it marks where the table starts.
                Dim sIdTable As String = "id=""" & sExportTableId & """"
                Dim iIdTableStart As Integer = rdHS.IndexOf(sIdTable, 0)
                Dim iNewTableStart As Integer = rdHS.LastIndexOf("<TABLE", iIdTableStart)
                ' Length from the table start to the transparent end-marker image that follows it.
                Dim iNewTableEnd As Integer = rdHS.IndexOf("<IMG style=""abcpdf-tag-visible:true", iNewTableStart) - iNewTableStart
                Dim sMainDivStartTag As String = Nothing
                ' The prefix to keep ends at </HEAD>, or at the main body div when the stream has
                ' one.
                sMainDivStartTag = rdHS.SubString(0, rdHS.IndexOf("</HEAD>", 0))
                If rdHS.IndexOf("<div id=""rdMainBody""", 0) <> -1 Then
                    sMainDivStartTag = rdHS.SubString(0, rdHS.IndexOf("<div id=""rdMainBody""", 0))
                    Dim iMainDivStartTagLength As Integer = 23
                    ' When the character 22 places past the div start is not ">", the opening tag
                    ' has more attributes, and the length is stretched to reach the next ">".
                    If rdHS.SubString(sMainDivStartTag.Length + 23 - 1, 1) <> ">" Then
                        iMainDivStartTagLength = iMainDivStartTagLength + (rdHS.IndexOf(">", sMainDivStartTag.Length + 23) - (sMainDivStartTag.Length + 23 - 1))
                    End If
                    ' Remove1 receives the end of the kept prefix, the table start and a length
                    ' that runs past the closing image marker.
                    rdHS.Remove1(sMainDivStartTag.Length + iMainDivStartTagLength, iNewTableStart, iNewTableEnd + 114)
                    ' A trailing "</" left at the very end of the stream is dropped.
                    If rdHS.SubString(rdHS.InputStream.Length - 2, 2) = "</" Then
                        rdHS.Remove(rdHS.InputStream.Length - 2, 2)
                    End If
                Else
                    rdHS.Remove1(sMainDivStartTag.Length + 9, iNewTableStart, iNewTableEnd + 118)
                End If
                ' The report header is cut from the single-table export in whichever end-marker
                ' form is present: 32 is the length of <SPAN id="rdReportHeader-end" /> and 37 of
                ' <SPAN id="rdReportHeader-end"></SPAN>.
                If rdHS.IndexOf("<SPAN id=""rdReportHeader""", 0) <> -1 Then
                    Dim iReportHeadLength As Integer
                    If rdHS.IndexOf("<SPAN id=""rdReportHeader-end"" />", 0) <> -1 Then
                        iReportHeadLength = rdHS.IndexOf("<SPAN id=""rdReportHeader-end"" />", 0) + 32 - rdHS.IndexOf("<SPAN id=""rdReportHeader""", 0)
                        rdHS.Remove(rdHS.IndexOf("<SPAN id=""rdReportHeader""", 0), iReportHeadLength)
                    End If
                    If rdHS.IndexOf("<SPAN id=""rdReportHeader-end"">", 0) <> -1 Then
                        iReportHeadLength = rdHS.IndexOf("<SPAN id=""rdReportHeader-end"">", 0) + 37 - rdHS.IndexOf("<SPAN id=""rdReportHeader""", 0)
                        rdHS.Remove(rdHS.IndexOf("<SPAN id=""rdReportHeader""", 0), iReportHeadLength)
                    End If
                End If
                'This section of code is for the debugger link
                If Array.IndexOf(Split("DebuggerLinks DebuggerLinksNoData"), HttpContext.Current.Session("rdDebuggerStyle")) <> -1 Then
                    ' The debugger link is placed right after the table's end-marker image, the
                    ' last element kept in this export.
                    subAddDebugLink(rdHS, "<IMG style=""abcpdf-tag-visible:true; border: 1px solid transparent"" id=""rdDataTablePdfEnd"" width=""0"" height=""0"">")
                End If
            End If
        End If

        'Defining a Rectangle from ABCPDF from specific coordinates - Start'
        Dim nRectMrgnLeft As Double = 0.0F + nExportMarginLeft
        ' ABCpdf rectangles use PDF coordinates with the origin at the bottom left, so the body
        ' top is page height minus top margin: 792 - 54 = 738 with the defaults.
        Dim nRectMrgnTop As Double = nExportPageHeight - nExportMarginTop
        ' The body's right edge is page width minus the right margin, 612 - 36 = 576 with the
        ' defaults.
        Dim nRectMrgnRigt As Double = nExportPageWidth - nExportMarginRight
        Dim nRectHeadTop As Double = nExportPageHeight - nExportMarginTop
        ' The body bottom starts at the bottom margin and is raised later by the measured footer
        ' height; nRectMrgnBtmFoot keeps the unraised value for the footer's own rectangle.
        Dim nRectMrgnBottom As Double = 0.0F + nExportMarginBottom
        Dim nRectMrgnBtmFoot As Double = 0.0F + nExportMarginBottom
        'Defining a Rectangle from ABCPDF from specific coordinates - End'
        dROTHdrHght = 0

        ' xConcat receives the body, then the headers and footers and the pasted table headers,
        ' and is saved as the result.
        Dim xConcat As Doc = New Doc()
        xConcat.HtmlOptions.Engine = eHtmlEngine
        ' MediaBox takes "left bottom right top", for example "0 0 612 792".
        xConcat.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
        xConcat.HtmlOptions.BrowserWidth = 0
        xConcat.SetInfo(0, "License", "YOUR-ABCPDF-LICENSE-KEY")
        Dim sLicKey As String = "YOUR-ABCPDF-LICENSE-KEY"
        XSettings.InstallLicense(sLicKey)
        ' Tags must be on for GetTagRects and GetTagIDs to report the elements marked
        ' abcpdf-tag-visible, which the table tracking relies on.
        xConcat.HtmlOptions.AddTags = True
        xConcat.SaveOptions.Linearize = False
        ' No retries, and 1200000 milliseconds is a 20-minute timeout for loading each page.
        xConcat.HtmlOptions.RetryCount = 0
        xConcat.HtmlOptions.Timeout = 1200000
        xConcat.HtmlOptions.FontEmbed = True
        xConcat.HtmlOptions.FontSubstitute = False
        xConcat.HtmlOptions.FontProtection = False
        xConcat.SetInfo(0, "AddLinksToIDs", "0") 'To remove the custom starting point of TOC
        xConcat.HtmlOptions.HostWebBrowser = False
        ' HostWebBrowser is turned on only when the rdPdfDisableXmlWorkaround constant exists and
        ' equals TRUE in any case.
        If (IsNothing(HttpContext.Current.Application("rdConstant-rdPdfDisableXmlWorkaround"))) = False Then
            Dim sPdfDisableXmlWorkaround As String = CStr(HttpContext.Current.Application("rdConstant-rdPdfDisableXmlWorkaround"))
            If sPdfDisableXmlWorkaround.ToUpper = "TRUE" Then
                xConcat.HtmlOptions.HostWebBrowser = True
            End If
        End If
        iTotNumTables = 0

        ' xConcatTHTM renders the same body HTML from a second work file. Its pages are later
        ' saved, read into docPdfNorm and used as the source of pasted table headers, so its page
        ' count is kept in step with xConcat.
        Dim xConcatTHTM As Doc = New Doc()
        xConcatTHTM.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
        xConcatTHTM.HtmlOptions.Engine = eHtmlEngine
        xConcatTHTM.HtmlOptions.BrowserWidth = 0
        xConcat.SetInfo(0, "License", "YOUR-ABCPDF-LICENSE-KEY")
        xConcatTHTM.HtmlOptions.AddTags = True
        xConcatTHTM.SaveOptions.Linearize = False
        xConcatTHTM.HtmlOptions.RetryCount = 0
        xConcatTHTM.HtmlOptions.Timeout = 1200000
        xConcatTHTM.SetInfo(0, "AddLinksToIDs", "0") 'To remove the custom starting point of TOC

        ' The header height is scaled by page height over the height of xConcat.Rect, never by
        ' less than 1.
        Dim dHeadFootScale As Double = 1
        If bDrawHeader = True Then
            dHeadFootScale = nExportPageHeight / xConcat.Rect.Height
            If dHeadFootScale < 1 Then
                dHeadFootScale = 1
            End If
            Dim xHeadDoc As Doc = New Doc()
            ' A scratch document with the same page size and options renders the header once, only
            ' to measure it.
            subInitalizeDocument(xHeadDoc, eHtmlEngine)
            If eHtmlEngine = EngineType.Gecko Then
                ' With the Gecko engine the scroll height is returned by an onload script and scaled
                ' to 85%.
                xHeadDoc.HtmlOptions.OnLoadScript = "document.documentElement.abcpdf =document.documentElement.scrollHeight"
            End If
            ' The header file written earlier via CreateHeaderUrl is loaded here.
            Dim iHeadID As Integer = xHeadDoc.AddImageUrl(sHeaderUrl)
            ' ScrollHeight is in browser pixels; under Gecko it is replaced by the onload script's
            ' return value.
            Dim dHeadHeight As Double = xHeadDoc.GetInfoInt(iHeadID, "ScrollHeight")
            If eHtmlEngine = EngineType.Gecko Then
                dHeadHeight = CDbl(xHeadDoc.HtmlOptions.GetScriptReturn(iHeadID))
                dHeadHeight = 0.85 * dHeadHeight
            End If
            dHeadHeight = dHeadHeight * dHeadFootScale
            ' Pixels to points at 87 pixels per inch and 72 points per inch: 87 pixels become 72
            ' points.
            dHeadHeight = (dHeadHeight / 87) * 72
            ' Splits off a further 15/87 of the converted height. For 87 pixels: 72 points, then
            ' 72 - 72 × 72 / 87 ≈ 12.4 goes to dROTHdrHght and ≈ 59.6 remains as the header
            ' height.
            dROTHdrHght = dHeadHeight - (dHeadHeight / 87) * 72
            dHeadHeight = dHeadHeight - dROTHdrHght
            ' Headers with captured conditional parts reserve at least 65 points, whatever height
            ' the static header measured.
            If Not IsNothing(sCondString(0)) AndAlso dHeadHeight < 65 Then
                dHeadHeight = 65
            End If
            ' The body area's top moves down by the header height, leaving a band between it and
            ' the top margin where the header is drawn later.
            nRectMrgnTop = nRectMrgnTop - dHeadHeight
            ' The scratch document is only needed for the measurement.
            xHeadDoc.Clear()
            xHeadDoc.Dispose()
        End If

        If bDrawFooter = True Then
            ' The footer is measured the same way, but without the dROTHdrHght split.
            dHeadFootScale = nExportPageHeight / xConcat.Rect.Height
            If dHeadFootScale < 1 Then
                dHeadFootScale = 1
            End If
            Dim xDocF As Doc = New Doc()
            subInitalizeDocument(xDocF, eHtmlEngine)
            If eHtmlEngine = EngineType.Gecko Then
                xDocF.HtmlOptions.OnLoadScript = "document.documentElement.abcpdf =document.documentElement.scrollHeight"
            End If
            Dim iFootId As Integer = xDocF.AddImageUrl(sFooterUrl)
            Dim dFooterHeight As Double = xDocF.GetInfoInt(iFootId, "ScrollHeight")
            If eHtmlEngine = EngineType.Gecko Then
                dFooterHeight = CDbl(xDocF.HtmlOptions.GetScriptReturn(iFootId))
                dFooterHeight = 0.85 * dFooterHeight
            End If
            ' Same scale as the header, then 87 pixels per inch to 72 points per inch; a 120-pixel
            ' footer gives about 99.3 points.
            dFooterHeight = dFooterHeight * dHeadFootScale
            dFooterHeight = (dFooterHeight / 87) * 72
            ' The 65-point minimum applies when any conditional footer element was found.
            If Not IsNothing(sConditionFootSt(0)) AndAlso dFooterHeight < 65 Then
                dFooterHeight = 65
            End If
            ' The body bottom moves up by the footer height, leaving a band above the bottom
            ' margin for the footer.
            nRectMrgnBottom = nRectMrgnBottom + dFooterHeight
            xDocF.Clear()
            xDocF.Dispose()
        End If

        If bDrawHeader = True Or bDrawFooter = True Then
            ' When a header or footer is drawn, fonts are substituted and not embedded, reversing
            ' the defaults set above.
            xConcat.HtmlOptions.FontEmbed = False
            xConcat.HtmlOptions.FontSubstitute = True
            xConcat.HtmlOptions.FontProtection = True
        End If

        If Array.IndexOf(Split("DebuggerLinks DebuggerLinksNoData"), HttpContext.Current.Session("rdDebuggerStyle")) <> -1 Then
            ' Links become clickable in the PDF in debugger link mode, or when the request
            ' variable rdShowLinksInPdf is TRUE in any case.
            xConcat.HtmlOptions.AddLinks = True
        End If
        Dim xState As rdState = New rdState()
        Dim sRDShowLinksInPDF As String
        sRDShowLinksInPDF = xState.sGetRequestVar("rdShowLinksInPdf", 0)
        If sRDShowLinksInPDF.ToUpper() = "TRUE" Then
            xConcat.HtmlOptions.AddLinks = True
        End If
        Dim xAdhocMeta As XmlElement = xmlReportDefinition.SelectSingleNode("//AdhocMetadata")
        'Remove the AdhocMetadata node in the XmlDefinition for PDF generation
        If Not IsNothing(xAdhocMeta) Then
            ' The node leaves the caller's document too, since the same XmlDocument object is
            ' edited.
            xAdhocMeta.ParentNode.RemoveChild(xAdhocMeta)
        End If
        bRepeatTableHeader = False
        bLegacyPivot = False
        If bIsStream = True Then
            ' Stream input: header repetition is considered only when the HTML has a table head or
            ' header cell.
            If rdHS.IndexOf("</THEAD>", 0) <> -1 Or rdHS.IndexOf("</TH>", 0) <> -1 Then
                Dim xNodeTotDTbls As XmlNodeList = xmlReportDefinition.SelectNodes("//DataTable")
                Dim xnSingleDT As XmlNode = Nothing
                Dim iTotNumPHFDataTables As Integer = 0
                iTotNumDataTables = 0
                If xNodeTotDTbls.Count <> 0 Then
                    For Each xnSingleDT In xNodeTotDTbls
                        ' DataTables inside PageHeader or PageFooter are not body tables and are
                        ' left out of the count.
                        If xnSingleDT.ParentNode.Name = "PageHeader" Or xnSingleDT.ParentNode.Name = "PageFooter" Then
                            iTotNumPHFDataTables = iTotNumPHFDataTables + 1
                        End If
                    Next
                End If
                iTotNumDataTables = xNodeTotDTbls.Count - iTotNumPHFDataTables
                Dim xnAnaGrids As XmlNodeList = xmlReportDefinition.SelectNodes("//AnalysisGrid")
                Dim xnCrDTabs As XmlNodeList = xmlReportDefinition.SelectNodes("//CrosstabTable")
                ' Body tables are DataTables plus every AnalysisGrid and CrosstabTable.
                iTotNumTables = iTotNumDataTables + xnAnaGrids.Count + xnCrDTabs.Count
                Dim xnMoreInfos As XmlNodeList = xmlReportDefinition.SelectNodes("//MoreInfoRow")
                Dim xnSubDt As XmlNodeList = xmlReportDefinition.SelectNodes("//SubDataTable")
                'Analysis grids with multiple crosstabs do not repeat the table header
                If xnAnaGrids.Count <> 0 Then
                    Dim xGridDefDoc As New XmlDocument()
                    xGridDefDoc.XmlResolver = Nothing
                    Dim xGridDefRoot As XmlElement = Nothing
                    For Each xeleGrid As XmlElement In xnAnaGrids
                        Dim sGridID As String = xeleGrid.GetAttribute("ID")
                        ' The session holds the path of each grid's definition file; a loaded file
                        ' with more than one CrosstabTable anywhere marks a legacy pivot, which
                        ' turns repetition off later.
                        If Not IsNothing(HttpContext.Current.Session("rdAgDefFile-" & sGridID)) Then
                            xGridDefDoc.Load(HttpContext.Current.Session("rdAgDefFile-" & sGridID))
                            xGridDefRoot = xGridDefDoc.DocumentElement
                            If xGridDefRoot.SelectNodes("//CrosstabTable").Count > 1 Then
                                bLegacyPivot = True
                                Exit For
                            End If
                        End If
                    Next
                End If

                Dim xEleDTab As XmlElement = Nothing
                ' A DataTable without DataTableColumn children renders no column header, so it is
                ' taken out of the count.
                For Each xEleDTab In xNodeTotDTbls
                    Dim xnDataTabColms As XmlNodeList = xEleDTab.SelectNodes("DataTableColumn")
                    If xnDataTabColms.Count = 0 Then
                        iTotNumTables = iTotNumTables - 1
                    End If
                Next
                Dim iTotNumTblObClss As Integer = 0
                If rdHS.IndexOf("<TABLE", 0) <> -1 Then
                    ' CountOf counts the exact text "<TABLE", so lower-case tags are not counted.
                    iTotNumTblObClss = rdHS.CountOf("<TABLE")
                End If
                ' Capped at the number of "<TABLE" occurrences, since the definition can declare
                ' tables that were not rendered.
                If iTotNumTblObClss < iTotNumTables Then
                    iTotNumTables = iTotNumTblObClss
                End If
                ' Repetition starts on only when there is at least one table and no SubDataTable;
                ' each check below can only turn it off.
                If iTotNumTables = 0 Or xnSubDt.Count <> 0 Then
                    bRepeatTableHeader = False
                Else
                    bRepeatTableHeader = True
                End If
                ' Unless sKeepTabHeadMIR is exactly "True", any MoreInfoRow, or the text
                ' IncludeFrame anywhere in the definition, turns repetition off.
                If sKeepTabHeadMIR <> "True" Then
                    If xnMoreInfos.Count <> 0 Then
                        bRepeatTableHeader = False
                    End If
                    If xmlReportDefinition.OuterXml.IndexOf("IncludeFrame") <> -1 Then
                        bRepeatTableHeader = False
                    End If
                End If
                Dim xnDataTablColmns As XmlNodeList = xmlReportDefinition.SelectNodes("//DataTableColumn")
                Dim xElmntDTabCol As XmlElement = Nothing
                For Each xElmntDTabCol In xnDataTablColmns
                    ' One column with an empty header or Header="None" turns repetition off for
                    ' every table in the report.
                    If xElmntDTabCol.GetAttribute("Header") = "" Or xElmntDTabCol.GetAttribute("Header") = "None" Then
                        bRepeatTableHeader = False
                    End If
                Next
                Dim xnCrosstabTables As XmlNodeList = xmlReportDefinition.SelectNodes("//CrosstabTable")
                For Each xElmntDTabCol In xnCrosstabTables
                    ' A crosstab with a HeaderRow but neither label nor value columns turns
                    ' repetition off.
                    If IsNothing(xElmntDTabCol.SelectSingleNode("HeaderRow")) = False AndAlso (IsNothing(xElmntDTabCol.SelectSingleNode("CrosstabTableLabelColumn")) = True And IsNothing(xElmntDTabCol.SelectSingleNode("CrosstabTableValueColumns")) = True) Then
                        bRepeatTableHeader = False
                    End If
                Next
                ' An analysis grid in a full report styled with the Signal theme turns repetition
                ' off.
                If (xnAnaGrids.Count <> 0 AndAlso bIsTable = False AndAlso rdHS.IndexOf("rdTemplate/rdTheme/Signal/Theme.css", 0) <> -1) Then
                    bRepeatTableHeader = False
                End If
                If xNodeTotDTbls.Count <> 0 Then
                    Dim bDataColumnReady As Boolean = False
                    For Each xelementDT As XmlElement In xNodeTotDTbls
                        ' A DataTable inside a ResponsiveColumn that is itself nested in another,
                        ' or that has sibling ResponsiveColumns, turns repetition off.
                        Dim xelementResponsiveColumn As XmlElement = xelementDT.SelectSingleNode("ancestor::ResponsiveColumn")
                        If (IsNothing(xelementResponsiveColumn) = False) Then
                            If (IsNothing(xelementResponsiveColumn.SelectSingleNode("ancestor::ResponsiveColumn")) = False) Then
                                bDataColumnReady = True
                                Exit For
                            End If
                            If (xelementResponsiveColumn.ParentNode.SelectNodes("ResponsiveColumn").Count > 1) Then
                                bDataColumnReady = True
                                Exit For
                            End If
                        End If
                    Next
                    If (bDataColumnReady = True) Then
                        bRepeatTableHeader = False
                    End If
                End If
            End If
        ElseIf sHtml.IndexOf("</THEAD>") <> -1 Or sHtml.IndexOf("</TH>") <> -1 Then
            ' String input uses fewer rules: MoreInfoRow always turns repetition off here, and
            ' sKeepTabHeadMIR is not consulted.
            Dim xmlnodeDataT As XmlNodeList = xmlReportDefinition.SelectNodes("//DataTable")
            Dim xmlnode As XmlNode = Nothing
            Dim iHeadFootDataTables As Integer = 0
            Dim iBodyDataTables As Integer = 0
            If xmlnodeDataT.Count <> 0 Then
                For Each xmlnode In xmlnodeDataT
                    If xmlnode.ParentNode.Name = "PageHeader" Or xmlnode.ParentNode.Name = "PageFooter" Then
                        iHeadFootDataTables = iHeadFootDataTables + 1
                    End If
                Next
            End If
            ' The same count as for the stream: all DataTables except those directly under
            ' PageHeader or PageFooter.
            iBodyDataTables = xmlnodeDataT.Count - iHeadFootDataTables
            Dim xmlAnalysisGrids As XmlNodeList = xmlReportDefinition.SelectNodes("//AnalysisGrid")
            Dim xmlCrosstabTables As XmlNodeList = xmlReportDefinition.SelectNodes("//CrosstabTable")
            iTotNumTables = iBodyDataTables + xmlAnalysisGrids.Count + xmlCrosstabTables.Count
            Dim xmlMoreInfoRows As XmlNodeList = xmlReportDefinition.SelectNodes("//MoreInfoRow")
            Dim xmlNodeSubDTable As XmlNodeList = xmlReportDefinition.SelectNodes("//SubDataTable")
            Dim sTableScanHtml As String = sHtml
            Dim iHtmlTables As Integer = 0
            ' Counts "<TABLE" by repeatedly cutting the string past each match; like CountOf, the
            ' match is case-sensitive.
            While sTableScanHtml.IndexOf("<TABLE") <> -1
                iHtmlTables = iHtmlTables + 1
                sTableScanHtml = sTableScanHtml.Substring(sTableScanHtml.IndexOf("<TABLE") + 6)
            End While
            sTableScanHtml = Nothing
            ' The definition can name tables that were not rendered, so the count is capped at the
            ' number found in the HTML.
            If iHtmlTables < iTotNumTables Then
                iTotNumTables = iHtmlTables
            End If
            If iTotNumTables = 0 Or xmlMoreInfoRows.Count <> 0 Or xmlNodeSubDTable.Count <> 0 Then
                bRepeatTableHeader = False
            Else
                bRepeatTableHeader = True
            End If
            Dim sReportDefOuterXml As String = xmlReportDefinition.OuterXml
            If sReportDefOuterXml.IndexOf("IncludeFrame") <> -1 Then
                bRepeatTableHeader = False
            End If
            sReportDefOuterXml = Nothing
        End If

        ' A Rows element holding more than one DataTable at any depth turns repetition off, for
        ' both input forms.
        Dim xmlTableRows As XmlNodeList = xmlReportDefinition.SelectNodes("//Rows")
        Dim xmlTablesRow As XmlElement = Nothing
        Dim xmlDtTabs As XmlNodeList = Nothing
        If xmlTableRows.Count <> 0 Then
            For Each xmlTablesRow In xmlTableRows
                xmlDtTabs = xmlTablesRow.GetElementsByTagName("DataTable")
                If xmlDtTabs.Count > 1 Then
                    bRepeatTableHeader = False
                End If
            Next
        End If
        ' Introduce arrays to store table page numbers and table rectangles (used to resolve keep-with-next restrictions)
        ReDim iTableStartPages(iTotNumTables)
        ReDim iTableEndPages(iTotNumTables)
        ' The tag arrays get at least 21 slots, or one more than the table count when that is
        ' larger.
        Dim iArrLength As Integer = 20
        If iTotNumTables > iArrLength Then
            iArrLength = iTotNumTables + 1
        End If
        ReDim xTagRects(iArrLength)
        iCurrTablIndex = 0
        ReDim sTagIds(iArrLength)
        bAddBorderToTable = False
        iCurrentArrrayLength = 0
        ' Legacy pivots and the application constant rdPdfRepeatTableHeaders = false, in any case,
        ' both turn repetition off.
        If bLegacyPivot = True Then
            bRepeatTableHeader = False
        End If
        If rdState.GetApplicationConstant("rdConstant-rdPdfRepeatTableHeaders").ToLower = "false" Then
            bRepeatTableHeader = False
        End If
        dTableHeadHeight = 0
        sRepeatTableHead = Nothing
        If bDisableRepeatHeader = True Then
            bRepeatTableHeader = False
        End If

        If bRepeatTableHeader = True Then
            If bIsStream = True Then
                ' A stand-alone header document: the head part, then a bare <Table> with the first
                ' table head, closed again.
                sHtmlTabHead = rdHS.SubString(0, rdHS.IndexOf("</HEAD>", 0))
                sHtmlTabHead &= "<Table>"
                Dim iTableHeadLength As Integer = 0
                If rdHS.IndexOf("</THEAD>", 0) <> -1 Then
                    ' From the first "<THEAD" up to, but not including, the first "</THEAD>". The
                    ' same text is later put at the top of every chunk file after the first.
                    iTableHeadLength = rdHS.IndexOf("</THEAD>", 0) - rdHS.IndexOf("<THEAD", 0)
                    sRepeatTableHead = rdHS.SubString(rdHS.IndexOf("<THEAD", 0), iTableHeadLength)
                ElseIf rdHS.IndexOf("</TH>", 0) <> -1 Then
                    ' Without a THEAD, the span runs from the first "<TH" to the start of the last
                    ' "</TH>" in the stream.
                    iTableHeadLength = rdHS.LastIndexOf("</TH>", rdHS.Length) - rdHS.IndexOf("<TH", 0)
                    sRepeatTableHead = rdHS.SubString(rdHS.IndexOf("<TH", 0), iTableHeadLength)
                End If
                ' When neither marker exists, sRepeatTableHead stays Nothing, which VB
                ' concatenates as an empty string.
                sHtmlTabHead &= sRepeatTableHead
                sHtmlTabHead &= "</Table>"
                sTableHeadHtmlUrl = CreateHeaderUrl(sHtmlTabHead, sTempTableHeadHtml)
            Else
                ' String input builds the same header document from sHtml.
                sHtmlTabHead = sHtml.Substring(0, sHtml.IndexOf("</HEAD>"))
                sHtmlTabHead &= "<Table>"
                Dim iTableHeadLength As Integer = 0
                If sHtml.IndexOf("</THEAD>") <> -1 Then
                    iTableHeadLength = sHtml.IndexOf("</THEAD>") - sHtml.IndexOf("<THEAD")
                    sRepeatTableHead = sHtml.Substring(sHtml.IndexOf("<THEAD"), iTableHeadLength)
                ElseIf sHtml.IndexOf("</TH>") <> -1 Then
                    iTableHeadLength = sHtml.LastIndexOf("</TH>") - sHtml.IndexOf("<TH")
                    sRepeatTableHead = sHtml.Substring(sHtml.IndexOf("<TH"), iTableHeadLength)
                End If
                sHtmlTabHead &= sRepeatTableHead
                sHtmlTabHead &= "</Table>"
                sTableHeadHtmlUrl = CreateHeaderUrl(sHtmlTabHead, sTempTableHeadHtml)
            End If
        End If

        ' Both documents get the body rectangle, already shrunk for the measured header and
        ' footer.
        xConcat.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
        xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & nRectMrgnTop
        xConcat.HtmlOptions.AddTags = True
        xConcatTHTM.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
        xConcatTHTM.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & nRectMrgnTop
        xConcatTHTM.HtmlOptions.AddTags = True

        Dim oDebug As rdDebug = New rdDebug()
        Dim rdBBEr As rdBrowserBornElementRenderer = New rdBrowserBornElementRenderer(oDebug, xState)
        ' Width in pixels is width in inches times 87. Example: 612 points is 8.5 inches, 739.5,
        ' rounded by CInt to 740.
        ' The renderer works on the stream; the string form has none.
        If bIsStream = True Then
            rdBBEr.RenderBrowserBornElements(sPdfFilename, rdHS, CInt((nExportPageWidth / 72) * 87), True)
        End If

        If bIsStream = True Then
            ' The body gets the same relative-path rewrites as the header, because its work file
            ' sits in the same folder. The final step collapses any triple "../" that repeated
            ' rewriting produced.
            If rdHS.IndexOf("_SupportFiles", 0) <> -1 Then
                rdHS.Replace("_SupportFiles/", "../_SupportFiles/")
                rdHS.Replace("/../_SupportFiles/", "/_SupportFiles/")
                rdHS.upDirForSupportFileStyles()
            End If
            If rdHS.IndexOf("_StyleSheets/", 0) <> -1 Then
                rdHS.Replace("_StyleSheets/", "../../_StyleSheets/")
            End If
            If rdHS.IndexOf("""_Themes/", 0) <> -1 Then
                rdHS.Replace("""_Themes/", """../../_Themes/")
            End If
            If rdHS.IndexOf("IMG src=""", 0) <> -1 Then
                rdHS.Replace("IMG src=""", "IMG src=""../")
            End If
            If rdHS.IndexOf("_Images/", 0) <> -1 Then
                rdHS.Replace("_Images/", "../_Images/")
            End If
            If rdHS.IndexOf("IMG src=""../http", 0) <> -1 Then
                rdHS.Replace("IMG src=""../http", "IMG src =""http")
            End If
            If rdHS.IndexOf("""rdTemplate/", 0) <> -1 Then
                rdHS.Replace("""rdTemplate/", """../../rdTemplate/")
            End If
            If rdHS.IndexOf("../../../", 0) <> -1 Then
                rdHS.Replace("../../../", "../../")
            End If
            'This section of code will remove the page-break tag from the appearance at the end of the datatable in the stream.
            If bDataSetHasGroupbreaks = True Then
                If rdHS.IndexOf("<TR><TD><P STYLE=""page-break-before:always""></P></TD></TR>", 0) <> -1 Then
                    ' 58 is the length of <TR><TD><P
                    ' STYLE="page-break-before:always"></P></TD></TR>; only the last such row,
                    ' found with LastIndexOf, is removed.
                    rdHS.Remove(rdHS.LastIndexOf("<TR><TD><P STYLE=""page-break-before:always""></P></TD></TR>", rdHS.Length), 58)
                End If
            End If
            ' Empty report-header marker spans are removed from the stream.
            rdHS.Replace("<SPAN id=""rdReportHeader""></SPAN>", "")
            rdHS.Replace("<SPAN id=""rdReportHeader-end""></SPAN>", "")
        Else
            ' String input gets a shorter set of rewrites. Here rdTemplate/ gains one level
            ' without the surrounding quote the stream's rule requires.
            If sHtml.IndexOf("_StyleSheets/") <> -1 Then
                sHtml = sHtml.Replace("_StyleSheets/", "../../_StyleSheets/")
            End If
            If sHtml.IndexOf("""_Themes/") <> -1 Then
                sHtml = sHtml.Replace("""_Themes/", """../../_Themes/")
            End If
            If sHtml.IndexOf("IMG src=""") <> -1 Then
                sHtml = sHtml.Replace("IMG src=""", "IMG src=""../")
            End If
            If sHtml.IndexOf("_Images/") <> -1 Then
                sHtml = sHtml.Replace("_Images/", "../_Images/")
            End If
            If sHtml.IndexOf("IMG src=""../http") <> -1 Then
                sHtml = sHtml.Replace("IMG src=""../http", "IMG src =""http")
            End If
            If sHtml.IndexOf("rdTemplate/") <> -1 Then
                sHtml = sHtml.Replace("rdTemplate/", "../rdTemplate/")
            End If
        End If

        If bIsStream = True Then
            ' The abcpdf-tag-visible style makes ABCpdf report the element through GetTagIDs and
            ' GetTagRects; the stream version also adds a transparent 1-pixel border.
            rdHS.Replace("abcpdf-tag=""""", "style=""abcpdf-tag-visible: true; border: 1px solid transparent""")
        Else
            sHtml = sHtml.Replace("abcpdf-tag=""""", "style=""abcpdf-tag-visible: true""")
        End If
        cTagRects = Nothing
        Dim xHeaderRect As New XRect()
        xChainTagRects = Nothing
        ' Holds, as text, the first page number of each appended chunk; the single-file path
        ' leaves it unfilled.
        sMultiplePages = New String(100) {}
        ' Inputs up to 5,000,000 units of length are rendered from one work file; longer ones go
        ' to the chunked path below.
        Dim iMaxSize As Integer = 5000000
        '** Start :This block of code will create the document that will be used for the part of the pdf that contains all the data **'
        Dim docPdfNorm As Doc = New Doc()
        ' docPdfNorm later receives the copy document's pages by reading them back from file, and
        ' is the source for AddImageDoc.
        docPdfNorm.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
        docPdfNorm.Rect.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
        docPdfNorm.SetInfo(0, "AddLinksToIDs", "0") 'To remove the custom starting point of TOC
        '** End:This block of code will create the document that will be used for the part of the pdf that contains all the data **'
        Dim iPdfLength As Integer = 0
        If bIsStream = True Then
            iPdfLength = rdHS.Length
        Else
            iPdfLength = sHtml.Length
        End If
        ' Single-file path: both work files hold the whole body.
        If iPdfLength <= iMaxSize Then
            If bIsStream = True Then
                ' WriteFileStream copies from the stream's current position, so the stream is
                ' rewound before the second copy; the first copy left it at the end.
                WriteFileStream(sTempHtml, rdHS.InputStream, "utf-8")
                rdHS.InputStream.Position = 0
                WriteFileStream(sTempTableHtml, rdHS.InputStream, "utf-8")
            Else
                ' The string is dropped once it is on disk, since it can reach the size threshold.
                WriteFile(sTempHtml, sHtml, "utf-8")
                WriteFile(sTempTableHtml, sHtml, "utf-8")
                sHtml = Nothing
            End If

            Try
                ' AddImageUrl renders only the first page. The other pages come from
                ' AddImageToChain, which continues a chain from the id it is given.
                If bUseMultiThreadPdfGeneration = False Then
                    xConcat.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
                    xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & nRectMrgnTop
                    iConcatId = xConcat.AddImageUrl("file:///" & sTempHtml)
                    xConcatTHTM.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
                    xConcatTHTM.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & nRectMrgnTop
                    iConcatTHTMId = xConcatTHTM.AddImageUrl("file:///" & sTempTableHtml)
                Else
                    'Multi threaded conversion
                    Dim xconcatDocs As List(Of Doc) = New List(Of Doc)()
                    ' Lists paired by index: worker 0 renders the body into xConcat, worker 1 the
                    ' copy into xConcatTHTM.
                    Dim htmlPdfCollData As List(Of String) = New List(Of String)()
                    xconcatDocs.Add(xConcat)
                    htmlPdfCollData.Add(sTempHtml)

                    xconcatDocs.Add(xConcatTHTM)
                    htmlPdfCollData.Add(sTempTableHtml)

                    Dim iWorkerCount As Integer = 2
                    Dim threadState(iWorkerCount - 1) As ProcessPdfExportWorkerState
                    ' The counter must be set before any worker is queued, since the last worker
                    ' to finish compares its decrement with zero.
                    _numerOfThreadsNotYetCompleted = iWorkerCount

                    For iWorker As Integer = 0 To iWorkerCount - 1
                        Dim xconcatDoc As Doc = xconcatDocs(iWorker)
                        Dim htmlPdfData As String = htmlPdfCollData(iWorker)

                        xconcatDoc.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
                        xconcatDoc.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & nRectMrgnTop
                        threadState(iWorker) = New ProcessPdfExportWorkerState(Nothing, 0, xconcatDoc, htmlPdfData)
                        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf ProcessPdfThreadStartWrapper), threadState(iWorker))
                    Next

                    ' Blocks the request thread until the last worker sets the event.
                    _doneEvent.WaitOne()

                    ' A failed worker's exception goes to the Catch below, which wraps it;
                    ' otherwise worker 0's id becomes the body chain id and worker 1's the copy
                    ' chain id.
                    For iWorker As Integer = 0 To threadState.Length - 1
                        If threadState(iWorker).isFailed = True Then
                            Throw threadState(iWorker).exception
                        Else
                            If Not IsNothing(threadState(iWorker).theID) Then
                                If iWorker = 0 Then
                                    iConcatId = threadState(iWorker).theID
                                Else
                                    iConcatTHTMId = threadState(iWorker).theID
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' The documents and the body work files are released before the failure is passed
                ' on. The inner exception carries the actual failure.
                xConcat.Dispose()
                xConcatTHTM.Dispose()
                docPdfNorm.Dispose()
                File.Delete(sTempHtml)
                File.Delete(sTempTableHtml)
                Throw New Exception("There was an error generating the PDF.", ex)
            End Try

            ' Only portrait pages with repeated headers lower the body top again, by the part
            ' split off the header height at measurement.
            If nExportPageWidth < nExportPageHeight Then
                If bRepeatTableHeader = True Then
                    nRectMrgnTop = nRectMrgnTop - dROTHdrHght
                End If
            End If
            iTagIdx = 0
            If bRepeatTableHeader = True Then
                ' The tag lists of the first page drive the table tracking: ids and rectangles of
                ' the elements marked visible.
                cTagRects = xConcat.HtmlOptions.GetTagRects(iConcatId)
                xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                ' When the last tag is an end marker, subSortXRects moves it up next to the tags
                ' above it on the page.
                If sTagIds(iCurrTablIndex).Length > 0 AndAlso Not IsNothing(sTagIds(iCurrTablIndex)(0)) AndAlso sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                    subSortXRects(xTagRects(iCurrTablIndex), sTagIds(iCurrTablIndex))
                End If
                Dim xReportDefinitionOuterXml As String = xmlReportDefinition.OuterXml
                ' A first tag that is an end marker, or has an empty id, means the first page
                ' starts with no table header, so repetition is dropped.
                If xReportDefinitionOuterXml.IndexOf("IncludeFrame") <> -1 And xTagRects(iCurrTablIndex).Length <> 0 AndAlso (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "") Then
                    bRepeatTableHeader = False
                End If
                xReportDefinitionOuterXml = Nothing
                If xTagRects(iCurrTablIndex).Length <> 0 AndAlso (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "") Then
                    bRepeatTableHeader = False
                End If
            End If
            If bRepeatTableHeader = True Then
                iLastTabReb = 0
                ' FilterDuplicates collapses runs of adjacent end markers in place and returns how
                ' many it removed; the tails are trimmed by that count.
                iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                If iLastTabReb <> 0 Then
                    ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                    ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                End If
                ' A leading end marker belongs to a table that already ended, so it is shifted out
                ' and the table count drops by one.
                If sTagIds(iCurrTablIndex).Length <> 0 AndAlso sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Then
                    For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                        sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                        xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                    Next
                    ' After the loop iTagIdx equals Length - 1, so the new upper bound drops the
                    ' duplicated last entry: [E, a, b] becomes [a, b, b], then [a, b].
                    ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                    ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                    iTotNumTables = iTotNumTables - 1
                End If
                ' A table starts on this page only when its first tag has a nonzero height;
                ' otherwise pages are chained below until one does.
                bRectHeightCondition = True
                If bRectHeightCondition = True Then
                    If sTagIds(iCurrTablIndex).Length <> 0 Then
                        If xTagRects(iCurrTablIndex)(0).Height = 0 Then
                            bRectHeightCondition = False
                        End If
                    Else
                        bRectHeightCondition = False
                    End If
                End If

                If bRectHeightCondition = True Then
                    ' Opens table slot 1 with start and end page set to the current page count.
                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                    bAddBorderToTable = True
                    iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                    dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Height
                    iLastTabRebY = 0
                    If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") <> -1 Then
                        iLastTabRebY = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") - 1
                    Else
                        iLastTabRebY = sTagIds(iCurrTablIndex).Length - 1
                    End If
                    ' Header height runs from the top of the first tag to the bottom of the last
                    ' tag before the end marker. Top 700 and bottom 680 give 20, and 97.5% of that
                    ' is 19.5 points.
                    dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Top - xTagRects(iCurrTablIndex)(iLastTabRebY).Bottom
                    dTableHeadHeight = 0.975 * dTableHeadHeight
                    iTotTableNums = 0
                    iTabList = New Integer(10) {}
                    iTabListPos = 1
                    ' Counts the end markers on this page to tell whether the table continues,
                    ' ends or gives way to further tables.
                    For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                        If sTagIds(iCurrTablIndex)(iTagIdx) = "rdDataTablePdfEnd" Then
                            iTotTableNums = iTotTableNums + 1
                            iTabList(iTabListPos) = iTagIdx
                        End If
                    Next
                    ' No marker: the table continues past this page, and later tags go to the next
                    ' slot.
                    If iTotTableNums = 0 Then
                        iCurrTablIndex = iCurrTablIndex + 1
                    ElseIf iTotTableNums = 1 And sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                        bAddBorderToTable = False
                        iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                        iCurrentArrrayLength = iCurrentArrrayLength + 1
                        ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                        ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                        iCurrTablIndex = iCurrTablIndex + 1
                    Else
                        iTotalNumVar = 0
                        For iTotalNumVar = 1 To iTotTableNums
                            ' When the marker is last, the table closes here and no new slot
                            ' opens.
                            If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") = sTagIds(iCurrTablIndex).Length - 1 Then
                                bAddBorderToTable = False
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                            Else
                                iLastTab = 0
                                iLastTab = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")
                                iCurrTablIndex = iCurrTablIndex + 1
                                ' Fetched again only to get an array at least as long as the
                                ' page's tag list; its entries are overwritten by the copy below
                                ' and the array is trimmed.
                                xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                                sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                                iCountOfconAr = -1
                                ' Copies the tags after the marker into the new slot, then trims
                                ' the new slot to the copied count and the old slot to the tags
                                ' before the marker.
                                For iTagIdx = iLastTab + 1 To sTagIds(iCurrTablIndex - 1).Length - 1
                                    iCountOfconAr = iCountOfconAr + 1
                                    sTagIds(iCurrTablIndex)(iCountOfconAr) = sTagIds(iCurrTablIndex - 1)(iTagIdx)
                                    xTagRects(iCurrTablIndex)(iCountOfconAr) = xTagRects(iCurrTablIndex - 1)(iTagIdx)
                                Next
                                ReDim Preserve xTagRects(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve sTagIds(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve xTagRects(iCurrTablIndex - 1)(iLastTab - 1)
                                ReDim Preserve sTagIds(iCurrTablIndex - 1)(iLastTab - 1)
                                ' The previous table ends on this page and the next one starts on
                                ' the same page.
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                bAddBorderToTable = True
                                ' The page arrays grow when the page holds more tables than were
                                ' counted.
                                If iCurrentArrrayLength >= iTableStartPages.Length Then
                                    ReDim Preserve iTableStartPages(iCurrentArrrayLength), iTableEndPages(iCurrentArrrayLength)
                                End If
                                iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") <> -1 Then
                                    iLastTabRebY = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") - 1
                                Else
                                    iLastTabRebY = sTagIds(iCurrTablIndex).Length - 1
                                End If
                                ' The new table's header height uses the same 97.5% rule.
                                dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Top - xTagRects(iCurrTablIndex)(iLastTabRebY).Bottom
                                dTableHeadHeight = 0.975 * dTableHeadHeight
                            End If
                        Next
                        ' Moves past the last filled slot.
                        iCurrTablIndex = iCurrTablIndex + 1
                    End If
                Else
                    ' The first page had no table header: pages are chained with the top lowered
                    ' by the current header height until a page shows a tagged element.
                    While (True)
                        xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                        If xConcat.Chainable(iConcatId) = False Then
                            Exit While
                        End If
                        xConcat.Page = xConcat.AddPage()
                        iConcatId = xConcat.AddImageToChain(iConcatId)
                        xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                        If xTagRects(iCurrTablIndex).Length <> 0 AndAlso xTagRects(iCurrTablIndex)(0).Height <> 0 Then
                            Exit While
                        End If
                    End While
                    ' The copy document is chained until its page count matches xConcat, or until
                    ' it cannot chain further.
                    While (True)
                        xConcatTHTM.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                        If xConcatTHTM.Chainable(iConcatTHTMId) = True Then
                            xConcatTHTM.Page = xConcatTHTM.AddPage()
                            iConcatTHTMId = xConcatTHTM.AddImageToChain(iConcatTHTMId)
                            ' Continue While jumps back so the copy chain keeps growing until the
                            ' counts match.
                            If xConcatTHTM.PageCount <> xConcat.PageCount Then
                                Continue While
                            End If
                        End If
                        Exit While
                    End While

                    ' Once a header is found, the page is handled as in the branch above:
                    ' duplicates collapsed, a leading marker shifted out, a slot opened, height
                    ' measured and markers counted.
                    sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                    iLastTabReb = 0
                    iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                    If iLastTabReb <> 0 Then
                        ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                        ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                    End If

                    'Elimination of rdDataTablePdfEnd tag
                    If xTagRects(iCurrTablIndex).Length <> 0 AndAlso sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Then
                        For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                            sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                            xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                        Next
                        ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                        ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                        iTotNumTables = iTotNumTables - 1
                    End If

                    ' Opens the next table slot at the page where its header was found.
                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                    bAddBorderToTable = True
                    iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount

                    If xTagRects(iCurrTablIndex).Length <> 0 Then
                        iLastTabRebY = 0
                        If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") <> -1 Then
                            iLastTabRebY = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") - 1
                        Else
                            iLastTabRebY = sTagIds(iCurrTablIndex).Length - 1
                        End If
                        dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Top - xTagRects(iCurrTablIndex)(iLastTabRebY).Bottom
                        dTableHeadHeight = 0.975 * dTableHeadHeight
                    End If

                    ' Same marker counting and slot splitting as on the first page.
                    iTotTableNums = 0
                    iTabList = New Integer(10) {}
                    iTabListPos = 1
                    For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                        If sTagIds(iCurrTablIndex)(iTagIdx) = "rdDataTablePdfEnd" Then
                            iTotTableNums = iTotTableNums + 1
                            iTabList(iTabListPos) = iTagIdx
                        End If
                    Next
                    If iTotTableNums = 0 Then
                        iCurrTablIndex = iCurrTablIndex + 1
                    ElseIf iTotTableNums = 1 And sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                        bAddBorderToTable = False
                        iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                        iCurrentArrrayLength = iCurrentArrrayLength + 1
                        ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                        ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                        iCurrTablIndex = iCurrTablIndex + 1
                    Else
                        iTotalNumVar = 0
                        For iTotalNumVar = 1 To iTotTableNums
                            If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") = sTagIds(iCurrTablIndex).Length - 1 Then
                                bAddBorderToTable = False
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                            Else
                                iLastTab = 0
                                iLastTab = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")
                                iCurrTablIndex = iCurrTablIndex + 1
                                xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                                sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                                iCountOfconAr = -1
                                For iTagIdx = iLastTab + 1 To sTagIds(iCurrTablIndex - 1).Length - 1
                                    iCountOfconAr = iCountOfconAr + 1
                                    sTagIds(iCurrTablIndex)(iCountOfconAr) = sTagIds(iCurrTablIndex - 1)(iTagIdx)
                                    xTagRects(iCurrTablIndex)(iCountOfconAr) = xTagRects(iCurrTablIndex - 1)(iTagIdx)
                                Next
                                ReDim Preserve xTagRects(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve sTagIds(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve xTagRects(iCurrTablIndex - 1)(iLastTab - 1)
                                ReDim Preserve sTagIds(iCurrTablIndex - 1)(iLastTab - 1)
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                bAddBorderToTable = True
                                iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iLastTabRebY = 0
                                If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") <> -1 Then
                                    iLastTabRebY = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") - 1
                                Else
                                    iLastTabRebY = sTagIds(iCurrTablIndex).Length - 1
                                End If
                                dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Top - xTagRects(iCurrTablIndex)(iLastTabRebY).Bottom
                                dTableHeadHeight = 0.975 * dTableHeadHeight
                            End If
                        Next
                        iCurrTablIndex = iCurrTablIndex + 1
                    End If
                End If
            End If
            If bRepeatTableHeader = True Then
                ' Main repetition loop: each pass adds one page to both documents and updates the
                ' table slots from the new page's tags.
                While (iCurrentArrrayLength <= iTotNumTables)
                    ' Ends when the last counted table is open and still running.
                    If iCurrentArrrayLength = iTotNumTables And bAddBorderToTable = True Then
                        Exit While
                    End If

                    While True
                        ' Continuation pages lose the header height at the top, leaving room for
                        ' the header pasted there later.
                        xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                        xConcatTHTM.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)

                        ' If the body ends before all counted tables are seen, header repetition
                        ' is dropped for the whole document.
                        If xConcat.Chainable(iConcatId) = False Then
                            bRepeatTableHeader = False
                            GoTo endOfRepLoop
                        End If

                        ' Each body page is a new page followed by AddImageToChain, which
                        ' continues the text flow from the previous id.
                        xConcat.Page = xConcat.AddPage()
                        iConcatId = xConcat.AddImageToChain(iConcatId)
                        ' The copy document gets a page only when it is behind, so both keep the
                        ' same page count.
                        If xConcatTHTM.PageCount < xConcat.PageCount Then
                            xConcatTHTM.Page = xConcatTHTM.AddPage()
                            iConcatTHTMId = xConcatTHTM.AddImageToChain(iConcatTHTMId)
                        End If
                        ' Only a page whose first tag has nonzero height changes the table slots.
                        xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                        If xTagRects(iCurrTablIndex).Length <> 0 AndAlso xTagRects(iCurrTablIndex)(0).Height <> 0 Then
                            sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)

                            ' True when every tag on the page is an end marker, meaning the page
                            ' only closes tables.
                            bTableHeadHasbeenInserted = True
                            For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                                If sTagIds(iCurrTablIndex)(iTagIdx) <> "rdDataTablePdfEnd" Then
                                    bTableHeadHasbeenInserted = False
                                    Exit For
                                End If
                            Next
                            ' A page whose only tag is an end marker closes the current table
                            ' here.
                            If sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" And xTagRects(iCurrTablIndex).Length = 1 Then
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                bAddBorderToTable = False
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                            ElseIf bTableHeadHasbeenInserted = True Then
                                ' A page of end markers alone closes the current table after its
                                ' duplicates are collapsed.
                                iLastTabReb = 0
                                iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                                If iLastTabReb <> 0 Then
                                    ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                                End If
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                bAddBorderToTable = False
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                            Else
                                ' Other pages are reordered when they end with a marker, then have
                                ' duplicates collapsed and a leading marker shifted out.
                                If sTagIds(iCurrTablIndex).Length > 0 AndAlso Not IsNothing(sTagIds(iCurrTablIndex)(0)) AndAlso sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                                    subSortXRects(xTagRects(iCurrTablIndex), sTagIds(iCurrTablIndex))
                                End If
                                iLastTabReb = 0
                                iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                                If iLastTabReb <> 0 Then
                                    ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                                End If
                                'Elimination of rdDataTablePdfEnd tag
                                If sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Then
                                    ' A leading marker closes the previous table on this page;
                                    ' after shifting it out, the remaining tags begin the next
                                    ' table.
                                    For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                                        sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                                        xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                                    Next
                                    ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                    bAddBorderToTable = False
                                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                                ElseIf sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                                    If bAddBorderToTable = True Then
                                        ' A trailing marker with a table still open closes it here
                                        ' and drops the marker.
                                        ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                        ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                                        iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                        bAddBorderToTable = False
                                        iCurrentArrrayLength = iCurrentArrrayLength + 1
                                    End If
                                End If

                                ' A new table starts on this page with a fresh header height.
                                bAddBorderToTable = True
                                iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iLastTabRebY = 0
                                If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") <> -1 Then
                                    iLastTabRebY = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") - 1
                                Else
                                    iLastTabRebY = sTagIds(iCurrTablIndex).Length - 1
                                End If
                                dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Top - xTagRects(iCurrTablIndex)(iLastTabRebY).Bottom
                                dTableHeadHeight = 0.975 * dTableHeadHeight

                                iTotTableNums = 0
                                iTabList = New Integer(10) {}
                                iTabListPos = 1
                                For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                                    If sTagIds(iCurrTablIndex)(iTagIdx) = "rdDataTablePdfEnd" Then
                                        iTotTableNums = iTotTableNums + 1
                                        iTabList(iTabListPos) = iTagIdx
                                    End If
                                Next
                                ' Same three cases as before: table continues, table ends at the
                                ' page bottom, or several tables split across the page.
                                If iTotTableNums = 0 Then
                                    iCurrTablIndex = iCurrTablIndex + 1
                                ElseIf iTotTableNums = 1 And sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                                    bAddBorderToTable = False
                                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                                    ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                                    iCurrTablIndex = iCurrTablIndex + 1
                                Else
                                    iTotalNumVar = 0
                                    For iTotalNumVar = 1 To iTotTableNums
                                        ' When the current slot is empty, the slot before it is
                                        ' used.
                                        If IsNothing(sTagIds(iCurrTablIndex)) Then
                                            iCurrTablIndex = iCurrTablIndex - 1
                                        End If
                                        If IsNothing(Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")) Then
                                            iCurrTablIndex = iCurrTablIndex - 1
                                        End If
                                        ' The last marker closes its table and moves to the next
                                        ' slot.
                                        If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") = sTagIds(iCurrTablIndex).Length - 1 Then
                                            bAddBorderToTable = False
                                            iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                            iCurrentArrrayLength = iCurrentArrrayLength + 1
                                            ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                            ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                                            iCurrTablIndex = iCurrTablIndex + 1
                                        Else
                                            iLastTab = 0
                                            iLastTab = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")
                                            iCurrTablIndex = iCurrTablIndex + 1
                                            ' Same buffer-and-copy split as on the first page.
                                            xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                                            sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                                            iCountOfconAr = -1
                                            For iTagIdx = iLastTab + 1 To sTagIds(iCurrTablIndex - 1).Length - 1
                                                iCountOfconAr = iCountOfconAr + 1
                                                sTagIds(iCurrTablIndex)(iCountOfconAr) = sTagIds(iCurrTablIndex - 1)(iTagIdx)
                                                xTagRects(iCurrTablIndex)(iCountOfconAr) = xTagRects(iCurrTablIndex - 1)(iTagIdx)
                                            Next
                                            ReDim Preserve xTagRects(iCurrTablIndex)(iCountOfconAr)
                                            ReDim Preserve sTagIds(iCurrTablIndex)(iCountOfconAr)
                                            ReDim Preserve xTagRects(iCurrTablIndex - 1)(iLastTab - 1)
                                            ReDim Preserve sTagIds(iCurrTablIndex - 1)(iLastTab - 1)
                                            iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                            iCurrentArrrayLength = iCurrentArrrayLength + 1
                                            bAddBorderToTable = True
                                            iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                            iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                            If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") <> -1 Then
                                                iLastTabRebY = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") - 1
                                            Else
                                                iLastTabRebY = sTagIds(iCurrTablIndex).Length - 1
                                            End If
                                            dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Top - xTagRects(iCurrTablIndex)(iLastTabRebY).Bottom
                                            dTableHeadHeight = 0.975 * dTableHeadHeight
                                            iCurrTablIndex = iCurrTablIndex + 1
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' Once the last counted table has a start page, no further tables are
                        ' expected and the loop ends.
                        If iTableStartPages(iTotNumTables) <> 0 Then
                            GoTo endOfRepLoop
                        End If
                    End While
                End While
endOfRepLoop:
                ' Brings the copy document up to xConcat's page count, unless its chain runs out
                ' first.
                Do
                    xConcatTHTM.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                    If xConcatTHTM.Chainable(iConcatTHTMId) = False Then
                        Exit Do
                    End If
                    If xConcatTHTM.PageCount < xConcat.PageCount Then
                        xConcatTHTM.Page = xConcatTHTM.AddPage()
                        iConcatTHTMId = xConcatTHTM.AddImageToChain(iConcatTHTMId)
                    End If
                Loop While xConcatTHTM.PageCount <> xConcat.PageCount
            End If
            ' docPdfNorm is used next only as a reader of the saved copy document.
            docPdfNorm.HtmlOptions.BrowserWidth = 0
            docPdfNorm.HtmlOptions.Engine = eHtmlEngine
            If bRepeatTableHeader = True Then
                ' The copy document goes through a file and is read into docPdfNorm, then saved
                ' again to -TableHeaderSource.pdf.
                xConcatTHTM.Save(sTableHeadPdf)
                'get the image from Pdf file and paste into file
                docPdfNorm.Read(sTableHeadPdf)
                docPdfNorm.Save(sTempFilename)
            End If
            ' Keeps the slot index inside the page arrays. Their upper bound is at least the
            ' current iTotNumTables, since that count only falls after sizing.
            If iCurrentArrrayLength > iTotNumTables Then
                iCurrentArrrayLength = iTotNumTables
            End If
            ' Chains the remaining body pages. The last table's end page moves forward on every
            ' page that has a tagged element.
            While True
                xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                If xConcat.Chainable(iConcatId) = False Then
                    Exit While
                End If
                xConcat.Page = xConcat.AddPage()
                iConcatId = xConcat.AddImageToChain(iConcatId)
                xChainTagRects = xConcat.HtmlOptions.GetTagRects(iConcatId)
                If xChainTagRects.Length <> 0 AndAlso xChainTagRects(0).Height <> 0 Then
                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                End If
            End While
        Else
            'Large html: split the html into several work files and stitch the resulting PDFs
            Dim sHtmlHeadPart As String = Nothing
            ' Chunked path: the HTML is cut at row ends into files of at most iMaxSize, each
            ' rendered to PDF and appended to xConcat.
            Dim sLastChunk As String = Nothing
            Dim sChunk As String = Nothing
            Dim sChunkFile As String = Nothing
            Dim iHeadLen As Integer = 0
            Dim iTotalLength As Integer = 0
            Dim iChunkStart As Integer = 0
            Dim iChunkCount As Integer = 0
            ' Room for 501 chunk file names; trimmed to the number written.
            Dim sChunkFiles() As String = New String(500) {}
            ' Records whether the cut came after a row-end marker, which changes how the next
            ' start is moved.
            Dim bRowEndCut As Boolean = False
            ' Marks the document as stitched, which changes where pasted headers stop and skips
            ' pasting on chunk start pages.
            bIsPDFStitched = True
            If bIsStream = True Then
                ' Every chunk after the first opens with the head part up to "<BODY".
                sHtmlHeadPart = rdHS.SubString(0, rdHS.IndexOf("<BODY", 0))
                ' For plain tables, the opening table tag and anything up to the first "<COL " are
                ' kept, so each later chunk reopens the table before its rows.
                If rdHS.IndexOf("<COL ", 0) <> -1 AndAlso rdHS.IndexOf("CLASS=""rdDgOlapTable""", 0) = -1 Then
                    Dim iTableTagStart As Integer = rdHS.LastIndexOf("<TABLE", rdHS.IndexOf("<COL ", 0))
                    iHeadLen = rdHS.IndexOf("<COL ", 0) - iTableTagStart
                    sHtmlHeadPart = sHtmlHeadPart & "<BODY><DIV>" & rdHS.SubString(iTableTagStart, iHeadLen)
                ElseIf rdHS.IndexOf("CLASS=""rdDgOlapTable""", 0) <> -1 Then
                    ' For OLAP grids the kept part runs from the rows-grid table tag through
                    ' "<TableRows>", whose 11 characters are added.
                    Dim iTableRowsEnd As Integer = rdHS.IndexOf("<TableRows>", rdHS.IndexOf("CLASS=""rdDgOlapTable""", 0)) + 11
                    Dim iOlapTableStart As Integer = rdHS.LastIndexOf("<TABLE cellspacing=""0"" CLASS=""rdDg"" id=""rowsOlapGrid"">", iTableRowsEnd)
                    iHeadLen = iTableRowsEnd - iOlapTableStart
                    sHtmlHeadPart = sHtmlHeadPart & "<BODY><DIV>" & rdHS.SubString(iOlapTableStart, iHeadLen)
                End If
                iTotalLength = rdHS.Length
                ' Cuts chunks while the part from iChunkStart still exceeds iMaxSize; the
                ' remainder becomes the last chunk.
                While iChunkStart + iMaxSize < rdHS.Length
                    If iChunkStart = 0 Then
                        sChunk = rdHS.SubString(iChunkStart, iMaxSize)
                        ' Preferred cut: just before a row end followed by a forced page break, so
                        ' the break opens the next chunk.
                        If sChunk.LastIndexOf("<rdRowEnd /><TR STYLE=""page-break-before:always"" />") <> -1 Then
                            iCutPos = sChunk.LastIndexOf("<rdRowEnd /><TR STYLE=""page-break-before:always"" />")
                        ElseIf sChunk.LastIndexOf("<rdRowEnd />") <> -1 Then
                            ' Next choice: just after the last row end; 12 is the length of
                            ' "<rdRowEnd />".
                            iCutPos = sChunk.LastIndexOf("<rdRowEnd />") + 12
                            bRowEndCut = True
                        ElseIf sChunk.LastIndexOf("<P STYLE=""page-break-after:always""") <> -1 Then
                            ' Last choice: just before a page-break-after paragraph.
                            iCutPos = sChunk.LastIndexOf("<P STYLE=""page-break-after:always""")
                        End If
                        sChunk = sChunk.Substring(0, iCutPos)
                        ' The chunk is closed so the renderer sees complete table, div, body and
                        ' html elements.
                        sChunk &= "</TABLE></DIV></BODY></HTML>"
                        ' The first chunk starts with the byte order mark that ReplaceStrings wrote
                        ' (3 bytes, 1 character), so its offsets are 2 short of the stream's byte
                        ' offsets: both steps land on the start of the cut marker.
                        If bRowEndCut = True Then
                            iChunkStart = iChunkStart + (iCutPos - 10)
                        Else
                            iChunkStart = iChunkStart + (iCutPos + 2)
                        End If
                        ' Cleared so the flag describes only the next cut.
                        bRowEndCut = False
                        ' Chunk files are named from the literal ".pdf": R.pdf gives R-Work0.htm,
                        ' R-Work1.htm and so on.
                        sChunkFile = sPdfFilename.Replace(".pdf", "-Work" & iChunkCount & ".htm")
                        WriteFile(sChunkFile, sChunk, "utf-8")
                        sChunkFiles(iChunkCount) = sChunkFile
                        iChunkCount = iChunkCount + 1
                        sChunk = Nothing
                    Else
                        ' Each later chunk starts just past the first row end at or after
                        ' iChunkStart; 12 skips "<rdRowEnd />".
                        iChunkStart = rdHS.IndexOf("<rdRowEnd", iChunkStart) + 12
                        sChunk = rdHS.SubString(iChunkStart, iMaxSize)
                        ' 51 is the length of <rdRowEnd /><TR STYLE="page-break-before:always" />;
                        ' when the chunk starts with it, both the text and the start position skip
                        ' it.
                        If sChunk.StartsWith("<rdRowEnd /><TR STYLE=""page-break-before:always"" />") Then
                            sChunk = sChunk.Substring(51)
                            iChunkStart = iChunkStart + 51
                        End If
                        ' A leading page-break-after paragraph is skipped through its "</P>", 4
                        ' characters.
                        If sChunk.StartsWith("<P STYLE=""page-break-after:always""") Then
                            iChunkStart = iChunkStart + (sChunk.IndexOf("</P>") + 4)
                            sChunk = sChunk.Substring(sChunk.IndexOf("</P>") + 4)
                        End If
                        If sChunk.LastIndexOf("<rdRowEnd /><TR STYLE=""page-break-before:always"" />") <> -1 Then
                            iCutPos = sChunk.LastIndexOf("<rdRowEnd /><TR STYLE=""page-break-before:always"" />")
                        ElseIf sChunk.LastIndexOf("<rdRowEnd />") <> -1 Then
                            iCutPos = sChunk.LastIndexOf("<rdRowEnd />") + 12
                            bRowEndCut = True
                        End If
                        ' Later chunks are cut the same way, but without the paragraph fallback.
                        sChunk = sChunk.Substring(0, iCutPos)
                        ' The head part and the repeated table head are put in front, so each
                        ' chunk renders as a table with its header row.
                        sChunk = sHtmlHeadPart & sRepeatTableHead & sChunk
                        sChunk &= "</TABLE></DIV></BODY></HTML>"
                        If bRowEndCut = True Then
                            ' After a cut past a row end, stepping back 12 puts the start on that
                            ' marker, so the next IndexOf finds it and skips its 12 characters.
                            iChunkStart = iChunkStart + (iCutPos - 12)
                        Else
                            iChunkStart = iChunkStart + iCutPos
                        End If
                        bRowEndCut = False
                        sChunkFile = sPdfFilename.Replace(".pdf", "-Work" & iChunkCount & ".htm")
                        WriteFile(sChunkFile, sChunk, "utf-8")
                        sChunkFiles(iChunkCount) = sChunkFile
                        iChunkCount = iChunkCount + 1
                        sChunk = Nothing
                    End If
                End While
                ' The last chunk starts past the next row end.
                iChunkStart = rdHS.IndexOf("<rdRowEnd", iChunkStart) + 12
                ' Its length is the remaining text, rdHS.Length - iChunkStart.
                sLastChunk = rdHS.SubString(iChunkStart, rdHS.Length - (iChunkStart + 1) + 1)
                If sLastChunk.StartsWith("<rdRowEnd /><TR STYLE=""page-break-before:always"" />") Then
                    sLastChunk = sLastChunk.Substring(51)
                ElseIf sLastChunk.StartsWith("<P STYLE=""page-break-after:always""") Then
                    sLastChunk = sLastChunk.Substring(sLastChunk.IndexOf("</P>") + 4)
                    iChunkStart = iChunkStart + (sLastChunk.IndexOf("</P>") + 4)
                End If
            Else
                ' String input keeps the head part plus the text from the main body div up to the
                ' first "<COL ".
                sHtmlHeadPart = sHtml.Substring(0, sHtml.IndexOf("<BODY"))
                iHeadLen = sHtml.IndexOf("<COL ") - sHtml.IndexOf("<div id=""rdMainBody""")
                sHtmlHeadPart &= sHtml.Substring(sHtml.IndexOf("<div id=""rdMainBody"""), iHeadLen)
                iTotalLength = sHtml.Length
                While iChunkStart + iMaxSize < sHtml.Length
                    If iChunkStart = 0 Then
                        sChunk = sHtml.Substring(iChunkStart, iMaxSize)
                        ' Cuts before the last row end; the next chunk starts with that marker.
                        iCutPos = sChunk.LastIndexOf("<rdRowEnd />")
                        sChunk = sChunk.Substring(0, iCutPos)
                        sChunk &= "</TABLE></BODY></HTML>"
                        iChunkStart = iChunkStart + iCutPos
                        sChunkFile = sPdfFilename.Replace(".pdf", "-Work" & iChunkCount & ".htm")
                        WriteFile(sChunkFile, sChunk, "utf-8")
                        sChunkFiles(iChunkCount) = sChunkFile
                        iChunkCount = iChunkCount + 1
                        sChunk = Nothing
                    Else
                        sChunk = sHtml.Substring(iChunkStart, iMaxSize)
                        iCutPos = sChunk.LastIndexOf("<rdRowEnd />")
                        sChunk = sChunk.Substring(0, iCutPos)
                        sChunk = sHtmlHeadPart & sRepeatTableHead & sChunk
                        sChunk &= "</TABLE></BODY></HTML>"
                        iChunkStart = iChunkStart + iCutPos
                        sChunkFile = sPdfFilename.Replace(".pdf", "-Work" & iChunkCount & ".htm")
                        WriteFile(sChunkFile, sChunk, "utf-8")
                        sChunkFiles(iChunkCount) = sChunkFile
                        iChunkCount = iChunkCount + 1
                        sChunk = Nothing
                    End If
                End While
                sLastChunk = sHtml.Substring(iChunkStart, sHtml.Length - (iChunkStart + 1) + 1)
            End If
            ' The last chunk gets the same prefix as the middle ones.
            sLastChunk = sHtmlHeadPart & sRepeatTableHead & sLastChunk
            sChunkFile = sPdfFilename.Replace(".pdf", "-Work" & iChunkCount & ".htm")
            WriteFile(sChunkFile, sLastChunk, "utf-8")
            sChunkFiles(iChunkCount) = sChunkFile
            ' Trims the list to iChunkCount + 1 names, from chunk 0 to the last.
            ReDim Preserve sChunkFiles(iChunkCount)
            ' Only chunk 0 is rendered into both documents; the other chunks are appended to
            ' xConcat alone, so the copy document covers the first chunk's pages.
            If bUseMultiThreadPdfGeneration = False Then
                xConcat.SaveOptions.Linearize = False
                xConcatTHTM.SaveOptions.Linearize = False
                iConcatId = xConcat.AddImageUrl("file:///" & sChunkFiles(0))
                iConcatTHTMId = xConcatTHTM.AddImageUrl("file:///" & sChunkFiles(0))
            Else
                ' Same two-worker rendering as in the single-file path, with chunk 0 given to both
                ' workers.
                Dim xconcatDocs As List(Of Doc) = New List(Of Doc)()
                Dim htmlPdfCollData As List(Of String) = New List(Of String)()
                xconcatDocs.Add(xConcat)
                htmlPdfCollData.Add(sChunkFiles(0))
                xconcatDocs.Add(xConcatTHTM)
                htmlPdfCollData.Add(sChunkFiles(0))
                Dim iWorkerCount As Integer = 2
                Dim threadState(iWorkerCount - 1) As ProcessPdfExportWorkerState
                _numerOfThreadsNotYetCompleted = iWorkerCount
                For iWorker As Integer = 0 To iWorkerCount - 1
                    Dim xconcatDoc As Doc = xconcatDocs(iWorker)
                    Dim htmlPdfData As String = htmlPdfCollData(iWorker)
                    xconcatDoc.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
                    xconcatDoc.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & nRectMrgnTop
                    xconcatDoc.SaveOptions.Linearize = False
                    threadState(iWorker) = New ProcessPdfExportWorkerState(Nothing, 0, xconcatDoc, htmlPdfData)
                    Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf ProcessPdfThreadStartWrapper), threadState(iWorker))
                Next
                _doneEvent.WaitOne()
                For iWorker As Integer = 0 To threadState.Length - 1
                    If threadState(iWorker).isFailed = True Then
                        ' A failed worker's exception is wrapped at once; this path has no Catch
                        ' that releases documents or files.
                        Throw New Exception("There was an error generating the PDF.", threadState(iWorker).exception)
                    ElseIf Not IsNothing(threadState(iWorker).theID) Then
                        If iWorker = 0 Then
                            iConcatId = threadState(iWorker).theID
                        Else
                            iConcatTHTMId = threadState(iWorker).theID
                        End If
                    End If
                Next
            End If
            ' The first page of chunk 0 goes through the same header checks as the single-file
            ' path.
            If bRepeatTableHeader = True Then
                xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                Dim sXReportDefOuterXml As String = xmlReportDefinition.OuterXml
                If sXReportDefOuterXml.IndexOf("IncludeFrame") <> -1 And xTagRects(iCurrTablIndex).Length <> 0 AndAlso (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "") Then
                    bRepeatTableHeader = False
                End If
                sXReportDefOuterXml = Nothing
                If xTagRects(iCurrTablIndex).Length <> 0 AndAlso (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "") Then
                    bRepeatTableHeader = False
                End If
            End If
            ' The same table tracking follows, with two differences. Removed duplicates also lower
            ' the table count, and leading tags with the ids colColName-TH or colColVisible-TH are
            ' skipped.
            If bRepeatTableHeader = True Then
                bRectHeightCondition = True
                If sTagIds(iCurrTablIndex).Length <> 0 Then
                    If xTagRects(iCurrTablIndex)(0).Height = 0 Then
                        bRectHeightCondition = False
                    End If
                Else
                    bRectHeightCondition = False
                End If
                If bRectHeightCondition = True Then
                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                    bAddBorderToTable = True
                    iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                    sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                    ' Overwritten a few steps later by the 97.5% height from the first tag's top
                    ' to the last header tag's bottom.
                    dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Height
                    iLastTabRebY = 0
                    If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") <> -1 Then
                        iLastTabRebY = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") - 1
                    Else
                        iLastTabRebY = sTagIds(iCurrTablIndex).Length - 1
                    End If
                    dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Top - xTagRects(iCurrTablIndex)(iLastTabRebY).Bottom
                    dTableHeadHeight = 0.975 * dTableHeadHeight
                    iLastTabReb = 0
                    iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                    If iLastTabReb <> 0 Then
                        ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                        ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                        ' Unlike the single-file path, every removed duplicate marker also lowers
                        ' the table count.
                        iTotNumTables = iTotNumTables - iLastTabReb
                    End If
                    If sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Then
                        For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                            sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                            xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                        Next
                        ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                        ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                        iTotNumTables = iTotNumTables - 1
                    End If
                    ' Shifts leading tags out one by one while the first is an end marker or one
                    ' of the two column-list header ids, so the header starts at real table
                    ' content.
                    If xTagRects(iCurrTablIndex)(0).Height <> 0 AndAlso (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "colColName-TH" Or sTagIds(iCurrTablIndex)(0) = "colColVisible-TH") Then
                        While (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "colColName-TH" Or sTagIds(iCurrTablIndex)(0) = "colColVisible-TH")
                            For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                                sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                                xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                            Next
                            ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                            ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                        End While
                    End If
                    iTotTableNums = 0
                    iTabList = New Integer(10) {}
                    iTabListPos = 1
                    For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                        If sTagIds(iCurrTablIndex)(iTagIdx) = "rdDataTablePdfEnd" Then
                            iTotTableNums = iTotTableNums + 1
                            iTabList(iTabListPos) = iTagIdx
                        End If
                    Next
                    ' Same three cases as in the single-file path. When a table splits here, the
                    ' new header height is just the first tag's height.
                    If iTotTableNums = 0 Then
                        iCurrTablIndex = iCurrTablIndex + 1
                    ElseIf iTotTableNums = 1 And sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                        bAddBorderToTable = False
                        iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                        iCurrentArrrayLength = iCurrentArrrayLength + 1
                        ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                        ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                        iCurrTablIndex = iCurrTablIndex + 1
                    Else
                        iTotalNumVar = 0
                        For iTotalNumVar = 1 To iTotTableNums
                            If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") = sTagIds(iCurrTablIndex).Length - 1 Then
                                bAddBorderToTable = False
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                            Else
                                iLastTab = 0
                                iLastTab = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")
                                iCurrTablIndex = iCurrTablIndex + 1
                                xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                                sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                                iCountOfconAr = -1
                                For iTagIdx = iLastTab + 1 To sTagIds(iCurrTablIndex - 1).Length - 1
                                    iCountOfconAr = iCountOfconAr + 1
                                    sTagIds(iCurrTablIndex)(iCountOfconAr) = sTagIds(iCurrTablIndex - 1)(iTagIdx)
                                    xTagRects(iCurrTablIndex)(iCountOfconAr) = xTagRects(iCurrTablIndex - 1)(iTagIdx)
                                Next
                                ReDim Preserve xTagRects(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve sTagIds(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve xTagRects(iCurrTablIndex - 1)(iLastTab - 1)
                                ReDim Preserve sTagIds(iCurrTablIndex - 1)(iLastTab - 1)
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                bAddBorderToTable = True
                                iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Height
                            End If
                        Next
                        iCurrTablIndex = iCurrTablIndex + 1
                    End If
                Else
                    ' No header on chunk 0's first page: chain pages until one shows a tagged
                    ' element, then bring the copy document level.
                    While True
                        xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                        If xConcat.Chainable(iConcatId) = False Then
                            Exit While
                        End If
                        xConcat.Page = xConcat.AddPage()
                        iConcatId = xConcat.AddImageToChain(iConcatId)
                        xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                        If xTagRects(iCurrTablIndex).Length <> 0 AndAlso xTagRects(iCurrTablIndex)(0).Height <> 0 Then
                            Exit While
                        End If
                    End While
                    While True
                        xConcatTHTM.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                        If xConcatTHTM.Chainable(iConcatTHTMId) = True Then
                            xConcatTHTM.Page = xConcatTHTM.AddPage()
                            iConcatTHTMId = xConcatTHTM.AddImageToChain(iConcatTHTMId)
                            If xConcatTHTM.PageCount <> xConcat.PageCount Then
                                Continue While
                            End If
                        End If
                        Exit While
                    End While
                    ' A table slot opens at the page where the header was found.
                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                    bAddBorderToTable = True
                    iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                    sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                    iLastTabReb = 0
                    iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                    If iLastTabReb <> 0 Then
                        ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                        ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                        ' Removed duplicates also lower the table count on this path.
                        iTotNumTables = iTotNumTables - iLastTabReb
                    End If
                    If sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Then
                        For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                            sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                            xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                        Next
                        ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                        ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                        iTotNumTables = iTotNumTables - 1
                    End If
                    ' The same skipping of leading marker and column-list ids as above.
                    If xTagRects(iCurrTablIndex).Length <> 0 AndAlso xTagRects(iCurrTablIndex)(0).Height <> 0 AndAlso (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "colColName-TH" Or sTagIds(iCurrTablIndex)(0) = "colColVisible-TH") Then
                        While (sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Or sTagIds(iCurrTablIndex)(0) = "colColName-TH" Or sTagIds(iCurrTablIndex)(0) = "colColVisible-TH")
                            For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                                sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                                xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                            Next
                            ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                            ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                        End While
                    End If
                    If xTagRects(iCurrTablIndex).Length <> 0 Then
                        ' Here the header height is taken as the first tag's own height.
                        dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Height
                    End If
                    iTotTableNums = 0
                    iTabList = New Integer(10) {}
                    iTabListPos = 1
                    For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                        If sTagIds(iCurrTablIndex)(iTagIdx) = "rdDataTablePdfEnd" Then
                            iTotTableNums = iTotTableNums + 1
                            iTabList(iTabListPos) = iTagIdx
                        End If
                    Next
                    ' Same marker counting and splitting as on the first page.
                    If iTotTableNums = 0 Then
                        iCurrTablIndex = iCurrTablIndex + 1
                    ElseIf iTotTableNums = 1 And sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                        bAddBorderToTable = False
                        iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                        iCurrentArrrayLength = iCurrentArrrayLength + 1
                        ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                        ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                        iCurrTablIndex = iCurrTablIndex + 1
                    Else
                        iTotalNumVar = 0
                        For iTotalNumVar = 1 To iTotTableNums
                            ' When the current slot is empty, the slot before it is used, as in
                            ' the single-file loop.
                            If IsNothing(sTagIds(iCurrTablIndex)) Then
                                iCurrTablIndex = iCurrTablIndex - 1
                            End If
                            If IsNothing(Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")) Then
                                iCurrTablIndex = iCurrTablIndex - 1
                            End If
                            If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") = sTagIds(iCurrTablIndex).Length - 1 Then
                                bAddBorderToTable = False
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                            Else
                                iLastTab = 0
                                iLastTab = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")
                                iCurrTablIndex = iCurrTablIndex + 1
                                xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                                sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                                iCountOfconAr = -1
                                For iTagIdx = iLastTab + 1 To sTagIds(iCurrTablIndex - 1).Length - 1
                                    iCountOfconAr = iCountOfconAr + 1
                                    sTagIds(iCurrTablIndex)(iCountOfconAr) = sTagIds(iCurrTablIndex - 1)(iTagIdx)
                                    xTagRects(iCurrTablIndex)(iCountOfconAr) = xTagRects(iCurrTablIndex - 1)(iTagIdx)
                                Next
                                ReDim Preserve xTagRects(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve sTagIds(iCurrTablIndex)(iCountOfconAr)
                                ReDim Preserve xTagRects(iCurrTablIndex - 1)(iLastTab - 1)
                                ReDim Preserve sTagIds(iCurrTablIndex - 1)(iLastTab - 1)
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                                bAddBorderToTable = True
                                iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Height
                                ' On this path the slot index also advances after each split.
                                iCurrTablIndex = iCurrTablIndex + 1
                            End If
                        Next
                        iCurrTablIndex = iCurrTablIndex + 1
                    End If
                End If
                ' Main repetition loop over chunk 0's pages, working like the single-file loop;
                ' duplicate removal lowers the table count.
                While iCurrentArrrayLength <= iTotNumTables
                    If iCurrentArrrayLength = iTotNumTables And bAddBorderToTable = True Then
                        Exit While
                    End If
                    While True
                        xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                        ' Running out of chunk 0 before all counted tables are seen drops header
                        ' repetition.
                        If xConcat.Chainable(iConcatId) = False Then
                            bRepeatTableHeader = False
                            GoTo endOfStitchLoop
                        End If
                        xConcat.Page = xConcat.AddPage()
                        iConcatId = xConcat.AddImageToChain(iConcatId)
                        xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                        If xTagRects(iCurrTablIndex).Length <> 0 AndAlso xTagRects(iCurrTablIndex)(0).Height <> 0 Then
                            sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                            ' True when the page carries only end markers.
                            bTableHeadHasbeenInserted = True
                            For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                                If sTagIds(iCurrTablIndex)(iTagIdx) <> "rdDataTablePdfEnd" Then
                                    bTableHeadHasbeenInserted = False
                                    Exit For
                                End If
                            Next
                            ' A page whose only tag is a marker closes the current table here.
                            If sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" And xTagRects(iCurrTablIndex).Length = 1 Then
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                bAddBorderToTable = False
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                            ElseIf bTableHeadHasbeenInserted = True Then
                                ' A page of markers alone closes the table after its duplicates
                                ' are collapsed.
                                iLastTabReb = 0
                                iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                                If iLastTabReb <> 0 Then
                                    ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                                    iTotNumTables = iTotNumTables - iLastTabReb
                                End If
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                bAddBorderToTable = False
                                iCurrentArrrayLength = iCurrentArrrayLength + 1
                            Else
                                ' Other pages: duplicates collapsed, a leading marker closes the
                                ' previous table, and a new table starts here.
                                iLastTabReb = 0
                                iLastTabReb = FilterDuplicates(sTagIds(iCurrTablIndex), xTagRects(iCurrTablIndex))
                                If iLastTabReb <> 0 Then
                                    ReDim Preserve sTagIds(iCurrTablIndex)(UBound(sTagIds(iCurrTablIndex)) - iLastTabReb)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(UBound(xTagRects(iCurrTablIndex)) - iLastTabReb)
                                    iTotNumTables = iTotNumTables - iLastTabReb
                                End If
                                If sTagIds(iCurrTablIndex)(0) = "rdDataTablePdfEnd" Then
                                    For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 2
                                        sTagIds(iCurrTablIndex)(iTagIdx) = sTagIds(iCurrTablIndex)(iTagIdx + 1)
                                        xTagRects(iCurrTablIndex)(iTagIdx) = xTagRects(iCurrTablIndex)(iTagIdx + 1)
                                    Next
                                    ReDim Preserve sTagIds(iCurrTablIndex)(iTagIdx - 1)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(iTagIdx - 1)
                                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                    bAddBorderToTable = False
                                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                                End If
                                bAddBorderToTable = True
                                iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                ' The new table's header height is the first tag's height.
                                dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Height
                                iTotTableNums = 0
                                iTabList = New Integer(10) {}
                                iTabListPos = 1
                                For iTagIdx = 0 To sTagIds(iCurrTablIndex).Length - 1
                                    If sTagIds(iCurrTablIndex)(iTagIdx) = "rdDataTablePdfEnd" Then
                                        iTotTableNums = iTotTableNums + 1
                                        iTabList(iTabListPos) = iTagIdx
                                    End If
                                Next
                                If iTotTableNums = 0 Then
                                    iCurrTablIndex = iCurrTablIndex + 1
                                ElseIf iTotTableNums = 1 And sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 1) = "rdDataTablePdfEnd" Then
                                    bAddBorderToTable = False
                                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                    iCurrentArrrayLength = iCurrentArrrayLength + 1
                                    ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                    ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                                    iCurrTablIndex = iCurrTablIndex + 1
                                Else
                                    iTotalNumVar = 0
                                    For iTotalNumVar = 1 To iTotTableNums
                                        If Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd") = sTagIds(iCurrTablIndex).Length - 1 Then
                                            bAddBorderToTable = False
                                            iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                            iCurrentArrrayLength = iCurrentArrrayLength + 1
                                            ReDim Preserve sTagIds(iCurrTablIndex)(sTagIds(iCurrTablIndex).Length - 2)
                                            ReDim Preserve xTagRects(iCurrTablIndex)(xTagRects(iCurrTablIndex).Length - 2)
                                            iCurrTablIndex = iCurrTablIndex + 1
                                        Else
                                            iLastTab = 0
                                            iLastTab = Array.IndexOf(Of String)(sTagIds(iCurrTablIndex), "rdDataTablePdfEnd")
                                            iCurrTablIndex = iCurrTablIndex + 1
                                            xTagRects(iCurrTablIndex) = xConcat.HtmlOptions.GetTagRects(iConcatId)
                                            sTagIds(iCurrTablIndex) = xConcat.HtmlOptions.GetTagIDs(iConcatId)
                                            iCountOfconAr = -1
                                            For iTagIdx = iLastTab + 1 To sTagIds(iCurrTablIndex - 1).Length - 1
                                                iCountOfconAr = iCountOfconAr + 1
                                                sTagIds(iCurrTablIndex)(iCountOfconAr) = sTagIds(iCurrTablIndex - 1)(iTagIdx)
                                                xTagRects(iCurrTablIndex)(iCountOfconAr) = xTagRects(iCurrTablIndex - 1)(iTagIdx)
                                            Next
                                            ReDim Preserve xTagRects(iCurrTablIndex)(iCountOfconAr)
                                            ReDim Preserve sTagIds(iCurrTablIndex)(iCountOfconAr)
                                            ReDim Preserve xTagRects(iCurrTablIndex - 1)(iLastTab - 1)
                                            ReDim Preserve sTagIds(iCurrTablIndex - 1)(iLastTab - 1)
                                            iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                            iCurrentArrrayLength = iCurrentArrrayLength + 1
                                            bAddBorderToTable = True
                                            iTableStartPages(iCurrentArrrayLength) = xConcat.PageCount
                                            iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                                            dTableHeadHeight = xTagRects(iCurrTablIndex)(0).Height
                                        End If
                                    Next
                                End If
                            End If
                        End If
                        ' Stops once the last counted table has a start page.
                        If iTableStartPages(iTotNumTables) <> 0 Then
                            GoTo endOfStitchLoop
                        End If
                    End While
                End While
endOfStitchLoop:
                Do
                    ' The copy chain uses the body's current rectangle while it catches up to
                    ' xConcat's page count.
                    xConcatTHTM.Rect.String = xConcat.Rect.String
                    If xConcatTHTM.Chainable(iConcatTHTMId) = False Then
                        Exit Do
                    End If
                    If xConcatTHTM.PageCount < xConcat.PageCount Then
                        xConcatTHTM.Page = xConcatTHTM.AddPage()
                        iConcatTHTMId = xConcatTHTM.AddImageToChain(iConcatTHTMId)
                    End If
                Loop While xConcatTHTM.PageCount <> xConcat.PageCount
            End If
            ' As in the single-file path, the copy document reaches docPdfNorm through files.
            If bRepeatTableHeader = True Then
                xConcatTHTM.Save(sTableHeadPdf)
                docPdfNorm.Read(sTableHeadPdf)
                docPdfNorm.Save(sTempFilename)
            End If
            ' Keeps the slot index within the page arrays before the remaining pages are chained.
            If iCurrentArrrayLength > iTotNumTables Then
                iCurrentArrrayLength = iTotNumTables
            End If
            ' Chains the rest of chunk 0; the current table's end page follows each page that has
            ' a tagged element.
            While True
                xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                If xConcat.Chainable(iConcatId) = False Then
                    Exit While
                End If
                xConcat.Page = xConcat.AddPage()
                iConcatId = xConcat.AddImageToChain(iConcatId)
                xChainTagRects = xConcat.HtmlOptions.GetTagRects(iConcatId)
                If xChainTagRects.Length <> 0 AndAlso xChainTagRects(0).Height <> 0 Then
                    iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount
                End If
            End While
            ' The first appended chunk will start on the page after chunk 0's last page.
            sMultiplePages(0) = CStr(xConcat.PageCount + 1)
            ' One scratch document renders every later chunk. It is cleared after each append, and
            ' its options are set again at the top of each pass.
            Dim xChunkDoc As Doc = New Doc()
            xConcat.SetInfo(0, "License", "YOUR-ABCPDF-LICENSE-KEY")
            xChunkDoc.HtmlOptions.AddTags = True
            xChunkDoc.HtmlOptions.Timeout = 1200000
            xChunkDoc.HtmlOptions.AddLinks = True
            xChunkDoc.HtmlOptions.Engine = eHtmlEngine
            xChunkDoc.SetInfo(0, "AddLinksToIDs", "0")
            xChunkDoc.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
            ' Later chunks use the body rectangle lowered by the header height, leaving room for a
            ' header at the top of each page.
            xChunkDoc.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
            Dim iChunkId As Integer
            ' Chunks 1 to iChunkCount; chunk 0 is already in xConcat.
            For iChunkIdx As Integer = 1 To iChunkCount
                xChunkDoc.HtmlOptions.AddTags = True
                xChunkDoc.HtmlOptions.Timeout = 1200000
                xChunkDoc.HtmlOptions.AddLinks = True
                xChunkDoc.HtmlOptions.Engine = eHtmlEngine
                xChunkDoc.SetInfo(0, "AddLinksToIDs", "0")
                xChunkDoc.HtmlOptions.Timeout = 1200000
                xChunkDoc.HtmlOptions.BrowserWidth = 0
                xChunkDoc.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
                xChunkDoc.Rect.String = nRectMrgnLeft & " " & nRectMrgnBottom & " " & nRectMrgnRigt & " " & (nRectMrgnTop - dTableHeadHeight)
                ' Renders the first page of the chunk, then chains the rest below.
                iChunkId = xChunkDoc.AddImageUrl("file:///" & sChunkFiles(iChunkIdx))
                While True
                    If xChunkDoc.Chainable(iChunkId) = False Then
                        Exit While
                    End If
                    xChunkDoc.Page = xChunkDoc.AddPage()
                    iChunkId = xChunkDoc.AddImageToChain(iChunkId)
                    xChainTagRects = xChunkDoc.HtmlOptions.GetTagRects(iChunkId)
                    If xChainTagRects.Length <> 0 AndAlso xChainTagRects(0).Height <> 0 Then
                        ' The end page is given as its final number: pages already in xConcat plus
                        ' the chunk's pages so far.
                        iTableEndPages(iCurrentArrrayLength) = xConcat.PageCount + xChunkDoc.PageCount
                    End If
                End While
                ' Appends the chunk's pages to xConcat, then clears the scratch document for the
                ' next chunk.
                xConcat.Append(xChunkDoc)
                xChunkDoc.Clear()
                ' Records where the next chunk will begin.
                sMultiplePages(iChunkIdx) = CStr(xConcat.PageCount + 1)
            Next
            ' Deletes every chunk file, chunk 0 included.
            For iTagIdx = 0 To iChunkCount
                File.Delete(sChunkFiles(iTagIdx))
            Next
            ' Drops the last entry, which points past the final page.
            ReDim Preserve sMultiplePages(iChunkCount - 1)
        End If

        ' iPrintPgCount is the final page count, used for page-count tokens and for the header and
        ' footer loops.
        iPrintPgCount = 0
        iPrintPgCount = xConcat.PageCount
        bHeaderHasPageFunctions = False
        bFooterHasPageFunctions = False
        If IsNothing(xmlPrintablePaging) = False Then
            If bDrawHeader = True Then
                ' Removes text from the first "<SCRIPT" up to the start of the last "</SCRIPT>",
                ' keeping that closing tag. The header HTML must contain at least one script
                ' block, or Remove gets a negative start.
                Dim iFindHtmEl As Integer = sHeadHtml.IndexOf("<SCRIPT")
                Dim iFindHtmElEnd As Integer = sHeadHtml.LastIndexOf("</SCRIPT>")
                sHeadHtml = sHeadHtml.Remove(iFindHtmEl, iFindHtmElEnd - iFindHtmEl)
                xConcat.HtmlOptions.Engine = eHtmlEngine
                ' Header rectangle: the band between the lowered body top and the top margin.
                xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnTop & " " & nRectMrgnRigt & " " & nRectHeadTop

                Dim sPageHeaderXml As String = Nothing
                If IsNothing(xmlPrintablePaging) = False Then
                    Dim xmlPghead As XmlElement = xmlPrintablePaging.SelectSingleNode("PageHeader")
                    If IsNothing(xmlPghead) = False Then
                        sPageHeaderXml = xmlPghead.OuterXml
                        ' Records whether the PageHeader definition uses page functions; the
                        ' string search covers its whole outer XML.
                        If sPageHeaderXml.IndexOf("@Function.PageNumber~") <> -1 Or sPageHeaderXml.IndexOf("@Function.PageCount~") <> -1 Then
                            bHeaderHasPageFunctions = True
                        End If
                    End If
                End If
                Dim sHeadHtmlNxtPg As String = Nothing
                Dim bIsIndex As Boolean = False
                Dim bIsCount As Boolean = False
                Dim sCrctTmlHead As String = Nothing
                ' Page tokens in the header decide whether each page needs its own header file.
                If sHeadHtml.IndexOf("rdPrintablePageNr") <> -1 Then
                    bIsIndex = True
                End If
                If sHeadHtml.IndexOf("rdPrintablePageCount") <> -1 Then
                    bIsCount = True
                End If
                Dim sHeadPageCountFile As String = Nothing
                If (bIsCount Or bIsIndex) Then
                    ' The page number becomes the placeholder rdPPN! and the count is filled in at
                    ' once. With 12 pages, every rdPrintablePageCount becomes "12".
                    sHeadHtml = sHeadHtml.Replace("rdPrintablePageNr", "rdPPN!")
                    sHeadHtml = sHeadHtml.Replace("rdPrintablePageCount", CStr(iPrintPgCount))
                    sHeadHtml = sHeadHtml.Replace("../../../", "../../")
                    ' This header file is the one the MSHtml engine renders on every page; Gecko
                    ' uses it as a template for per-page files.
                    sHeadPageCountFile = sPdfFilename.Replace(sPdfExtension, "-HeaderPageCntUrl.htm")
                    WriteFile(sHeadPageCountFile, sHeadHtml, "utf-8")
                End If
                ' Moves the header rectangle up 7 points.
                xConcat.Rect.Bottom = xConcat.Rect.Bottom + 7
                xConcat.Rect.Top = xConcat.Rect.Top + 7
                ' PageNumber selects each page in turn for the next AddImageUrl; HPos 0.5 centres
                ' the rendered header horizontally.
                For iCount As Integer = 1 To iPrintPgCount
                    xConcat.PageNumber = iCount
                    xConcat.HPos = 0.5
                    ' A conditional header is rebuilt on every page. Each page-dependent part whose
                    ' condition is true once the page number and count are filled in has its paths
                    ' rewritten and is appended to sHeadHtmlInitial, whose paths are rewritten already.
                    If bIsConditionalHeader = True Then
                        sHeadHtml = ""
                        Dim iCondStCount As Integer = 0
                        Dim sConditionStRep As String = Nothing
                        ' The per-page header starts empty; each page-dependent part whose
                        ' condition holds is added to it.
                        For iCondStCount = 0 To sConditionSt.Length - 1
                            ' Parts not tied to the page were decided once and stay in sHeadHtmlInitial.
                            If sConditionSt(iCondStCount).IndexOf("rdPrintablePage") = -1 Then Continue For
                            ' Fills in the page number and count before evaluation: a condition
                            ' mentioning rdPrintablePageNr reads 3 on page 3.
                            sConditionStRep = sConditionSt(iCondStCount)
                            If sConditionStRep.IndexOf("rdPrintablePageNr") <> -1 Then
                                sConditionStRep = sConditionStRep.Replace("rdPrintablePageNr", CStr(iCount))
                            End If
                            If sConditionStRep.IndexOf("rdPrintablePageCount") <> -1 Then
                                sConditionStRep = sConditionStRep.Replace("rdPrintablePageCount", CStr(iPrintPgCount))
                            End If
                            ' A new evaluator is created for each condition on each page.
                            Dim evalSt As rdScriptEvaluator = New rdScriptEvaluator()
                            sConditionStRep = evalSt.Eval(sConditionStRep, Nothing, -1)
                            If CBool(sConditionStRep) = True Then
                                sHeadHtml &= sCondString(iCondStCount)
                            End If
                        Next
                    End If
                    If bIsConditionalHeader = True Then
                        ' Only the added parts need rewriting, since sHeadHtmlInitial is already
                        ' rewritten; this set leaves out _Themes and rdTemplate paths.
                        If sHeadHtml.IndexOf("_StyleSheets/") <> -1 Then
                            sHeadHtml = sHeadHtml.Replace("_StyleSheets/", "../../_StyleSheets/")
                        End If
                        If sHeadHtml.IndexOf("_Images/") <> -1 Then
                            sHeadHtml = sHeadHtml.Replace("_Images/", "../_Images/")
                        End If
                        If sHeadHtml.IndexOf("_SupportFiles/") <> -1 Then
                            sHeadHtml = sHeadHtml.Replace("_SupportFiles/", "../_SupportFiles/").Replace("/../_SupportFiles/", "/_SupportFiles/")
                        End If
                        If sHeadHtml.IndexOf("IMG src=""") <> -1 Then
                            sHeadHtml = sHeadHtml.Replace("IMG src=""", "IMG src=""../")
                        End If
                        If sHeadHtml.IndexOf("IMG src=""../http") <> -1 Then
                            sHeadHtml = sHeadHtml.Replace("IMG src=""../http", "IMG src =""http")
                        End If
                        ' The static header comes first, followed by the parts chosen for this
                        ' page.
                        sHeadHtml = sHeadHtmlInitial & sHeadHtml
                        sHeadHtml = sHeadHtml.Replace("rdPrintablePageCount", CStr(iPrintPgCount))
                    End If

                    If bIsConditionalHeader = True Then
                        ' The page number is filled in and the header is written to
                        ' -HtmlFinalHeader{n}.htm, rendered onto the page and deleted.
                        sCrctTmlHead = sHeadHtml.Replace("rdPrintablePageNr", CStr(iCount))
                        sHeadHtmlNxtPg = sPdfFilename.Replace(sPdfExtension, "-HtmlFinalHeader" & iCount & ".htm")
                        WriteFile(sHeadHtmlNxtPg, sCrctTmlHead, "utf-8")
                        xConcat.AddImageUrl("file:///" & sHeadHtmlNxtPg)
                        File.Delete(sHeadHtmlNxtPg)
                    Else
                        If bIsCount Or bIsIndex Then
                            ' Page tokens without conditional parts: MSHtml renders the shared
                            ' placeholder file on every page; Gecko writes a file per page with
                            ' the number filled in.
                            Select Case xConcat.HtmlOptions.Engine
                                Case EngineType.MSHtml
                                    Dim iImgId As Integer = xConcat.AddImageUrl("file:///" & sHeadPageCountFile)
                                    ' Tags the rendered header under /UniqueTag:Num with its own
                                    ' id, so the MSHtml pass below can find it and put in the page
                                    ' number.
                                    xConcat.SetInfo(iImgId, "/UniqueTag:Num", iImgId.ToString)
                                Case EngineType.Gecko
                                    sCrctTmlHead = sHeadHtml.Replace("rdPPN!", CStr(iCount))
                                    sHeadHtmlNxtPg = sPdfFilename.Replace(sPdfExtension, "-HtmlFinalHeader" & iCount & ".htm")
                                    WriteFile(sHeadHtmlNxtPg, sCrctTmlHead, "utf-8")
                                    xConcat.AddImageUrl("file:///" & sHeadHtmlNxtPg)
                                    File.Delete(sHeadHtmlNxtPg)
                            End Select
                        Else
                            ' A header without page tokens renders the same work file on every
                            ' page.
                            xConcat.AddImageUrl(sHeaderUrl)
                        End If
                    End If
                Next
                ' The shared page-count file is no longer needed once every page has its header.
                If bIsCount Or bIsIndex Then
                    File.Delete(sHeadPageCountFile)
                End If
            End If
            If bDrawFooter = True Then
                ' Footer rectangle: the band between the bottom margin and the raised body bottom.
                xConcat.Rect.String = nRectMrgnLeft & " " & nRectMrgnBtmFoot & " " & nRectMrgnRigt & " " & nRectMrgnBottom

                Dim sPageFooterXml As String = Nothing
                If IsNothing(xmlPrintablePaging) = False Then
                    Dim xmlPgfoot As XmlElement = xmlPrintablePaging.SelectSingleNode("PageFooter")
                    If IsNothing(xmlPgfoot) = False Then
                        sPageFooterXml = xmlPgfoot.OuterXml
                        If sPageFooterXml.IndexOf("@Function.PageNumber~") <> -1 Or sPageFooterXml.IndexOf("@Function.PageCount~") <> -1 Then
                            bFooterHasPageFunctions = True
                        End If
                    End If
                End If
                Dim sFootHtmlNxtPg As String = Nothing
                Dim bIsIndex As Boolean = False
                Dim bIsCount As Boolean = False
                Dim sCrctTmlFoot As String = Nothing
                ' Page tokens in the footer are handled exactly as in the header, with footer file
                ' names.
                If sFootHtml.IndexOf("rdPrintablePageNr") <> -1 Then
                    bIsIndex = True
                End If
                If sFootHtml.IndexOf("rdPrintablePageCount") <> -1 Then
                    bIsCount = True
                End If
                Dim sFootPageCountFile As String = Nothing
                If (bIsCount Or bIsIndex) Then
                    sFootHtml = sFootHtml.Replace("rdPrintablePageNr", "rdPPN!")
                    sFootHtml = sFootHtml.Replace("rdPrintablePageCount", CStr(iPrintPgCount))
                    sFootHtml = sFootHtml.Replace("../../../", "../../")
                    sFootPageCountFile = sPdfFilename.Replace(sPdfExtension, "-FooterPageCntUrl.htm")
                    WriteFile(sFootPageCountFile, sFootHtml, "utf-8")
                End If
                ' Downward shift of the footer: 7 points, 11 with a header or a landscape page,
                ' plus any table-header height above 10, plus PdfPaddingOffset. A header, an
                ' 18-point table head and an offset of 5 give 11 + 8 + 5 = 24.
                Dim iAdtPaddingCount As Integer = 7
                If bDrawHeader Or bisExportLandscape Then
                    iAdtPaddingCount = 11
                End If
                If dTableHeadHeight > 10 Then
                    iAdtPaddingCount = CInt(iAdtPaddingCount + (dTableHeadHeight - 10))
                End If
                If nFooterPadding > 0 Then
                    iAdtPaddingCount = iAdtPaddingCount + nFooterPadding
                End If
                ' Both edges move down, so the rectangle keeps its height.
                xConcat.Rect.Bottom = xConcat.Rect.Bottom - iAdtPaddingCount
                xConcat.Rect.Top = xConcat.Rect.Top - iAdtPaddingCount
                For iCount As Integer = 1 To iPrintPgCount
                    xConcat.PageNumber = iCount
                    xConcat.HPos = 0.5
                    ' Conditional footer parts are all removed from the static footer when the
                    ' stream is parsed, so each page adds back only those whose condition holds,
                    ' with their paths rewritten, to sFootHtmlInitial.
                    If bIsConditionalFooter = True Then
                        sFootHtml = ""
                        Dim iCondStCount As Integer = 0
                        Dim sConditionStRep As String = Nothing
                        ' Every footer condition is evaluated on each page, since none were
                        ' decided when the stream was parsed.
                        For iCondStCount = 0 To sConditionFootSt.Length - 1
                            sConditionStRep = sConditionFootSt(iCondStCount)
                            If sConditionStRep.IndexOf("rdPrintablePageNr") <> -1 Then
                                sConditionStRep = sConditionStRep.Replace("rdPrintablePageNr", CStr(iCount))
                            End If
                            If sConditionStRep.IndexOf("rdPrintablePageCount") <> -1 Then
                                sConditionStRep = sConditionStRep.Replace("rdPrintablePageCount", CStr(iPrintPgCount))
                            End If
                            Dim evalSt As rdScriptEvaluator = New rdScriptEvaluator()
                            sConditionStRep = evalSt.Eval(sConditionStRep, Nothing, -1)
                            ' A part whose condition holds is added for this page; its paths are
                            ' rewritten after the loop.
                            If CBool(sConditionStRep) = True Then
                                sFootHtml &= sCondFootString(iCondStCount)
                            End If
                        Next
                        If sFootHtml.IndexOf("_StyleSheets/") <> -1 Then
                            sFootHtml = sFootHtml.Replace("_StyleSheets/", "../../_StyleSheets/")
                        End If
                        If sFootHtml.IndexOf("_Images/") <> -1 Then
                            sFootHtml = sFootHtml.Replace("_Images/", "../_Images/")
                        End If
                        If sFootHtml.IndexOf("_SupportFiles/") <> -1 Then
                            sFootHtml = sFootHtml.Replace("_SupportFiles/", "../_SupportFiles/").Replace("/../_SupportFiles/", "/_SupportFiles/")
                        End If
                        If sFootHtml.IndexOf("IMG src=""") <> -1 Then
                            sFootHtml = sFootHtml.Replace("IMG src=""", "IMG src=""../")
                        End If
                        If sFootHtml.IndexOf("IMG src=""../http") <> -1 Then
                            sFootHtml = sFootHtml.Replace("IMG src=""../http", "IMG src =""http")
                        End If
                        ' The static footer comes first, then this page's parts, with the page
                        ' count filled in.
                        sFootHtml = sFootHtmlInitial & sFootHtml
                        sFootHtml = sFootHtml.Replace("rdPrintablePageCount", CStr(iPrintPgCount))
                    End If

                    If bIsConditionalFooter = True Then
                        ' Same per-page file, render and delete steps as the header, using
                        ' -HtmlFinalFooter{n}.htm.
                        sCrctTmlFoot = sFootHtml.Replace("rdPrintablePageNr", CStr(iCount))
                        sFootHtmlNxtPg = sPdfFilename.Replace(sPdfExtension, "-HtmlFinalFooter" & iCount & ".htm")
                        WriteFile(sFootHtmlNxtPg, sCrctTmlFoot, "utf-8")
                        xConcat.AddImageUrl("file:///" & sFootHtmlNxtPg)
                        File.Delete(sFootHtmlNxtPg)
                    Else
                        If bIsCount Or bIsIndex Then
                            Select Case xConcat.HtmlOptions.Engine
                                Case EngineType.MSHtml
                                    ' MSHtml renders the shared footer file on each page and tags
                                    ' it for the page-number pass.
                                    Dim iImgId As Integer = xConcat.AddImageUrl("file:///" & sFootPageCountFile)
                                    xConcat.SetInfo(iImgId, "/UniqueTag:Num", iImgId.ToString)
                                Case EngineType.Gecko
                                    sCrctTmlFoot = sFootHtml.Replace("rdPPN!", CStr(iCount))
                                    sFootHtmlNxtPg = sPdfFilename.Replace(sPdfExtension, "-HtmlFinalFooter" & iCount & ".htm")
                                    WriteFile(sFootHtmlNxtPg, sCrctTmlFoot, "utf-8")
                                    xConcat.AddImageUrl("file:///" & sFootHtmlNxtPg)
                                    File.Delete(sFootHtmlNxtPg)
                            End Select
                        Else
                            ' A footer without page tokens renders the same work file on every
                            ' page.
                            xConcat.AddImageUrl(sFooterUrl)
                        End If
                    End If
                Next
                If bIsCount Or bIsIndex Then
                    File.Delete(sFootPageCountFile)
                End If
            End If
        End If

        ' Pastes each table's header onto the pages after its start page, taken from the copy
        ' document in docPdfNorm.
        If bRepeatTableHeader = True Then
            Dim iLastPastePage As Integer = 0
            ' Set when the current page is the start of an appended chunk, whose HTML already
            ' begins with the table head.
            Dim bIsChunkStartPage As Boolean = False
            Dim dTabHeadHt As Double = 0
            Dim nBodyRight As Double
            For i As Integer = 1 To iTotNumTables
                nBodyRight = nRectMrgnRigt
                ' Height of table i's header: from the top of its first tag to the bottom of its
                ' last tag.
                dTabHeadHt = xTagRects(i - 1)(0).Top - xTagRects(i - 1)(xTagRects(i - 1).Length - 1).Bottom
                ' Target rectangle: the band just under the body top, as tall as the header.
                xConcat.Rect.String = nRectMrgnLeft & " " & (nRectMrgnTop - dTabHeadHt) & " " & nRectMrgnRigt & " " & nRectMrgnTop
                ' Position moves the rectangle's origin so it starts 95% of the header height
                ' below the body top, keeping its size. A top of 700 and a height of 20 give a
                ' bottom at 681.
                xConcat.Rect.Position(nRectMrgnLeft, nRectMrgnTop - 0.95 * dTabHeadHt)
                ' Both rectangles reach 10 points past the body's right edge.
                xConcat.Rect.Right = nBodyRight + 10
                ' Source rectangle on the start page: the first tag's rectangle, widened to the
                ' left margin and stretched down to the last tag's bottom.
                xHeaderRect.String = xTagRects(i - 1)(0).String
                xHeaderRect.Right = nBodyRight + 10
                xHeaderRect.Left = nRectMrgnLeft
                xHeaderRect.Bottom = xTagRects(i - 1)(xTagRects(i - 1).Length - 1).Bottom
                ' A single-table export pastes through the last page, as does a stitched document
                ' with one table; otherwise pasting stops at the table's recorded end page.
                If bIsTable = True Then
                    iLastPastePage = xConcat.PageCount
                ElseIf bIsPDFStitched And iTotNumTables = 1 Then
                    iLastPastePage = xConcat.PageCount
                Else
                    iLastPastePage = iTableEndPages(i)
                End If
                ' Starts on the page after the table's start page, which already shows its own
                ' header.
                For iCount As Integer = iTableStartPages(i) + 1 To iLastPastePage
                    xConcat.PageNumber = iCount
                    ' Compares the page number with each recorded chunk start page; the
                    ' single-file path leaves the list unfilled.
                    For iTempCount As Integer = 0 To sMultiplePages.Length - 1
                        If sMultiplePages(iTempCount) = xConcat.PageNumber Then
                            bIsChunkStartPage = True
                        End If
                    Next
                    If bIsChunkStartPage = False Then
                        ' AddImageDoc draws the xHeaderRect region of docPdfNorm's page
                        ' iTableStartPages(i) into xConcat.Rect on the current page.
                        xConcat.AddImageDoc(docPdfNorm, iTableStartPages(i), xHeaderRect)
                    End If
                    ' Cleared so only the matched page is skipped.
                    bIsChunkStartPage = False
                Next
            Next
        End If

        ' With MSHtml every page carries the same placeholder header or footer, so the page number
        ' is written straight into each tagged object's content stream.
        If xConcat.HtmlOptions.Engine = EngineType.MSHtml Then
            ' Every object id in the document is checked for the /UniqueTag:Num tag set when the
            ' placeholder files were rendered.
            Dim iCountImgObj As Integer = xConcat.ObjectSoup.Count
            ' Page number for the next tagged object; it starts at 1 and wraps after the last
            ' page.
            Dim iNumPgsIns As Integer = 1
            Dim nCurPgnum As Integer = 0
            Dim sPlaceHldr As String = Nothing
            For iNumCount As Integer = 0 To iCountImgObj - 1
                ' Only objects tagged when the placeholder files were rendered have a nonzero
                ' value.
                Dim iPageImgID As Integer = xConcat.GetInfoInt(iNumCount, "/UniqueTag:Num")
                If iPageImgID <> 0 Then
                    ' Spaces put in front of the number shrink as it grows: 10 for pages 1 to 9, 8
                    ' for two digits, 6 for three, 4 for four, 2 for more.
                    sPlaceHldr = "          "
                    If iNumPgsIns > 9 And iNumPgsIns < 100 Then
                        sPlaceHldr = "        "
                    ElseIf iNumPgsIns > 99 And iNumPgsIns < 1000 Then
                        sPlaceHldr = "      "
                    ElseIf iNumPgsIns > 999 And iNumPgsIns < 10000 Then
                        sPlaceHldr = "    "
                    ElseIf iNumPgsIns > 9999 Then
                        sPlaceHldr = "  "
                    End If
                    nCurPgnum = iNumPgsIns
                    ' The stream is decompressed, edited as text and compressed again after
                    ' SetInfo.
                    xConcat.GetInfo(iNumCount, "Decompress")
                    Dim sImageText As String = xConcat.GetInfo(iNumCount, "Stream")
                    If sImageText.IndexOf("rdPPN!") <> -1 Then
                        Dim iLParLoc As Integer = sImageText.IndexOf("rdPPN!")
                        Dim sNewTextEnd As String = sImageText.Substring(0, iLParLoc)
                        ' The last "(" before the placeholder starts the PDF string literal that
                        ' holds it.
                        Dim iOPrnLoc As Integer = sNewTextEnd.LastIndexOf("(")
                        ' Spaces go in right after "(", then the placeholder becomes the number.
                        ' "(Page rdPPN! of 9)" on page 7 becomes "(" + 10 spaces + "Page 7 of 9)".
                        sNewTextEnd = sNewTextEnd.Substring(0, iOPrnLoc) & "(" & sPlaceHldr & sImageText.Substring(iOPrnLoc + 1)
                        sNewTextEnd = sNewTextEnd.Replace("rdPPN!", nCurPgnum.ToString)
                        sImageText = sNewTextEnd
                    End If
                    xConcat.SetInfo(iNumCount, "Stream", sImageText)
                    xConcat.GetInfo(iNumCount, "Compress")
                    ' Advances to the next page number for the next tagged object.
                    iNumPgsIns = iNumPgsIns + 1
                    ' Wraps to 1 so the next set of tagged objects, the footer's, added after the
                    ' header's, is numbered from page 1 again.
                    If iNumPgsIns > xConcat.PageCount Then
                        iNumPgsIns = 1
                    End If
                End If
            Next
        End If
        bHeaderHasPageFunctions = False
        bFooterHasPageFunctions = False

        If Not bHeaderHasPageFunctions And Not bFooterHasPageFunctions Then
            For iPage As Integer = 1 To xConcat.PageCount
                xConcat.PageNumber = iPage
                ' Flatten is applied to the page selected by PageNumber.
                xConcat.Flatten()
            Next
        End If

        ' Saved first under the -Work.pdf name, then moved to the final name.
        xConcat.Save(sFirstPDF)
        If bHeaderHasPageFunctions Or bFooterHasPageFunctions Then
            Dim fsImageD As New FileStream(sFirstPDF, FileMode.Open, FileAccess.Read)
            Dim fsFinalPdf As New FileStream(sPdfFilename, FileMode.Create, FileAccess.Write)
            Dim bufferSep() As Byte = New Byte(20) {}
            Dim bufferPdf() As Byte = New Byte(CInt(fsImageD.Length + 100)) {}
            Dim iBufferPdfPos As Integer = 0
            Dim iCount As Integer = 0
            Dim endPdfMinus20 As Integer = CInt(fsImageD.Length - 20)
            Dim iStartPage As Integer = 1
            Dim iCounts As Integer = 0
            Dim sRdTableObjectsBefore As String = Nothing
            While (fsImageD.Position <= endPdfMinus20)
                fsImageD.Read(bufferSep, 0, 1)
                If bufferSep(0) = "114" Then 'is "r"
                    fsImageD.Read(bufferSep, 1, 5)
                    If bufferSep(1) = "100" And bufferSep(2) = "80" And bufferSep(3) = "80" And bufferSep(4) = "78" And bufferSep(5) = "33" Then
                        sRdTableObjectsBefore = CStr(iStartPage)
                        If sRdTableObjectsBefore.Length <> 1 Then
                            For iDigit As Integer = 1 To sRdTableObjectsBefore.Length
                                bufferPdf(iBufferPdfPos) = CByte(Asc(sRdTableObjectsBefore.Substring(iDigit - 1)))
                                iBufferPdfPos = iBufferPdfPos + 1
                            Next
                            iStartPage = iStartPage + 1
                        Else
                            bufferPdf(iBufferPdfPos) = CByte(Asc(CStr(iStartPage)))
                            iBufferPdfPos = iBufferPdfPos + 1
                            iStartPage = iStartPage + 1
                        End If

                        iCounts = iCounts + 1
                        If bHeaderHasPageFunctions And bFooterHasPageFunctions Then
                            If bIsPDFStitched = False Then
                                If iCounts Mod 2 <> 0 Then
                                    iStartPage = iStartPage - 1
                                End If
                            ElseIf iStartPage = xConcat.PageCount + 1 Then
                                iStartPage = 1
                            End If
                        End If
                    Else
                        For iCount = 0 To 5
                            bufferPdf(iBufferPdfPos) = bufferSep(iCount)
                            iBufferPdfPos = iBufferPdfPos + 1
                        Next
                    End If
                Else
                    bufferPdf(iBufferPdfPos) = bufferSep(0)
                    iBufferPdfPos = iBufferPdfPos + 1
                End If
            End While

            fsImageD.Read(bufferSep, 0, 20)
            For iCount = 1 To 20
                bufferPdf(iBufferPdfPos) = bufferSep(iCount)
                iBufferPdfPos = iBufferPdfPos + 1
            Next
            fsFinalPdf.Write(bufferPdf, 0, iBufferPdfPos)
            fsImageD.Close()
            fsFinalPdf.Close()
            File.Delete(sFirstPDF)
        Else
            ' File.Move throws when sPdfFilename already exists, so the target must not be there
            ' yet.
            File.Move(sFirstPDF, sPdfFilename)
        End If

        ' Cleared and then disposed to release the native resources held by the three documents.
        xConcat.Clear()
        docPdfNorm.Clear()
        xConcatTHTM.Clear()
        xConcat.Dispose()
        docPdfNorm.Dispose()
        xConcatTHTM.Dispose()

        ' File.Delete does not throw for a missing file, so names that were never created in this
        ' run can be listed here. None of this cleanup runs if an earlier step throws; a rendering
        ' failure in the small-report path releases the documents and body work files itself.
        File.Delete(sTempHeadHtml)
        File.Delete(sHeadHtmlPdf)
        File.Delete(sTempFootHtml)
        File.Delete(sFootHtmlPdf)
        File.Delete(sTempTableHeadHtml)
        File.Delete(sTableHeadPdf)
        ' The two body work files: the one xConcat rendered and the one xConcatTHTM rendered.
        File.Delete(sTempHtml)
        File.Delete(sTempTableHtml)
        File.Delete(sPdfExportTableHead)
        File.Delete(sTempFilename)
    End Sub
    'Return back the physical application path.
    Private Function sGetPhysicalPath() As String
        ' The application folder on disk, with one trailing backslash removed: "C:\site\" becomes
        ' "C:\site".
        Dim sPhysPath As String = HttpContext.Current.Request.PhysicalApplicationPath
        If sPhysPath.LastIndexOf("\") = sPhysPath.Length - 1 Then
            sPhysPath = sPhysPath.Substring(0, sPhysPath.Length - 1)
        End If
        Return (sPhysPath)
    End Function
    ''' <summary>
    ''' Overwrites sFilename (append is False) with sData in the named encoding; callers pass
    ''' "utf-8".
    ''' </summary>
    Private Sub WriteFile(ByVal sFilename As String, _
                      ByVal sData As String, _
                      Optional ByVal sEncoding As String = "utf-8")
        Dim file As System.IO.StreamWriter
        ' Encoding.GetEncoding resolves the encoding by its web name; an unknown name throws
        ' ArgumentException.
        file = New System.IO.StreamWriter(sFilename, False, System.Text.Encoding.GetEncoding(sEncoding))
        file.Write(sData)
        file.Close()
    End Sub

    ''' <summary>
    ''' Copies htmlStream from its current position to a new or truncated file; the caller must set
    ''' the position.
    ''' </summary>
    Private Sub WriteFileStream(ByVal sFilename As String, _
                               ByVal htmlStream As IO.Stream, _
                      Optional ByVal sEncoding As String = "utf-8")
        Dim streamFile As System.IO.FileStream
        streamFile = New System.IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        ' A bound of 1024 gives a 1025-byte buffer, of which 1024 bytes are used per read.
        Dim bufFile(1024) As Byte
        ' Read returns 0 only at the end of the stream, which ends the loop.
        Dim intReadFile As Integer = htmlStream.Read(bufFile, 0, 1024)
        Do While (intReadFile > 0)
            streamFile.Write(bufFile, 0, intReadFile)
            intReadFile = htmlStream.Read(bufFile, 0, 1024)
        Loop
        streamFile.Close()
        streamFile.Dispose()
    End Sub

    Private Function CreateHeaderUrl(ByVal sHtml As String, ByVal sFilename As String) As String
        WriteFile(sFilename, sHtml, "utf-8")
        Return "file:///" & sFilename
    End Function

    ''' <summary>
    ''' Removes entry j from both arrays by shifting later entries down, then lowers the table count
    ''' by one. For ids [a, b, c] with j = 1 the result is [a, c].
    ''' </summary>
    Public Sub subRemoveDummyTables(ByRef aTagIds() As String, ByRef aTagRects() As XRect, ByRef iTotNumDataTables As Integer, ByVal j As Integer)
        Dim iCount As Integer = 0
        For iCount = j To aTagIds.Length - 2
            aTagIds(iCount) = aTagIds(iCount + 1)
            aTagRects(iCount) = aTagRects(iCount + 1)
        Next
        ' After the loop iCount equals Length - 1, so the new upper bound Length - 2 drops the
        ' duplicated last slot.
        ReDim Preserve aTagIds(iCount - 1)
        ReDim Preserve aTagRects(iCount - 1)
        iTotNumDataTables = iTotNumDataTables - 1
    End Sub

    ''' <summary>
    ''' Collapses runs of adjacent "rdDataTablePdfEnd" ids to one, shifting later entries left in
    ''' the same arrays, and returns how many were removed. The arrays are references, so callers
    ''' see the shift and trim the tail by the count.
    ''' </summary>
    Private Function FilterDuplicates(ByVal arr() As String, ByVal arr1() As XRect) As Integer
        Dim ht As Hashtable
        Dim iCount As Integer
        Dim i As Integer = 0
        iCount = 0
        Dim sPrevTagId As String
        Dim sTagId As String = Nothing
        sPrevTagId = Nothing
        Dim xTagRect As XRect = Nothing
        ' The table maps each kept position to its id; ContainsValue checks whether an end marker
        ' has been kept already.
        ht = New Hashtable(arr.Length * 2)
        For i = 0 To arr.Length - 1
            ' sPrevTagId holds the previous original entry, so a run of three markers is collapsed
            ' to one.
            sPrevTagId = sTagId
            sTagId = arr(i)
            xTagRect = arr1(i)

            ' A marker is dropped only when it follows another marker. [h, E, E, x] becomes [h, E,
            ' x, Nothing] and the method returns 1.
            If (ht.ContainsValue(sTagId) And sTagId = "rdDataTablePdfEnd" And sTagId = sPrevTagId) Then
                arr.SetValue(Nothing, i)
                arr1.SetValue(Nothing, i)
                iCount = iCount + 1
            Else
                ht.Add(i, sTagId)
                ' Once entries have been dropped, each kept entry moves left by the number
                ' dropped, and its old slot is set to Nothing.
                If iCount > 0 Then
                    arr.SetValue(sTagId, i - iCount)
                    arr1.SetValue(xTagRect, i - iCount)
                    arr.SetValue(Nothing, i)
                    arr1.SetValue(Nothing, i)
                End If
            End If
        Next
        ht.Clear()
        Return iCount
    End Function
    ''' <summary>
    ''' Inserts a debugger-trace link after sReplaceString in the stream, unless the session has
    ''' rdNoExportDebugLinks set.
    ''' </summary>
    Public Sub subAddDebugLink(ByRef rdHS As rdServerHtmlStreamer, ByVal sReplaceString As String)
        If IsNothing(HttpContext.Current.Session("rdNoExportDebugLinks")) = True Then
            Dim strFullDebugURL As String
            Dim rdDbgURL As String = CStr(HttpContext.Current.Items("rdDebuggerUrl"))
            Dim RequestPath As String = Web.HttpContext.Current.Request.Url.AbsoluteUri

            ' The base is the request URI up to ".aspx", then cut back to the last "/", so it ends
            ' at the page's folder.
            If RequestPath.IndexOf(".aspx") <> -1 Then
                RequestPath = RequestPath.Substring(0, RequestPath.IndexOf(".aspx"))
                RequestPath = RequestPath.Substring(0, RequestPath.LastIndexOf("/"))
            End If

            ' The debugger URL stored in HttpContext.Items is appended to that folder.
            rdDbgURL = RequestPath & "/" & rdDbgURL
            ' Keeps the original marker and adds a line break and the link after it, so later
            ' searches for the marker still match.
            strFullDebugURL = sReplaceString & "<BR/>" & "<A href=" & Chr(34) & rdDbgURL & Chr(34) & ">Show the Debugger Trace Report</A>"
            rdHS.Replace(sReplaceString, strFullDebugURL)
        End If
    End Sub
    ''' <summary>
    ''' Gives a scratch document the same page size and rendering options as xConcat. The engine
    ''' arrives as a String and is turned back into the enum value with CInt.
    ''' </summary>
    Public Sub subInitalizeDocument(ByRef doc As Doc, ByVal sHtmlExportEngine As String)
        '** 1st setting the page dimensions so that the incoming file doesnt change the dimensions**'
        doc.MediaBox.String = "0 0 " & nExportPageWidth & " " & nExportPageHeight
        doc.HtmlOptions.Engine = CInt(sHtmlExportEngine)
        doc.HtmlOptions.BrowserWidth = 0
        doc.SetInfo(0, "License", "YOUR-ABCPDF-LICENSE-KEY")
        Dim sLicKey As String = "YOUR-ABCPDF-LICENSE-KEY"
        XSettings.InstallLicense(sLicKey)
        doc.HtmlOptions.AddTags = True
        doc.SaveOptions.Linearize = False
        doc.HtmlOptions.RetryCount = 0
        doc.HtmlOptions.Timeout = 1200000
        doc.HtmlOptions.FontEmbed = True
        doc.HtmlOptions.FontSubstitute = False
        doc.HtmlOptions.FontProtection = False
        doc.SetInfo(0, "AddLinksToIDs", "0") 'To remove the custom starting point of TOC
    End Sub
    ''' <summary>
    ''' When the last id is an end marker, moves it back to sit just after the last tag whose bottom
    ''' lies above it on the page. The loop stops after 51 passes.
    ''' </summary>
    Public Sub subSortXRects(ByRef aTagRects As XRect(), ByRef aTagIds As String())
        Dim i As Integer
        Dim iNumCount As Integer = 0
        Dim dBottomPos As Double
        Dim xNoWrapRect As XRect = Nothing
        Dim sNoWrapId As String = Nothing
        Dim sTagIdPlc As String = Nothing

        Dim xTagRect As XRect = Nothing
        Dim sTagId As String = Nothing
        Dim iCount As Integer = 0
        ' The loop runs only while the last entry is an end marker and there are at least two
        ' entries.
        While aTagIds.Length > 1 AndAlso aTagIds(aTagIds.Length - 1) = "rdDataTablePdfEnd"
            If (iCount > 50) Then
                Exit While
            End If

            dBottomPos = aTagRects(aTagRects.Length - 1).Bottom
            xNoWrapRect = aTagRects(aTagRects.Length - 1)
            sNoWrapId = aTagIds(aTagIds.Length - 1)
            If aTagIds.Length > 1 Then
                xTagRect = aTagRects(aTagRects.Length - 2)
                sTagId = aTagIds(aTagIds.Length - 2)
                ' PDF y grows upward, so a marker bottom lower than the tag before it means the
                ' order is already right and the loop ends.
                If (dBottomPos < xTagRect.Bottom AndAlso sTagId <> "rdDataTablePdfEnd") Then
                    Exit While
                End If
            End If
            ' Searching from the end, this finds the last tag that sits above the marker and is
            ' not a marker itself.
            For i = aTagRects.Length - 1 To 0 Step -1
                sTagIdPlc = aTagIds(i)
                If aTagRects(i).Bottom <= dBottomPos OrElse sTagIdPlc = sNoWrapId Then Continue For
                iNumCount = i
                Exit For
            Next
            If Not IsNothing(iNumCount) Then
                ' Shifts the entries after that tag right by one and puts the marker in the free
                ' slot. Ids [h1, h2, E] with bottoms 700, 690, 695 become [h1, E, h2].
                For iCnt As Integer = aTagIds.Length - 1 To iNumCount + 1 Step -1
                    aTagIds(iCnt) = aTagIds(iCnt - 1)
                    aTagRects(iCnt) = aTagRects(iCnt - 1)
                Next
                aTagIds(iNumCount + 1) = sNoWrapId
                aTagRects(iNumCount + 1) = xNoWrapRect
            End If
            ' After a move the last entry is no longer the marker, unless another marker was
            ' there, so the loop condition usually ends it.
            iCount = iCount + 1
        End While
    End Sub
    ''' <summary>
    ''' Pool-thread entry for one rendering job: it takes on the request's identity and HttpContext,
    ''' runs PdfWorker.ProcessPDF, and the last worker to finish signals _doneEvent.
    ''' </summary>
    Public Sub ProcessPdfThreadStartWrapper(workerState As Object)
        Dim wic As System.Security.Principal.WindowsImpersonationContext = Nothing
        ' Impersonates only when an identity was captured, which happens only when the request
        ' thread was impersonating.
        If Not IsNothing(ApplicationIdentity) Then
            wic = ApplicationIdentity.Impersonate()
        End If
        ' Pool threads start without a context, so the one captured with the instance is assigned
        ' here.
        HttpContext.Current = ctx
        PdfWorker.ProcessPDF(workerState)

        ' The decrement happens after ProcessPDF returns, so _doneEvent is set only when both
        ' workers have come back.
        If Threading.Interlocked.Decrement(_numerOfThreadsNotYetCompleted) = 0 Then
            _doneEvent.Set()
        End If

        ' Ends the impersonation before the pool thread goes back to the pool.
        If Not IsNothing(wic) Then
            wic.Undo()
        End If
    End Sub
#End Region
End Class
