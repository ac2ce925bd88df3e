Imports System.Web
Imports System.Xml
Imports System.Text.RegularExpressions

''' <summary>
''' Request state of the running report: attribute defaults, token replacement, application
''' constants, request variables and the application's physical folder.
''' </summary>
Public Class rdState

    Public Sub New()
    End Sub

    ''' <summary>
    ''' A missing attribute and an empty one both give sDefault, because GetAttribute returns an
    ''' empty string in either case. For example, width="" with default "100" gives "100".
    ''' </summary>
    Public Function sGetAttribute(ByVal ele As XmlElement, ByVal sName As String, ByVal sDefault As String) As String
        Dim sValue As String = ele.GetAttribute(sName)
        If sValue.Length = 0 Then
            Return sDefault
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Replaces @Constant.Name~ by the application constant rdConstant-Name ("" where unset) and
    ''' @Function.AppPhysicalPath~ by the application's physical folder. Other text is kept.
    ''' </summary>
    Public Function sReplaceTokens(ByVal sText As String, ByVal bEncode As Boolean, ByVal eleContext As Object, ByVal sDataRowID As String, _
                                   ByVal bXmlEncode As Boolean, ByVal dataContext As Object, ByVal bJavascriptEncode As Boolean, _
                                   ByVal bUrlEncode As Boolean, ByVal extraContext As Object) As String
        ' Null or empty text is returned as it is.
        If String.IsNullOrEmpty(sText) Then Return sText
        ' Each token's name runs up to the next tilde, so @Constant.Title~ reads the application
        ' key rdConstant-Title. The inserted value is not scanned again for tokens.
        sText = Regex.Replace(sText, "@Constant\.([^~]+)~", Function(m As Match) GetApplicationConstant("rdConstant-" & m.Groups(1).Value))
        If sText.IndexOf("@Function.AppPhysicalPath~") <> -1 Then
            sText = sText.Replace("@Function.AppPhysicalPath~", sGetPhysicalPath())
        End If
        Return sText
    End Function

    Public Shared Function GetSlash() As String
        Return IO.Path.DirectorySeparatorChar.ToString
    End Function

    Public Shared Function sGetPhysicalPath() As String
        ' The shared members here read HttpContext.Current, so they need a request in progress.
        Dim sPhysPath As String = HttpContext.Current.Request.PhysicalApplicationPath
        ' Trailing slashes of either kind are trimmed, so C:\app\ becomes C:\app.
        Return sPhysPath.TrimEnd("\"c, "/"c)
    End Function

    Public Shared Function GetApplicationConstant(ByVal sName As String) As String
        Dim oValue As Object = HttpContext.Current.Application(sName)
        ' An application entry that is not set gives an empty string; any other value goes through
        ' CStr.
        If IsNothing(oValue) Then Return ""
        Return CStr(oValue)
    End Function

    Public Function sGetRequestVar(ByVal sName As String, ByVal iIndex As Integer) As String
        Dim sValue As String = HttpContext.Current.Request.QueryString(sName)
        ' The form is read only when the name is absent from the query string, so an empty query
        ' value still hides a posted one. A name absent from both gives an empty string.
        If IsNothing(sValue) Then sValue = HttpContext.Current.Request.Form(sName)
        If IsNothing(sValue) Then Return ""
        Return sValue
    End Function
End Class
