Imports System.Security.Cryptography
Imports System.Xml
Imports System.Web
Imports System.Text
Imports System.IO

''' <summary>
''' Marked Serializable so the instance kept in session under "rdSecurity" can be written by
''' serializing session-state stores.
''' </summary>
<Serializable()> _
Public Class rdSecurity
    Public UserIsAuthenticated As Boolean = False
    Public UserName As String = ""
    Public CheckSecurityEveryRequest As Boolean = True
    Public restartSession As Boolean
    Public UserRoles As ArrayList = New ArrayList
    Public AccessDeniedUrl As String = ""
    Public LogonFailureUrl As String = ""
    Public LogonUrl As String = ""
    Public ReadOnly AuthenticationSource As String = ""

    Private aSecureKeyRoles() As String
    Private aSecureKeyRights() As String
    Private msSecureKeyFolder As String
    Private msSecureKeyFilename As String
    Private Shared syncObj As New Object
    Private bUseRightFromRole As Boolean = True

    ''' <summary>
    ''' A comma list means any one right suffices, and a pipe list means every group must pass, so
    ''' "A,B|C" grants when the user has A or B, and also C. When the session flag rdSecurityEnabled
    ''' is missing or False, every check passes.
    ''' </summary>
    Friend Shared Function UserHasRight(sRightIDs As String) As Boolean
        If CBool(HttpContext.Current.Session("rdSecurityEnabled")) = False Then
            Return True
        End If
        If String.IsNullOrEmpty(sRightIDs) Then
            Return True
        End If

        ' Each pipe-separated part is evaluated by calling back into this method; those parts
        ' contain no pipe, so the recursion is one level deep.
        If sRightIDs.Contains("|") Then
            Return rdSecurity.UserHasAllRights(sRightIDs)
        End If


        ' first separate the list of rights into an array
        Dim sRightArray() As String
        sRightArray = sRightIDs.Split(",")

        ' next trim any spaces that may be surrounding each right id
        For iRight As Integer = 0 To sRightArray.Length - 1
            ' Only the requested IDs are trimmed; stored user rights are compared exactly as
            ' saved, so " A" in the session would not match "A".
            sRightArray(iRight) = sRightArray(iRight).Trim(" ")
        Next

        ' get the array of user rights and from roles
        Dim bCheckRightsFromRoles As Boolean = True
        ' Rights derived from roles are consulted only when rdRightsFromRoles is true and
        ' rdUseSecurekeyRight is false.
        If Not HttpContext.Current.Session("rdRightsFromRoles") OrElse HttpContext.Current.Session("rdUseSecurekeyRight") Then
            bCheckRightsFromRoles = False
        End If

        ' rdUserRights must be present in session, because ToString is called on it directly.
        Dim sUserRights() As String = HttpContext.Current.Session("rdUserRights").ToString.Split(",")

        For Each sRight As String In sRightArray
            ' Array.IndexOf and ArrayList.IndexOf compare with Equals, so matching is exact and
            ' case-sensitive.
            If System.Array.IndexOf(sUserRights, sRight) <> -1 Then
                Return True
            End If
            If bCheckRightsFromRoles Then
                Dim rights As ArrayList = CType(HttpContext.Current.Session("rdAppRights"), ArrayList)
                If Not IsNothing(rights) Then
                    If rights.IndexOf(sRight) <> -1 Then
                        Return True
                    End If
                End If
            End If
        Next

        ' didn't find it
        Return False
    End Function

    ''' <summary>
    ''' An empty segment, as in "A||B", yields an empty ID that UserHasRight accepts, so it does not
    ''' block the result.
    ''' </summary>
    Friend Shared Function UserHasAllRights(sRightIDs As String) As Boolean
        ' first separate the list of rights into an array
        Dim sRightArray() As String
        sRightArray = sRightIDs.Split("|")

        For iRight As Integer = 0 To sRightArray.Length - 1
            If Not UserHasRight(sRightArray(iRight)) Then
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Joins the roles with commas and no spaces, e.g. {"Admin","Sales"} gives "Admin,Sales", and
    ''' an empty list gives "".
    ''' </summary>
    Public ReadOnly Property UserRolesString As String
        Get
            Dim sResult As String = ""
            For Each sRole As String In UserRoles
                If sResult.Length > 0 Then
                    sResult += ","
                End If
                sResult += sRole
            Next
            Return sResult
        End Get
    End Property
    ''' <summary>
    ''' Builds the hash by TripleDES-encrypting the UTF-16 password, with the key taken from the
    ''' first 12 characters of the password plus a fixed suffix. That is 24 bytes, and the same
    ''' array serves as the IV. Output length is a multiple of the 8-byte block: "abc" is 6 bytes,
    ''' padded to 8, which encodes to 12 Base64 characters and returns as "[" plus 12 characters
    ''' plus "]". The Base64 text is capped at 98 characters, so the result is at most 100.
    ''' </summary>
    Public Shared Function sGetPasswordHash100(sPassword As String) As String

        Dim oEncoding As New UnicodeEncoding
        Dim ms As New System.IO.MemoryStream()
        Dim tdp As New TripleDESCryptoServiceProvider()
        Dim inBuf() As Byte
        inBuf = oEncoding.GetBytes(sPassword)
        Dim key() As Byte
        key = oEncoding.GetBytes(sPassword & "DraviRel is the Greatest!", 0, 12)

        Dim encryptor As ICryptoTransform = tdp.CreateEncryptor(key, key)
        Dim desstream As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
        desstream.Write(inBuf, 0, inBuf.Length)
        desstream.FlushFinalBlock()

        Dim bOutput() As Byte = ms.ToArray
        Dim sHash As String = Convert.ToBase64String(bOutput)
        If sHash.Length > 98 Then
            sHash = sHash.Substring(0, 98)
        End If

        sHash = "[" & sHash & "]"
        Return sHash

    End Function
    ''' <summary>
    ''' Same computation as sGetPasswordHash100, but capped at 18 Base64 characters, so the
    ''' bracketed text is at most 20 long. Its inner text is always a prefix of the 100-length
    ''' variant's inner text for the same password.
    ''' </summary>
    Public Function sGetPasswordHash(sPassword As String) As String

        Dim oEncoding As New UnicodeEncoding
        Dim ms As New System.IO.MemoryStream()
        Dim tdp As New TripleDESCryptoServiceProvider()
        Dim inBuf() As Byte
        inBuf = oEncoding.GetBytes(sPassword)
        Dim key() As Byte
        key = oEncoding.GetBytes(sPassword & "DraviRel is the Greatest!", 0, 12)

        Dim encryptor As ICryptoTransform = tdp.CreateEncryptor(key, key)
        Dim desstream As New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
        desstream.Write(inBuf, 0, inBuf.Length)
        desstream.FlushFinalBlock()

        Dim bOutput() As Byte = ms.ToArray
        Dim sHash As String = Convert.ToBase64String(bOutput)
        If sHash.Length > 18 Then
            sHash = sHash.Substring(0, 18)
        End If

        sHash = "[" & sHash & "]"
        Return sHash

    End Function
    ''' <summary>
    ''' A missing "rdSecurity" session entry is treated as an expired session, and the client
    ''' receives an XML command asking it to reload the page.
    ''' </summary>
    Friend Shared Sub subVerifySecurityForAjax()
        ' if the user's session has expired, return to the browser,
        'a message saying to refresh the page
        If IsNothing(HttpContext.Current.Session("rdSecurity")) Then
            Dim sHTML As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
            sHTML += "<DIV rdAjaxCommand=""RequestRefreshPage"" />"
            HttpContext.Current.Response.ContentType = "text/xml; charset=utf-8"
            HttpContext.Current.Response.Write(sHTML)
            ' end response so the current session will not overwrite the timed out session
            HttpContext.Current.Response.End()
        End If
    End Sub
    ''' <summary>
    ''' Converts legacy security elements that carry a Type attribute into the DataLayer form.
    ''' UserRoles of type NT or SecureKey are left as they are. Each converted element's replacement
    ''' is appended to the same parent before the original is removed.
    ''' </summary>
    Public Sub subConvertOldDataLayers(ByRef eleSecurity As XmlElement)
        ' convert user roles
        Dim eleObj As XmlElement
        Dim nodes As XmlNodeList = eleSecurity.SelectNodes("UserRoles")

        For Each eleObj In nodes
            If eleObj.GetAttribute("Type") <> "" _
                AndAlso eleObj.GetAttribute("Type") <> "NT" And eleObj.GetAttribute("Type") <> "SecureKey" Then
                'ONLY LEVERAGE SECUREKEY AND NT
                subConvertToDataLayers(eleObj, eleSecurity, "UserRoles")
                eleObj.ParentNode.RemoveChild(eleObj)
            End If
        Next

        ' convert user rights
        nodes = eleSecurity.SelectNodes("Rights/Right")
        For Each eleObj In nodes
            If eleObj.GetAttribute("Type") <> "" Then
                subConvertToDataLayers(eleObj, eleSecurity, "RightFromRole")
                eleObj.ParentNode.RemoveChild(eleObj)
            End If
        Next

        ' convert authentication rule
        eleObj = eleSecurity.SelectSingleNode("AuthenticationRule")
        If Not IsNothing(eleObj) AndAlso eleObj.GetAttribute("Type") <> "" Then
            subConvertToDataLayers(eleObj, eleSecurity, "AuthenticationRule")
            eleObj.ParentNode.RemoveChild(eleObj)
        End If
    End Sub
    ''' <summary>
    ''' Example: a UserRoles element with ID "r", Type "SQL" and ConnectionID "c" becomes a
    ''' UserRoles element with ID "r" holding a DataLayer with Type "SQL", ID "dlr" and ConnectionID
    ''' "c". Of the listed attributes, only non-empty ones are copied, and child nodes are
    ''' deep-cloned into the DataLayer.
    ''' </summary>
    Sub subConvertToDataLayers(ByRef eleSource As XmlElement, ByRef eleSecurity As XmlElement, sNodeType As String)
        Dim eleNewSecurityNode As XmlElement = eleSource.ParentNode.AppendChild(eleSecurity.OwnerDocument.CreateElement(sNodeType))
        eleNewSecurityNode.SetAttribute("ID", eleSource.GetAttribute("ID"))

        Dim eleNewDL As XmlElement = eleNewSecurityNode.AppendChild(eleSecurity.OwnerDocument.CreateElement("DataLayer"))
        eleNewDL.SetAttribute("Type", eleSource.GetAttribute("Type"))
        eleNewDL.SetAttribute("ID", "dl" & eleSource.GetAttribute("ID"))
        Dim DLProps() As String = New String() {"Source", "ConnectionID", "Command", "XMLFile"}
        For iCtr As Integer = 0 To DLProps.Length - 1
            If eleSource.GetAttribute(DLProps(iCtr)) <> "" Then
                eleNewDL.SetAttribute(DLProps(iCtr), eleSource.GetAttribute(DLProps(iCtr)))
            End If
        Next

        Dim nodes As XmlNodeList = eleSource.ChildNodes
        Dim eleNode As XmlElement
        For Each eleNode In nodes
            eleNewDL.AppendChild(eleNode.CloneNode(True))
        Next
    End Sub

    Shared Sub subRemoveSecuredElements(ByRef xmlDef As XmlDocument)
        Dim eleDef As XmlElement = xmlDef.DocumentElement
        subRemoveSecuredElements(eleDef)
    End Sub

    ''' <summary>
    ''' Strips from the definition every descendant whose SecurityRightID the current user fails,
    ''' using the same any/all syntax as UserHasRight.
    ''' </summary>
    Shared Sub subRemoveSecuredElements(ByRef eleDef As XmlElement)
        If eleDef Is Nothing Then
            Exit Sub
        End If

        Dim bChanged As Boolean = False

        ' remove any elements that the user shouldn't see
        Dim eleNode As XmlElement
        ' The XPath already excludes empty IDs, so the length test below always passes for these
        ' nodes.
        Dim nodes As XmlNodeList = eleDef.SelectNodes(".//*[@SecurityRightID and not(@SecurityRightID='')]")
        For iProp As Integer = 0 To nodes.Count - 1
            eleNode = nodes(iProp)
            Dim sSecurityRightID As String = eleNode.GetAttribute("SecurityRightID")
            If (sSecurityRightID.Length > 0) AndAlso Not UserHasRight(sSecurityRightID) Then
                ' Before it is removed, an element whose name starts with "Allowed" leaves a True
                ' flag in the request's Items under that element name, so later code in the same
                ' request can tell it was denied.
                If eleNode.Name.StartsWith("Allowed") Then
                    HttpContext.Current.Items(eleNode.Name) = True
                End If
                eleNode.ParentNode.RemoveChild(eleNode)
            End If
        Next
    End Sub


End Class
