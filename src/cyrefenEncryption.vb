Imports System
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Web


Module cyrefenEncryption

    '==============================
    '        IS ENCRYPTED
    '==============================
    Friend Function IsEncrypted(ByVal FilePath As String) As Boolean
        Dim fs As FileStream = Nothing
        Try
            ' Returns True only when the file exists and begins with the marker EncryptFile
            ' writes; a missing, short or empty file, or any I/O error, gives False.
            If File.Exists(FilePath) Then
                Dim byts() As Byte
                Dim bytesRead As Integer
                Dim UE As UnicodeEncoding
                UE = New UnicodeEncoding()
                fs = New FileStream(FilePath, FileMode.Open, FileAccess.Read)

                ' UnicodeEncoding uses two bytes per character with no byte order mark, so the
                ' seven spaces make a 14-byte buffer, the size of the encoded marker.
                byts = UE.GetBytes("       ")
                bytesRead = fs.Read(byts, 0, byts.Length)
                fs.Close()
                If bytesRead > 0 Then
                    Dim strIn As String
                    strIn = New String(UE.GetChars(byts))
                    Return strIn.Equals("cyrefen")
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
    End Function

    '==============================
    '        Encrypt File
    '==============================
    Friend Function EncryptFile(ByVal Password As String, ByVal FilePath As String, Optional ByVal EncryptedFilePath As String = "", Optional ByVal SuppressErrors As Boolean = False) As Boolean
        Dim fsInput As FileStream
        Dim fsEncrypted As FileStream
        Dim ByteOutStream() As Byte
        Dim byt() As Byte

        ' Both strings are UTF-16 encoded to 16 bytes each, a 128-bit Rijndael key and an IV
        ' matching the default 128-bit block; DecryptToMemoryStream must use the same values.
        Dim key As String = "12345678"
        Dim IV As String = "ABCDEFGH"
        Dim UE As UnicodeEncoding = New UnicodeEncoding
        Dim Key2 As Byte() = UE.GetBytes(key)
        Dim IV2 As Byte() = UE.GetBytes(IV)

        Dim csEncrypted As CryptoStream
        Dim RMCrypto As RijndaelManaged
        Dim TargetPathAndFileName As String

        fsInput = New FileStream(FilePath, FileMode.Open)
        ' The output is first written beside the input, e.g. data.xml becomes data.xml.encrypted.
        TargetPathAndFileName = FilePath & ".encrypted"

        fsEncrypted = New FileStream(TargetPathAndFileName, FileMode.Create)
        'write cyrefen identifier
        byt = UE.GetBytes("cyrefen")
        ' File layout is the 14-byte marker, the TripleDES password block, then the Rijndael
        ' ciphertext of the whole input; readers find the ciphertext by skipping the first two.
        fsEncrypted.Write(byt, 0, byt.Length)
        ' The password block is a multiple of 8 bytes, e.g. 8 bytes for a 5-byte password and 16
        ' for a 10-byte one.
        byt = EncryptString(Password)
        fsEncrypted.Write(byt, 0, byt.Length)
        RMCrypto = New RijndaelManaged()

        csEncrypted = New CryptoStream(fsEncrypted, RMCrypto.CreateEncryptor(Key2, IV2), CryptoStreamMode.Write)
        ReDim ByteOutStream(fsInput.Length - 1)

        fsInput.Read(ByteOutStream, 0, fsInput.Length)

        csEncrypted.Write(ByteOutStream, 0, ByteOutStream.Length)
        fsInput.Close()
        ' Closing the CryptoStream writes the final padded block and also closes fsEncrypted, so
        ' it must happen before the file is moved.
        csEncrypted.Close()
        fsEncrypted.Close()

        ' An existing file at the target is deleted first because File.Move will not overwrite;
        ' with no target the result stays at the .encrypted path.
        If EncryptedFilePath.Length <> 0 Then
            If File.Exists(EncryptedFilePath) Then
                File.Delete(EncryptedFilePath)
            End If
            File.Move(TargetPathAndFileName, EncryptedFilePath)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Turns raw XML bytes into a string, using the encoding named in the XML declaration when one
    ''' is given, otherwise ASCII or UTF-16.
    ''' </summary>
    Friend Function DecryptFileWithEncoding(byts() As Byte) As String
        Dim enc As Encoding
        Dim strEncoding As String = ""
        Dim UE As ASCIIEncoding
        UE = New ASCIIEncoding()
        Dim result As String = UE.GetString(byts)

        'FFFE is the unicode identifier.  Check to see if it is unicode
        'the get string function only grabs the first character. ??
        If result.StartsWith("??<") Then

            ' ASCII decoding turns each byte above 127 into '?', so a UTF-16 little-endian byte
            ' order mark followed by '<' shows up as "??<" and the bytes are decoded as UTF-16.
            Dim unic As UnicodeEncoding = New UnicodeEncoding
            result = unic.GetString(byts)
        End If

        'look for encoding in the XML declaration; if encoding is undefined, return string as is.
        Dim index As Integer = result.ToUpper().IndexOf("ENCODING")
        ' The name is used only when ENCODING comes before the first "?>"; with no "?>" at all
        ' IndexOf gives -1 and the test fails.
        If index > -1 AndAlso index < result.IndexOf("?>") Then
            ' The value lies between the first quote after the word and the next quote of the same
            ' kind, e.g. encoding='utf-8' gives utf-8.
            Dim b As Integer = result.IndexOfAny({""""c, "'"c}, index + 1)
            Dim c As Integer = result.IndexOf(result(b), b + 1)
            strEncoding = result.Substring(b + 1, c - b - 1)
        End If


        If strEncoding.Length > 0 Then
            ' The bytes are decoded again from scratch; GetEncoding throws for a name it does not
            ' recognise.
            enc = System.Text.Encoding.GetEncoding(strEncoding)
            result = enc.GetString(byts)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Same detection as DecryptFileWithEncoding, applied to the document's OuterXml after it is
    ''' turned into UTF-8 bytes.
    ''' </summary>
    Friend Function DecryptFileWithEncodingXml(xDoc As XmlDocument) As String

        Dim encc() As Byte
        Dim enc As Encoding
        Dim strEncoding As String = ""
        Dim UE As ASCIIEncoding
        UE = New ASCIIEncoding()
        encc = Text.Encoding.UTF8.GetBytes(xDoc.OuterXml)
        Dim result As String = UE.GetString(encc)

        'FFFE is the unicode identifier.  Check to see if it is unicode
        'the get string function only grabs the first character. ??
        If result.StartsWith("??<") Then

            Dim unic As UnicodeEncoding = New UnicodeEncoding
            result = unic.GetString(encc)
        End If

        'look for encoding in the XML declaration; if encoding is undefined, return string as is.
        Dim index As Integer = result.ToUpper().IndexOf("ENCODING")
        If index > -1 AndAlso index < result.IndexOf("?>") Then
            Dim b As Integer = result.IndexOfAny({""""c, "'"c}, index + 1)
            Dim c As Integer = result.IndexOf(result(b), b + 1)
            strEncoding = result.Substring(b + 1, c - b - 1)
        End If


        If strEncoding.Length > 0 Then
            enc = System.Text.Encoding.GetEncoding(strEncoding)
            ' The bytes were made as UTF-8 above, whatever encoding the declaration names.
            result = Text.Encoding.UTF8.GetString(encc)
        End If
        Return result
    End Function
    '==============================
    '        Decrypt File
    '==============================
    Friend Function DecryptFile(ByVal FilePath As String) As MemoryStream
        Dim UE As UnicodeEncoding = New UnicodeEncoding

        Dim MS As MemoryStream
        Dim fs As FileStream
        Dim cyrefenIdentifier As Byte()
        Dim blankPass As Byte()
        Dim tmpByte As Byte()
        Dim byt() As Byte
        Dim tmpFileSize As Long

        ' Opens read-only; the stored password block is skipped without being checked, so no
        ' password is needed.
        fs = New FileStream(FilePath, FileMode.Open, FileAccess.Read)

        'get the "cyrefen" identifier
        'XML that is set to encrypted stores the cyrefen identifier then crypted password
        'the uses will not input a password.
        cyrefenIdentifier = UE.GetBytes("cyrefen")
        ' A 15-character string is 15 UTF-8 bytes, padded to 16, so this assumes a 16-byte stored
        ' block, which EncryptFile writes for passwords of 8 to 15 UTF-8 bytes.
        blankPass = EncryptString("123456789012345")

        ' E.g. a 1,000-byte file gives 1000 - 16 - 14 = 970 bytes of ciphertext.
        tmpFileSize = fs.Length - blankPass.Length - cyrefenIdentifier.Length
        ReDim tmpByte(tmpFileSize - 1)
        ReDim byt(blankPass.Length - 1)
        fs.Position = cyrefenIdentifier.Length
        fs.Read(byt, 0, blankPass.Length)
        fs.Read(tmpByte, 0, tmpFileSize)
        fs.Close()

        MS = DecryptToMemoryStream(tmpByte)
        ' DecryptToMemoryStream leaves the position at the end, so it is rewound before return.
        MS.Position = 0
        Return MS
    End Function

    '==============================
    'Decrypt file, password provided
    '==============================
    Friend Function DecryptFile(ByVal FilePath As String, ByVal Password As String) As Boolean
        'this function decrypts what follows the given password's block, then saves it as XML
        Dim TargetPathAndFileName As String
        TargetPathAndFileName = FilePath
        Dim fs As FileStream
        Dim cyrefenIdentifier As Byte()
        Dim passwordCheck As Byte()
        Dim tmpByte As Byte()
        Dim byt() As Byte
        Dim tmpFileSize As Long
        Dim decryptPasswordCheck As String
        Dim UE As UnicodeEncoding = New UnicodeEncoding
        cyrefenIdentifier = UE.GetBytes("cyrefen")
        ' The block length comes from the entered password, e.g. 8 bytes for a 5-byte one; if it
        ' differs from the stored block's length the slice is misaligned and the check below
        ' fails.
        passwordCheck = EncryptString(Password)
        fs = New FileStream(FilePath, FileMode.Open, FileAccess.Read)
        tmpFileSize = fs.Length - passwordCheck.Length - cyrefenIdentifier.Length
        ReDim tmpByte(tmpFileSize - 1)
        ReDim byt(passwordCheck.Length - 1)
        fs.Position = cyrefenIdentifier.Length
        fs.Read(byt, 0, passwordCheck.Length)
        fs.Read(tmpByte, 0, tmpFileSize)
        fs.Close()
        ' DecryptByte returns "Bad_Password" when decryption fails, so the comparison then fails.
        decryptPasswordCheck = DecryptByte(byt)

        If decryptPasswordCheck.Equals(Password) Then   'password ok; proceed
            Dim MS As MemoryStream = DecryptToMemoryStream(tmpByte)
            MS.Position = 0
            Dim xDoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            ' The decrypted XML is loaded and saved over FilePath, replacing the encrypted file
            ' with plain XML.
            xDoc.Load(MS)
            xDoc.Save(FilePath)
            Return True
        Else
            Throw New Exception("The password you entered does not match the encryption password stored with the file " & FilePath & ".")
        End If

    End Function

    '==============================
    '       decrypt to stream
    '==============================
    Private Function DecryptToMemoryStream(ByVal bytArray() As Byte) As Stream
        Dim _fileSize As Long = bytArray.Length
        Dim bytIn As Integer

        Dim MS As MemoryStream

        Dim RMCrypto As RijndaelManaged
        Dim CSDecrypted As CryptoStream
        Dim UE As UnicodeEncoding = New UnicodeEncoding
        Dim Key2 As Byte() = UE.GetBytes("12345678")
        Dim IV2 As Byte() = UE.GetBytes("ABCDEFGH")


        ' CryptoStream in Read mode decrypts as bytes are pulled and strips the padding at the
        ' end; a wrong key or damaged data raises a CryptographicException there.
        MS = New MemoryStream(bytArray, 0, _fileSize)
        RMCrypto = New RijndaelManaged()
        CSDecrypted = New CryptoStream(MS, RMCrypto.CreateDecryptor(Key2, IV2), CryptoStreamMode.Read)

        Dim fmsOutput As MemoryStream
        fmsOutput = New MemoryStream
        bytIn = CSDecrypted.ReadByte
        Do Until bytIn = -1
            fmsOutput.WriteByte(CByte(bytIn))
            bytIn = CSDecrypted.ReadByte
        Loop
        MS.Close()
        CSDecrypted.Close()
        ' The returned stream is positioned at its end, so callers set Position to 0 before
        ' reading.
        Return fmsOutput


    End Function


    '==============================
    '       Encrypt string
    '==============================
    Friend Function EncryptString(ByVal plainText As String) As Byte()
        Dim UTE As UTF8Encoding = New UTF8Encoding
        Dim byteImput() As Byte
        Dim byteOutput() As Byte
        byteImput = UTE.GetBytes(plainText)
        Dim provider As TripleDESCryptoServiceProvider
        Dim transform As ICryptoTransform
        Dim stream As MemoryStream
        Dim cryptoStream As CryptoStream
        provider = New TripleDESCryptoServiceProvider()
        ' A 24-byte key gives three-key TripleDES and the 8-byte IV matches its 64-bit block;
        ' DecryptByte must use the same pair.
        Dim key As Byte() = UTE.GetBytes("ABCDEFGHIJKLMNOPQRSTUVWX")
        Dim vector As Byte() = UTE.GetBytes("12345678")
        transform = provider.CreateEncryptor(key, vector)
        stream = New MemoryStream()
        cryptoStream = New CryptoStream(stream, transform, CryptoStreamMode.Write)
        cryptoStream.Write(byteImput, 0, byteImput.Length)
        ' FlushFinalBlock writes the padded last block (default CBC with PKCS7), so 15 input bytes
        ' give 16 and 16 give 24.
        cryptoStream.FlushFinalBlock()
        stream.Position = 0
        ReDim byteOutput(stream.Length - 1)
        stream.Read(byteOutput, 0, CInt(stream.Length))
        cryptoStream.Close()

        Return byteOutput

    End Function
    '==============================
    '       Decrypt Pass Len Enc
    '==============================
    Friend Function DecryptByte(ByVal inputInBytes As Byte()) As String
        ' Reverses EncryptString with the same key and IV and decodes the result as UTF-8.
        Try
            Dim c As UTF8Encoding = New UTF8Encoding
            Dim provider As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider
            Dim key As Byte() = c.GetBytes("ABCDEFGHIJKLMNOPQRSTUVWX")
            Dim vector As Byte() = c.GetBytes("12345678")
            Dim transform As ICryptoTransform = provider.CreateDecryptor(key, vector)
            Dim stream As MemoryStream = New MemoryStream()
            Dim cryptoStream As CryptoStream = New CryptoStream(stream, transform, CryptoStreamMode.Write)
            cryptoStream.Write(inputInBytes, 0, inputInBytes.Length)
            ' Padding is checked here, so input of the wrong length or made with other keys throws
            ' in most cases.
            cryptoStream.FlushFinalBlock()
            stream.Position = 0
            Dim byteOutput(stream.Length - 1) As Byte
            stream.Read(byteOutput, 0, stream.Length)
            cryptoStream.Close()


            Dim U As UTF8Encoding
            U = New UTF8Encoding
            Return U.GetString(byteOutput)

        Catch ex As Exception
            ' Any failure gives this fixed string, which callers compare with the password instead
            ' of catching an exception.
            Return "Bad_Password"

        End Try
    End Function

End Module
