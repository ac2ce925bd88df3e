Imports System.Web
Imports System.Xml
Imports Xunit

Public Class SecurityTests

    ''' <summary>
    ''' The request used by every test here: security on, rights taken from roles as well, the
    ''' user's own right "View", and "Admin" and "Edit" in rdAppRights.
    ''' </summary>
    Private Shared Function SecureRequest() As HttpContext
        Dim ctx As HttpContext = NewRequest()
        ctx.Session("rdSecurityEnabled") = True
        ctx.Session("rdRightsFromRoles") = True
        ctx.Session("rdUseSecurekeyRight") = False
        ctx.Session("rdUserRights") = "View"
        ctx.Session("rdAppRights") = New ArrayList From {"Admin", "Edit"}
        Return ctx
    End Function

    <Fact>
    Public Sub UserHasRightFromOwnRightsAndRightsFromRoles()
        Dim ctx As HttpContext = SecureRequest()
        Assert.True(rdSecurity.UserHasRight("View"))
        Assert.True(rdSecurity.UserHasRight("Admin"))
        Assert.False(rdSecurity.UserHasRight("Delete"))
        ' "Delete, Edit" passes because Edit comes from the roles, even though Delete is missing.
        ' An empty right is granted as well.
        Assert.True(rdSecurity.UserHasRight("Delete, Edit"))
        Assert.True(rdSecurity.UserHasRight(""))
        Assert.True(rdSecurity.UserHasRight("View|Admin"))
        ' UserHasAllRights needs every listed right, and Delete is not held.
        Assert.False(rdSecurity.UserHasAllRights("View|Delete"))
        ' Once rights from roles are switched off, only the session's own "View" counts, so Admin
        ' is refused.
        ctx.Session("rdRightsFromRoles") = False
        Assert.False(rdSecurity.UserHasRight("Admin"))
        ' With security disabled, any right is granted, even one the user lacks.
        ctx.Session("rdSecurityEnabled") = False
        Assert.True(rdSecurity.UserHasRight("Delete"))
    End Sub

    <Fact>
    Public Sub SecuredElementsTheUserMayNotSeeAreRemoved()
        Dim ctx As HttpContext = SecureRequest()
        Dim xmlDef As New XmlDocument()
        ' Label "b" and the AllowedExport element need "Delete", which the user lacks. Label "c"
        ' has an empty right and is expected to stay.
        xmlDef.LoadXml("<Report><Label ID=""a"" SecurityRightID=""View"" /><Label ID=""b"" SecurityRightID=""Delete"" />" & _
                       "<AllowedExport SecurityRightID=""Delete"" /><Label ID=""c"" SecurityRightID="""" /></Report>")
        rdSecurity.subRemoveSecuredElements(xmlDef)
        Assert.Equal("<Report><Label ID=""a"" SecurityRightID=""View"" /><Label ID=""c"" SecurityRightID="""" /></Report>", xmlDef.OuterXml)
        ' Removing AllowedExport is expected to leave True in the request's Items under
        ' "AllowedExport".
        Assert.Equal(True, ctx.Items("AllowedExport"))
    End Sub

    <Fact>
    Public Sub DefinitionWithoutTheReportRightIsRefused()
        Dim ctx As HttpContext = SecureRequest()
        ' The definition check expects an rdSecurity object in the session under "rdSecurity".
        ctx.Session("rdSecurity") = New rdSecurity()
        Dim xmlDef As New XmlDocument()
        xmlDef.LoadXml("<Report SecurityReportRightID=""Delete"" />")
        ' A report right the user lacks must throw with the exact message asserted next.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() rdSecurityUtil.subCheckDefinitionSecurityRights(xmlDef, New rdState()))
        Assert.Equal("You do not have access rights to view this report.", ex.Message)
        xmlDef.DocumentElement.SetAttribute("SecurityReportRightID", "View")
        ' With the report right set to one the user holds, the same check must not throw.
        rdSecurityUtil.subCheckDefinitionSecurityRights(xmlDef, New rdState())
        ' A redirect needs the application host's request.
        Assert.Equal("/denied.aspx", Host().RedirectForMissingRight("/denied.aspx"))
    End Sub

    <Fact>
    Public Sub PasswordHashesAreStableBracketedAndCut()
        Dim security As New rdSecurity()
        Dim sHash As String = security.sGetPasswordHash("secret")
        ' The hash is expected to be 18 Base64 characters inside square brackets, 20 characters in
        ' all. It stays the same across calls and differs when only the letter case of the input
        ' changes.
        Assert.Matches("^\[[A-Za-z0-9+/=]{18}\]$", sHash)
        Assert.Equal(sHash, security.sGetPasswordHash("secret"))
        Assert.NotEqual(sHash, security.sGetPasswordHash("secreT"))
        Dim sHash100 As String = rdSecurity.sGetPasswordHash100("a much longer password than the short hash keeps")
        Assert.Equal(100, sHash100.Length)
        ' The 100-character form begins with the same first 19 characters, the bracket plus the 18
        ' hash characters, as the short hash of the same password.
        Assert.StartsWith(sHash.Substring(0, 19), rdSecurity.sGetPasswordHash100("secret"))
        security.UserRoles.AddRange({"Admin", "Edit"})
        ' Roles are joined with a comma and no space.
        Assert.Equal("Admin,Edit", security.UserRolesString)
    End Sub

    <Fact>
    Public Sub OldSecurityElementsBecomeDataLayers()
        Dim xml As New XmlDocument()
        ' Old typed elements carry their data source in attributes on themselves. The NT UserRoles
        ' is expected to stay as it is.
        xml.LoadXml("<Security><UserRoles Type=""SQL"" ID=""roles"" ConnectionID=""db"" Command=""select role""><Parameter /></UserRoles>" & _
                    "<UserRoles Type=""NT"" ID=""nt"" /><Rights><Right Type=""XMLFile"" ID=""r1"" XMLFile=""r.xml"" /></Rights>" & _
                    "<AuthenticationRule Type=""SQL"" ID=""auth"" Command=""select 1"" /></Security>")
        Dim eleSecurity As XmlElement = xml.DocumentElement
        ' A Visual Basic statement cannot begin with New, so Call is used to invoke the method on
        ' a new instance.
        Call New rdSecurity().subConvertOldDataLayers(eleSecurity)
        ' Each converted element keeps only its ID and gains a DataLayer child with the remaining
        ' attributes, children, and an ID prefixed "dl". A Right becomes RightFromRole. The
        ' converted top-level elements end up after the untouched ones.
        Assert.Equal("<Security><UserRoles Type=""NT"" ID=""nt"" /><Rights>" & _
                     "<RightFromRole ID=""r1""><DataLayer Type=""XMLFile"" ID=""dlr1"" XMLFile=""r.xml"" /></RightFromRole></Rights>" & _
                     "<UserRoles ID=""roles""><DataLayer Type=""SQL"" ID=""dlroles"" ConnectionID=""db"" Command=""select role""><Parameter /></DataLayer></UserRoles>" & _
                     "<AuthenticationRule ID=""auth""><DataLayer Type=""SQL"" ID=""dlauth"" Command=""select 1"" /></AuthenticationRule></Security>", xml.OuterXml)
    End Sub

    <Fact>
    Public Sub ExpiredSessionGetsTheRefreshAnswer()
        ' A fresh request has no rdSecurity in the session, which stands for an expired session.
        Dim ctx As HttpContext = NewRequest()
        rdSecurity.subVerifySecurityForAjax()
        Assert.StartsWith("text/xml", ctx.Response.ContentType)
        ' Flush pushes the response into the Output writer that NewRequest set up, so the written
        ' body can be read back.
        ctx.Response.Flush()
        Assert.EndsWith("<DIV rdAjaxCommand=""RequestRefreshPage"" />", Output.ToString())
        ctx = NewRequest()
        ' With rdSecurity present, the check is expected to write nothing.
        ctx.Session("rdSecurity") = New rdSecurity()
        rdSecurity.subVerifySecurityForAjax()
        ctx.Response.Flush()
        Assert.Equal("", Output.ToString())
    End Sub
End Class
