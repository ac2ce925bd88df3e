Imports System.Xml
Imports System.Web

Public Class rdSecurityUtil
    ''' <summary>
    ''' Checks the SecurityReportRightID on the definition's root element. When the user lacks it,
    ''' the user is redirected to AccessDeniedUrl, or an exception is thrown if no such URL is set.
    ''' </summary>
    Shared Sub subCheckDefinitionSecurityRights(xmlDef As XmlDocument, st As rdState)
        Dim sSecurityRightID As String = st.sGetAttribute(xmlDef.DocumentElement, "SecurityReportRightID", "")
        If sSecurityRightID.Length > 0 Then
            ' Assumes a session security object exists, since its AccessDeniedUrl is read whenever
            ' the check fails.
            Dim secure As rdSecurity = CType(HttpContext.Current.Session("rdSecurity"), rdSecurity)
            If Not rdSecurity.UserHasRight(sSecurityRightID) Then
                If secure.AccessDeniedUrl.Length = 0 Then
                    Throw New Exception("You do not have access rights to view this report.")
                End If
                HttpContext.Current.Response.Redirect(secure.AccessDeniedUrl)
            End If
        End If
    End Sub
End Class
