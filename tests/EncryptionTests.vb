Imports System.IO
Imports System.Text
Imports Xunit

Public Class EncryptionTests
    ''' <summary>
    ''' The non-ASCII é shows whether each round trip keeps the text's encoding.
    ''' </summary>
    Private Const Definition As String = "<?xml version=""1.0"" encoding=""utf-8""?><Report ID=""é"" />"

    Private Shared Function NewFile() As String
        Dim sFile As String = Path.Combine(NewFolder(), "report.lgx")
        ' File.WriteAllText writes UTF-8 without a byte order mark, so the file's bytes match the
        ' string's UTF-8 encoding.
        File.WriteAllText(sFile, Definition)
        Return sFile
    End Function

    <Fact>
    Public Sub EncryptedFileIsRecognisedAndDecryptsWithoutPassword()
        Dim sFile As String = NewFile()
        ' A plain definition must not be taken for an encrypted one.
        Assert.False(cyrefenEncryption.IsEncrypted(sFile))
        ' With no target path, the encrypted copy is written beside the file with .encrypted
        ' added. The original stays, so its bytes can be compared below.
        Assert.True(cyrefenEncryption.EncryptFile("123456789012345", sFile))
        Assert.True(cyrefenEncryption.IsEncrypted(sFile & ".encrypted"))
        ' The element name must not survive in readable form.
        Assert.DoesNotContain("Report", File.ReadAllText(sFile & ".encrypted"))
        Dim ms As MemoryStream = cyrefenEncryption.DecryptFile(sFile & ".encrypted")
        Assert.Equal(File.ReadAllBytes(sFile), ms.ToArray())
        ' A leading byte order mark (U+FEFF) may begin the decoded text, so it is trimmed before
        ' the comparison.
        Assert.Equal(Definition, cyrefenEncryption.DecryptFileWithEncoding(ms.ToArray()).TrimStart(ChrW(&HFEFF)))
    End Sub

    <Fact>
    Public Sub FileDecryptsInPlaceWithItsPasswordOnly()
        Dim sFile As String = NewFile()
        Dim sEncrypted As String = Path.Combine(Path.GetDirectoryName(sFile), "secret.lgx")
        cyrefenEncryption.EncryptFile("secret", sFile, sEncrypted)
        ' A wrong password must throw, not return False.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() cyrefenEncryption.DecryptFile(sEncrypted, "wrong password"))
        Assert.StartsWith("The password you entered does not match", ex.Message)
        ' The decryption is done in place: loading sEncrypted as XML and reading é back proves
        ' that the file now holds the plain, correctly encoded definition.
        Assert.True(cyrefenEncryption.DecryptFile(sEncrypted, "secret"))
        Dim xml As New Xml.XmlDocument()
        xml.Load(sEncrypted)
        Assert.Equal("é", xml.DocumentElement.GetAttribute("ID"))
    End Sub

    <Fact>
    Public Sub StringsAndDocumentsDecodeBackToText()
        Assert.Equal("pass word", cyrefenEncryption.DecryptByte(cyrefenEncryption.EncryptString("pass word")))
        ' Bytes that were never encrypted give the text "Bad_Password" instead of an exception.
        Assert.Equal("Bad_Password", cyrefenEncryption.DecryptByte(Encoding.UTF8.GetBytes("not encrypted")))
        Dim xml As New Xml.XmlDocument()
        xml.LoadXml("<?xml version=""1.0"" encoding=""utf-8""?><Report ID=""é"" />")
        Assert.Contains("ID=""é""", cyrefenEncryption.DecryptFileWithEncodingXml(xml))
        xml.LoadXml("<?xml version=""1.0"" encoding=""utf-16""?><Report ID=""é"" />")
        ' With a utf-16 declaration, the result must equal the document's OuterXml exactly.
        Assert.Equal(xml.OuterXml, cyrefenEncryption.DecryptFileWithEncodingXml(xml))
        ' Plain ASCII bytes with no declaration decode unchanged.
        Assert.Equal("<a>b</a>", cyrefenEncryption.DecryptFileWithEncoding(Encoding.ASCII.GetBytes("<a>b</a>")))
    End Sub
End Class
