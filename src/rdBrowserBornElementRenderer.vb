Imports System.Text.RegularExpressions
Imports System.IO

Public Class rdBrowserBornElementRenderer
    Dim dbug As rdDebug
    Dim st As rdState

    Const sBrowserWrapperElementName As String = "div"
    Const sBrowserWrapperKeyClassName As String = "rdBrowserBorn"
    Const sHtmlFileName As String = "processed.html"

    Dim rxExtractId As New Regex("((?<=id="")[^""]*)")

    Private _appPhysicalPath As String
    ReadOnly Property appPhysicalPath As String
        Get
            If String.IsNullOrEmpty(_appPhysicalPath) Then
                _appPhysicalPath = rdState.sGetPhysicalPath()
            End If
            Return _appPhysicalPath
        End Get
    End Property

    Dim _separator As String
    ReadOnly Property separator As String
        Get
            If String.IsNullOrEmpty(_separator) Then
                _separator = rdState.GetSlash
            End If
            Return _separator
        End Get
    End Property

    Public Sub New(ByRef dbug As rdDebug, ByRef st As rdState)
        Me.dbug = dbug
        Me.st = st
    End Sub


    ''' <summary>
    ''' Transforms server html stream to the form convenient for BrowserBorn export processing. Saves the files and executes phantomjs
    ''' </summary>
    ''' <param name="sPdfFilename">Filename of the final pdf file</param>
    ''' <param name="rdHS">Instance of the rdServerHtmlStreamer containing the source stream</param>
    ''' <param name="pageWidth">Height of the output image.
    ''' If 0 (or not provided) javascript would try to autodetect the height, 
    ''' if -1 the height would be detected dynamically for each element based on given width</param>
    ''' <remarks></remarks>
    Public Sub RenderBrowserBornElements(ByVal sPdfFilename As String, ByVal rdHS As rdServerHtmlStreamer,
                                         pageWidth As Integer, Optional ByRef bAutoFit As Boolean = True)

        If Not HtmlStreamContainsBrowserBornElements(rdHS) Then Exit Sub

        Dim sourcePath As String = sPdfFilename.Substring(0, sPdfFilename.LastIndexOf(separator) + 1)
        Dim sHtmlFileFullName As String = sourcePath & sHtmlFileName


        Dim sessionId = Web.HttpContext.Current.Session.SessionID
        Dim sOutputFileNameTamplate As String = sourcePath & "rdDL" & sessionId & "element-{0}.html"

        PrepareHtmAndSaveToFile(sHtmlFileFullName, sourcePath, rdHS)
        ExecutePhantomJs(sHtmlFileFullName, sOutputFileNameTamplate, pageWidth, sourcePath)
        ReplaceBrowserBornElementContentInStream(rdHS, sOutputFileNameTamplate)

        If File.Exists(sHtmlFileFullName) Then
            File.Delete(sHtmlFileFullName)
        End If
    End Sub
    ''' <summary>
    ''' Combine and executes the command line which starts the phantomjs
    ''' </summary>
    ''' <param name="sourceFileName">htm file containing the source html which has BrowserBorn elements. Resources should be loaded in the container when this file is rendered</param>
    ''' <param name="outputFileNameTemplate">String.Format() style template. When formated with BrowserBorn element id should result in the expected output file full name. 
    ''' The file have to be created</param>
    ''' <param name="pageWidth">Height of the output image.
    ''' If 0 (or not provided) javascript would try to autodetect the height, 
    ''' if -1 the height would be detected dynamically for each element based on given width</param>
    ''' <param name="sWorkingDir">Working dir for the PhantomJS process</param>
    ''' <remarks></remarks>
    Public Sub ExecutePhantomJs(ByVal sourceFileName As String, ByVal outputFileNameTemplate As String, ByVal pageWidth As Integer, ByVal sWorkingDir As String)


        Dim sTimeout As String = st.sReplaceTokens(String.Format("@Constant.{0}~", "rdExportBrowserBornTimeout"), False, Nothing, "", False, Nothing, False, False, Nothing)
        If String.IsNullOrEmpty(sTimeout) Then
            sTimeout = "50"
        End If
        Dim sCheckTime As String = st.sReplaceTokens(String.Format("@Constant.{0}~", "rdExportBrowserBornCheckTime"), False, Nothing, "", False, Nothing, False, False, Nothing)

        If String.IsNullOrEmpty(sCheckTime) Then
            sCheckTime = "1.0"
        ElseIf sCheckTime.StartsWith(".") Then
            sCheckTime = "0" & sCheckTime
        End If

        Dim sCommandLineFormated As String = "--web-security=false ""{0}" & separator & "rdTemplate" & separator & "rdExportScripts" & separator & _
            "export-browser-born-elements.js"" ""file:///{1}""  ""{2}"" ""{3}"" ""{4}"" ""{5}"""
        If separator = "/" Then
            sCommandLineFormated = "--web-security=false@{0}" & separator & "rdTemplate" & separator & "rdExportScripts" & separator & _
                "export-browser-born-elements.js@{1}@{2}@{3}@{4}@{5}"
        End If
        Dim sCommandLine As String = String.Format(sCommandLineFormated, appPhysicalPath, sourceFileName.Trim, _
                    outputFileNameTemplate.Trim, pageWidth, sTimeout, sCheckTime).Replace("\", rdState.GetSlash().Trim())

        Dim rdPhantom As New rdPhantomjsWrapper(dbug, st)
        rdPhantom.ExecutePhantomJs(sCommandLine)

    End Sub

    'Iterates through branches marked as BrowserBorn and replaces the content with the new one (rendered)
    Private Sub ReplaceBrowserBornElementContentInStream(rdHS As rdServerHtmlStreamer, outputFileNameTemplate As String)
        Dim htmlContent As String
        Dim startPos As Integer, endPos As Integer, copyPos As Integer

        Do
            htmlContent = rdHS.FindElementByKeyword(sBrowserWrapperKeyClassName, sBrowserWrapperElementName, startPos, endPos, copyPos)
            If Not String.IsNullOrEmpty(htmlContent) Then
                rdHS.AppendSubStream(copyPos, startPos - copyPos)

                Dim elementId As String = rxExtractId.Match(htmlContent).Value
                Dim outputFile As String = String.Format(outputFileNameTemplate, elementId)

                If File.Exists(outputFile) Then
                    rdHS.AppendString(FixSvgForExport(File.ReadAllText(outputFile)))
                Else
                    rdHS.AppendString("The element has not been rendered")
                End If
                copyPos = endPos
            Else
                rdHS.AppendSubStream(copyPos, Integer.MaxValue)
                Exit Do
            End If
        Loop

        rdHS.SwapOutputToInputStream()
        rdHS.InputStream.Position = 0
    End Sub

    Private Sub PrepareHtmAndSaveToFile(ByVal fileName As String, ByVal workingDir As String, ByVal rdHS As rdServerHtmlStreamer)
        Dim sTempHtmFilename As String = fileName.Substring(0, fileName.LastIndexOf(".")) & "-temp.html"
        Dim sTargetHtml As String
        rdHS.SaveInputStreamToFile(sTempHtmFilename, "utf-8")

        Dim transformHS As New rdServerHtmlStreamer(sTempHtmFilename, workingDir)

        sTargetHtml = String.Format("""file:///{0}/rdTemplate/", appPhysicalPath)
        If transformHS.IndexOf("""../../rdTemplate", 0) <> -1 Then
            transformHS.Replace("""../../rdTemplate", sTargetHtml)
        End If

        'chart co-cordinates are different depending on template locations.
        Dim basehref As String = String.Format("<base href='file:///{0}../../'>", sTempHtmFilename.Substring(0, sTempHtmFilename.LastIndexOf(separator) + 1))
        'Add inside the HEAD element
        Dim pos As Integer = transformHS.IndexOf("<HEAD>", 0) + "<HEAD>".Length
        transformHS.Insert(pos, basehref)
        '============CHART Fix===========
        Dim endPos As Integer
        Dim copyPos As Integer
        Dim startPos As Integer

        startPos = transformHS.IndexOf("<SCRIPT TYPE=""text/javascript"" rdAjaxRunOnLoad=""True""", startPos + 1)
        If startPos <> -1 Then
            'Lets delete the current call and append the needed for export one
            transformHS.AppendSubStream(copyPos, startPos - copyPos)
            endPos = transformHS.IndexOf("</SCRIPT>", startPos) + "</SCRIPT>".Length
            transformHS.AppendString(
                "<SCRIPT TYPE=""text/javascript"" rdAjaxRunOnLoad=""True""> Y.use('chartCanvas', function(Y) { " _
                & "Y.on('domready', function() {Y.DraviRel.ChartCanvas.createElements();window.DraviRel.initChartCheckingForExport();}); }); </SCRIPT>" _
                & "<SCRIPT SRC=""rdTemplate/rdChartCanvas/rdChartCheckingForExport.js""></SCRIPT>")
            'Append the rest
            copyPos = endPos
            transformHS.AppendSubStream(copyPos, Integer.MaxValue)
            transformHS.SwapOutputToInputStream()
        End If

        '=================================

        transformHS.SaveInputStreamToFile(fileName, "utf-8")

        Dim strPage As String = File.ReadAllText(fileName)
        strPage = "<!DOCTYPE HTML>" & strPage
        File.WriteAllText(fileName, strPage)

        If File.Exists(sTempHtmFilename) Then
            File.Delete(sTempHtmFilename)
        End If
    End Sub

    'cleans-up various chart-elements for pdf-export
    'note: files exported by client browser fix these issues and
    'are imported via rdLoadBrowserBornItems function 
    ':   The changes fixed include:
    '       collapse overlapping ClipPaths caused by multiple charts
    '       replace   href="00000000-1111-2222-3333-444444444444 
    '                 with   xlink:href=   
    '           hrefs were being encoded as clear text
    Public Shared Function FixSvgForExport(ByVal svgObject As String) As String
        'in: <g clip-path="url(somepdffile.pdf#highcharts-0)" ... etc
        'out:<g clip-path="url(#highcharts-0)" ... etc
        Dim clipPathUrlRegEx As New Regex("(?<=clip-path=\""url\()([^\""]*)#highcharts-")
        svgObject = clipPathUrlRegEx.Replace(svgObject, "#highcharts-")

        Dim idRegEx As New Regex("(?<=\""highcharts-)([0-9]+)(?=[\""])")
        'get clipPath e.g. highcharts-2 and then replace all instances
        'in the entire svg object
        Dim imageHrefRegEx As New Regex("(?<=<image[^<]*)(?<!xlink:)href\=")

        Dim id As String
        For Each svgMatch As Match In idRegEx.Matches(svgObject)
            id = svgMatch.Value
            Dim sNewId As String = System.Guid.NewGuid().ToString()

            Dim replaceChartsRegEx As New Regex(
            String.Format("(?<=highcharts-){0}(?=[\""\)])", id))

            svgObject = replaceChartsRegEx.Replace(svgObject, sNewId)
            svgObject = imageHrefRegEx.Replace(svgObject, " xlink:href=")
        Next

        Return svgObject
    End Function

    Public Function HtmlStreamContainsBrowserBornElements(rdHS As rdServerHtmlStreamer) As Boolean
        rdHS.InputStream.Position = 0
        Dim bResult As Boolean = Not (rdHS.IndexOf(sBrowserWrapperKeyClassName, 0) = -1)
        rdHS.InputStream.Position = 0
        Return bResult
    End Function
    Public Shared Function WrapHtmlToBrowserBornTag(sHtml As String, renderType As BrowserBornRenderType) As String
        Const sBrowserWrapperTamplate As String = "<{0} id=""{1}"" class=""{2} {2}{3}"">{4}</{0}>"
        Return String.Format(sBrowserWrapperTamplate, sBrowserWrapperElementName, Guid.NewGuid.ToString, sBrowserWrapperKeyClassName, renderType.ToString, sHtml)
    End Function
End Class
