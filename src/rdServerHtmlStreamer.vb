' Holds an HTML document as bytes in an input stream and edits it by copying. Each edit appends
' slices of the input and new UTF-8 text to a lazily created output stream, then
' SwapOutputToInputStream makes that output the new input. Positions everywhere are byte offsets
' into the current input, found by BinarySearch, which scans the UTF-8 bytes of a search string
' one byte at a time. The output is a MemoryStream when the input is shorter than
' MemoryStreamLimit, and otherwise a GUID-named .txt file in the working path. A file behind the
' input, including one opened by the first constructor, is deleted at the next swap. Callers that
' use AppendString or AppendSubStream directly must finish with SwapOutputToInputStream, or the
' next edit keeps writing into the same output.
Imports System.Web

Public Class rdServerHtmlStreamer
    ''' <summary>
    ''' Byte length below which the output is kept in memory. It is zero until set, so by default
    ''' every output goes to a file, and it is reset to zero if a MemoryStream cannot be allocated.
    ''' </summary>
    Friend MemoryStreamLimit As Int32
    Friend InputStream As IO.Stream
    ''' <summary>
    ''' Nothing between edits: EstablishOutputStream creates it and SwapOutputToInputStream clears
    ''' it.
    ''' </summary>
    Friend OutputStream As IO.Stream
    ''' <summary>
    ''' The typed fields record whether each stream is memory or file backed, which decides how
    ''' SwapOutputToInputStream releases the old input.
    ''' </summary>
    Private mInputMemoryStream As IO.MemoryStream
    Private mInputFileStream As IO.FileStream
    Private mOutputMemoryStream As IO.MemoryStream
    Private mOutputFileStream As IO.FileStream
    ''' <summary>
    ''' Folder that receives output files.
    ''' </summary>
    Private msWorkingPath As String

    ''' <summary>
    ''' Arrays sized with this constant have 1025 elements, because VB array bounds are upper
    ''' indexes, while reads ask for at most 1024 bytes.
    ''' </summary>
    Private Const BUFFER_SIZE As Int32 = 1024

    ''' <summary>
    ''' Opens the file read-only with read sharing. It is deleted by the first
    ''' SwapOutputToInputStream.
    ''' </summary>
    Public Sub New(ByVal Filename As String, ByVal sWorkingPath As String)
        msWorkingPath = sWorkingPath
        mInputFileStream = New IO.FileStream(Filename,
                                             IO.FileMode.Open,
                                             IO.FileAccess.Read,
                                             IO.FileShare.Read)
        InputStream = mInputFileStream
    End Sub
    ''' <summary>
    ''' A stream whose type name is not exactly "MemoryStream" is stored in the FileStream field, so
    ''' it must be a FileStream. A subclass of MemoryStream also takes that path, since only the
    ''' name is compared.
    ''' </summary>
    Public Sub New(ByVal str As IO.Stream, ByVal sWorkingPath As String)
        msWorkingPath = sWorkingPath
        If str.GetType.Name = "MemoryStream" Then
            mInputMemoryStream = str
            InputStream = mInputMemoryStream
        Else
            mInputFileStream = str
            InputStream = mInputFileStream
        End If
    End Sub

    ''' <summary>
    ''' Input length in bytes, narrowed to Int32, so an input of 2 GB or more cannot be represented
    ''' here.
    ''' </summary>
    Public ReadOnly Property Length() As Int32
        Get
            Length = InputStream.Length
        End Get
    End Property

    ''' <summary>
    ''' Creates the output only when none is open, so repeated appends before a swap share one
    ''' output. The memory stream is presized to the input length as a capacity guess.
    ''' </summary>
    Friend Sub EstablishOutputStream()
        If IsNothing(OutputStream) Then
            If InputStream.Length < MemoryStreamLimit Then
                Try
                    mOutputMemoryStream = New IO.MemoryStream(InputStream.Length)
                    OutputStream = mOutputMemoryStream
                Catch ex As Exception
                    ' Forcing the limit to zero makes the recursive call take the file branch, so
                    ' the recursion goes at most one level deep.
                    MemoryStreamLimit = 0
                    EstablishOutputStream()
                End Try
            Else
                Dim Filename As String
                ' Paths containing "rdDownload" get "rdDL" plus the session ID before the GUID,
                ' which needs HttpContext.Current with a session. For example, session "abc" gives
                ' rdDLabc followed by a GUID and .txt.
                If msWorkingPath.Contains("rdDownload") Then
                    Dim str As String = HttpContext.Current.Session.SessionID
                    Filename = msWorkingPath & IO.Path.DirectorySeparatorChar &
                                          "rdDL" & str & Guid.NewGuid.ToString & ".txt"

                Else
                    Filename = msWorkingPath & IO.Path.DirectorySeparatorChar &
                                          Guid.NewGuid.ToString & ".txt"
                End If
                ' FileMode.Create overwrites any file of that name, and read sharing lets readers
                ' open it while it is written.
                mOutputFileStream = New IO.FileStream(Filename, IO.FileMode.Create,
                                                          IO.FileAccess.Write,
                                                          IO.FileShare.Read)
                OutputStream = mOutputFileStream
            End If
        End If
    End Sub

    ''' <summary>
    ''' The old input is released first. A memory input is simply dropped, while a file input is
    ''' disposed and its file deleted, with errors from either step ignored.
    ''' </summary>
    Friend Sub SwapOutputToInputStream()
        If Not IsNothing(mInputMemoryStream) Then
            mInputMemoryStream = Nothing
        Else
            Dim sLastInputFilename As String
            sLastInputFilename = mInputFileStream.Name
            Try
                mInputFileStream.Dispose()
            Catch ex As Exception

            End Try

            Try
                IO.File.Delete(sLastInputFilename)
            Catch ex As Exception

            End Try
        End If

        ' Flushing before the type test makes buffered bytes reach the stream that becomes the new
        ' input. A memory output is reused with its position left at the end, which works because
        ' every method that reads sets Position first.
        OutputStream.Flush()
        If OutputStream.GetType.Name = "MemoryStream" Then
            mInputMemoryStream = mOutputMemoryStream
            InputStream = mInputMemoryStream
            mInputFileStream = Nothing
        Else
            ' A file output is closed so its writes are complete, then reopened read-only under
            ' the same name with a 1024-byte buffer.
            OutputStream.Close()
            OutputStream.Dispose()
            Dim sFilename As String = mOutputFileStream.Name
            mInputFileStream = New IO.FileStream(sFilename,
                                                  IO.FileMode.Open,
                                                  IO.FileAccess.Read,
                                                  IO.FileShare.Read,
                                                  BUFFER_SIZE)
            InputStream = mInputFileStream
            mInputMemoryStream = Nothing
        End If
        ' Clearing OutputStream makes the next EstablishOutputStream start a fresh output.
        OutputStream = Nothing
    End Sub

    ''' <summary>
    ''' Replaces every non-overlapping match, scanning from the end of the previous match, and
    ''' always swaps, even with no match. For example, replacing "b" with "XY" in "abcabc" copies
    ''' "a", writes "XY", copies "ca", writes "XY", then copies "c", giving "aXYcaXYc".
    ''' </summary>
    Friend Sub Replace(ByVal sOldValue As String, ByVal sNewValue As String)
        Dim i As Int32
        Dim iIndex As Int32
        iIndex = 0
        i = 0
        Do
            i = IndexOf(sOldValue, iIndex)
            If i <> -1 Then
                AppendSubStream(iIndex, i - iIndex)
                AppendString(sNewValue)
                ' Offsets are bytes, so the match is skipped by its UTF-8 length.
                iIndex = i + System.Text.Encoding.UTF8.GetByteCount(sOldValue)
            Else
                ' With no further match, the rest is copied, since the default Length means up to
                ' the end.
                AppendSubStream(iIndex)
                Exit Do
            End If
        Loop
        SwapOutputToInputStream()
    End Sub

    Friend Function CountOf(ByVal sOldValue As String) As Int32
        'This function returns the number of times that sOldValue
        'exists in the html document.
        Dim iIndex, LastIndex As Int32
        CountOf = 0
        iIndex = 0
        LastIndex = 0
        Do
            iIndex = IndexOf(sOldValue, LastIndex)
            If iIndex = -1 Then
                Exit Do
            End If
            CountOf = CountOf + 1
            ' Matches are counted without overlap: "aa" occurs twice in "aaaa", at 0 and 2.
            LastIndex = iIndex + System.Text.Encoding.UTF8.GetByteCount(sOldValue)
        Loop
    End Function

    ''' <summary>
    ''' Copies the bytes before iIndex, then the new text, then the rest. Passing Length as the
    ''' count suffices because copying stops at the end of the input.
    ''' </summary>
    Friend Sub Insert(ByVal iIndex As Int32, ByVal sInsertString As String)
        AppendSubStream(0, iIndex)
        AppendString(sInsertString)
        AppendSubStream(iIndex, Length)
        SwapOutputToInputStream()
    End Sub

    ''' <summary>
    ''' Drops slength bytes at startPos. For example, Remove(2, 3) on "abcdefg" copies "ab" and then
    ''' "fg", leaving "abfg".
    ''' </summary>
    Friend Sub Remove(ByVal startPos As Int32, ByVal slength As Int32)
        AppendSubStream(0, startPos)
        AppendSubStream(startPos + slength, Length)
        SwapOutputToInputStream()
    End Sub

    ''' <summary>
    ''' Nothing writes nothing and creates no output. Text is encoded as UTF-8 without a byte-order
    ''' mark.
    ''' </summary>
    Friend Sub AppendString(ByVal sValue As String)
        If IsNothing(sValue) Then Exit Sub
        EstablishOutputStream()
        Dim baOutputBuffer() As Byte
        baOutputBuffer = System.Text.Encoding.UTF8.GetBytes(sValue)
        OutputStream.Write(baOutputBuffer, 0, baOutputBuffer.Length)
    End Sub
    ''' <summary>
    ''' Copies up to Length bytes from StartIndex in chunks of at most 1024, stopping early at the
    ''' end of the input. The input position is restored afterwards so a caller's own position is
    ''' kept. A zero Length returns before any output is created.
    ''' </summary>
    Friend Sub AppendSubStream(ByVal StartIndex As Int32, Optional ByVal Length As Int32 = Int32.MaxValue)
        If Length = 0 Then Exit Sub
        If Length < 0 Then Throw New Exception("Length cannot be less than 0.")

        EstablishOutputStream()


        Dim iSavePos As Int32
        iSavePos = InputStream.Position
        InputStream.Position = StartIndex
        Dim baInputBuffer(BUFFER_SIZE) As Byte
        Dim iBytesRead, iRequestSize As Int32
        iRequestSize = IIf(Length < BUFFER_SIZE, Length, BUFFER_SIZE)
        iBytesRead = InputStream.Read(baInputBuffer, 0, iRequestSize)
        While iBytesRead > 0 And Length > 0
            OutputStream.Write(baInputBuffer, 0, iBytesRead)
            Length = Length - iBytesRead
            iRequestSize = IIf(Length < BUFFER_SIZE, Length, BUFFER_SIZE)
            iBytesRead = InputStream.Read(baInputBuffer, 0, iRequestSize)
        End While
        InputStream.Position = iSavePos
    End Sub

    ''' <summary>
    ''' Decodes Length bytes from StartIndex as UTF-8 and leaves the position after them. If the
    ''' input ends first, the unfilled buffer stays zero and decodes as NUL characters. A slice that
    ''' cuts a multi-byte character yields replacement characters.
    ''' </summary>
    Friend Function SubString(ByVal StartIndex As Int32, ByVal Length As Int32) As String
        If Length = 0 Then Return ""
        If Length < 1 Then Throw New Exception("Length cannot be less than 1.")

        SubString = ""
        Dim baBuffer(Length - 1) As Byte
        InputStream.Position = StartIndex
        InputStream.Read(baBuffer, 0, Length)
        SubString = System.Text.Encoding.UTF8.GetString(baBuffer)
    End Function

    ''' <summary>
    ''' Takes the rest of the input from StartIndex, using the length of whichever input field is
    ''' set.
    ''' </summary>
    Friend Function SubString(ByVal StartIndex As Int32) As String
        Dim iLength As Int32
        'Get length
        If Not IsNothing(mInputMemoryStream) Then iLength = mInputMemoryStream.Length Else iLength = mInputFileStream.Length
        SubString = SubString(StartIndex, iLength - StartIndex)
    End Function

    ''' <summary>
    ''' Each call builds a new BinarySearch over the current input, so it sees the latest swapped
    ''' stream. The position is left just after the match, or at the end.
    ''' </summary>
    Friend Function IndexOf(ByVal Search As String, Optional ByVal StartIndex As Int32 = 0) As Int32
        Dim mySearch As New BinarySearch
        mySearch.stream = InputStream
        IndexOf = mySearch.Search(Search, StartIndex)
    End Function

    ''' <summary>
    ''' Scans forward from 0 and remembers each non-overlapping match that starts before endIndex.
    ''' With "ab" in "abab" and endIndex 2, the matches are at 0 and 2, so it returns 0.
    ''' </summary>
    Friend Function LastIndexOf(ByVal Search As String, Optional ByVal endIndex As Int32 = Int32.MaxValue) As Int32
        Dim iStartIndex, iLastIndexOf, iIndex As Integer
        iStartIndex = 0
        iIndex = 0
        iLastIndexOf = -1
        Do
            iIndex = IndexOf(Search, iStartIndex)
            If Not (iIndex <> -1 And iIndex < endIndex) Then Exit Do
            iStartIndex = iIndex + System.Text.Encoding.UTF8.GetByteCount(Search)
            iLastIndexOf = iIndex
        Loop
        ' Returns -1 when no match lies before endIndex.
        Return iLastIndexOf
    End Function

    ''' <summary>
    ''' Works on decoded lines, not byte offsets. Pairs are applied in row order, so later pairs see
    ''' earlier results, and each line is written back with WriteLine. Line breaks therefore become
    ''' Environment.NewLine, the last line always ends with one, and the Encoding.UTF8 writer puts a
    ''' byte-order mark at the start of the output.
    ''' </summary>
    Friend Sub ReplaceStrings(ByVal ReplacementPairs(,) As String)
        EstablishOutputStream()
        ' The reader and writer are not disposed, because disposing them would close InputStream
        ' and OutputStream before the swap.
        Dim iStreamReader As New IO.StreamReader(InputStream)
        Dim iStreamWriter As New IO.StreamWriter(OutputStream, System.Text.Encoding.UTF8)

        ' Rewinding after creating the reader is enough, since it has not buffered anything yet.
        InputStream.Position = 0
        Dim lineLength As Int32
        Dim i As Int32
        Do While iStreamReader.Peek() <> -1
            Dim temp As String = iStreamReader.ReadLine()
            lineLength = temp.Length
            ' Empty lines skip the pair loop, and a nonzero length counts as True.
            If lineLength Then
                For i = 0 To UBound(ReplacementPairs, 1)
                    If temp.IndexOf(ReplacementPairs(i, 0)) <> -1 Then temp = temp.Replace(ReplacementPairs(i, 0), ReplacementPairs(i, 1))
                Next i
            End If
            iStreamWriter.WriteLine(temp)
        Loop
        iStreamWriter.Flush()
        SwapOutputToInputStream()
    End Sub

    ''' <summary>
    ''' Same as ReplaceStrings, but the output uses Encoding.Unicode, which is UTF-16 little-endian
    ''' with a byte-order mark.
    ''' </summary>
    Friend Sub ReplaceStrings1(ByVal ReplacementPairs(,) As String)
        EstablishOutputStream()
        Dim iStreamReader As New IO.StreamReader(InputStream)
        Dim iStreamWriter As New IO.StreamWriter(OutputStream, System.Text.Encoding.Unicode)

        InputStream.Position = 0
        Dim lineLength As Int32
        Dim i As Int32
        Do While iStreamReader.Peek() <> -1
            Dim temp As String = iStreamReader.ReadLine()
            lineLength = temp.Length
            If lineLength Then
                For i = 0 To UBound(ReplacementPairs, 1)
                    If temp.IndexOf(ReplacementPairs(i, 0)) <> -1 Then temp = temp.Replace(ReplacementPairs(i, 0), ReplacementPairs(i, 1))
                Next i
            End If
            iStreamWriter.WriteLine(temp)
        Loop
        iStreamWriter.Flush()
        SwapOutputToInputStream()
    End Sub

    ''' <summary>
    ''' Same line-based replacement, with the output encoding looked up by name through
    ''' Encoding.GetEncoding, which throws for an unknown name.
    ''' </summary>
    Friend Sub ReplaceStringPairs(ByVal ReplacementPairs(,) As String, ByVal sEncoding As String)
        EstablishOutputStream()

        Dim iStreamReader As New IO.StreamReader(InputStream)
        Dim iStreamWriter As New IO.StreamWriter(OutputStream, System.Text.Encoding.GetEncoding(sEncoding))

        InputStream.Position = 0
        Dim lineLength As Int32
        Dim i As Int32
        Do While iStreamReader.Peek() <> -1
            Dim temp As String = iStreamReader.ReadLine()
            lineLength = temp.Length
            If lineLength Then
                For i = 0 To UBound(ReplacementPairs, 1)
                    If temp.IndexOf(ReplacementPairs(i, 0)) <> -1 Then temp = temp.Replace(ReplacementPairs(i, 0), ReplacementPairs(i, 1))
                Next i
            End If
            iStreamWriter.WriteLine(temp)

        Loop
        iStreamWriter.Flush()
        SwapOutputToInputStream()
    End Sub
    ''' <summary>
    ''' Rewrites each bare "&amp;" as the marker "{*amp;*}", which XSLDeCompliant turns back into
    ''' "&amp;".
    ''' </summary>
    Friend Sub XSLCompliant()
        Dim iIndex, iLastIndexOf As Int32
        iLastIndexOf = 0
        iIndex = 0
        Do
            iIndex = IndexOf("&", iLastIndexOf)
            If iIndex <> -1 Then
                AppendSubStream(iLastIndexOf, iIndex - iLastIndexOf)
                Dim chSuspect As String
                ' Ten bytes are enough to test for "&amp;". Near the end of the input, the shorter
                ' tail is padded with NUL characters, which do not match.
                chSuspect = SubString(iIndex, 10)
                ' An existing "&amp;" keeps its "&", and "amp;" is copied on the next pass. For
                ' example, "a&b&amp;c" becomes "a{*amp;*}b&amp;c".
                If chSuspect.StartsWith("&amp;") Then
                    AppendString("&")
                    iLastIndexOf = iIndex + 1
                Else
                    AppendString("{*amp;*}")
                    iLastIndexOf = iIndex + "&".Length
                End If
            Else
                AppendSubStream(iLastIndexOf)
                Exit Do
            End If

        Loop
        SwapOutputToInputStream()
    End Sub

    ''' <summary>
    ''' Keeps the bytes before retainPos plus slength bytes from startPos, and drops the rest. For
    ''' example, retainPos 3, startPos 10 and slength 5 keep bytes 0 to 2 and 10 to 14.
    ''' </summary>
    Friend Sub Remove1(ByVal retainPos As Int32, ByVal startPos As Int32, ByVal slength As Int32)
        AppendSubStream(0, retainPos)
        AppendSubStream(startPos, slength)
        SwapOutputToInputStream()
    End Sub

    ''' <summary>
    ''' Turns each "{*apos;*}", "{*quot;*}", "{*gt;*}", "{*lt;*}" and "{*amp;*}" back into its
    ''' character. Ten bytes are read at each "{*", which covers the longest nine-byte marker.
    ''' </summary>
    Friend Sub XSLDeCompliant()
        Dim iIndex, iLastIndexOf As Int32
        iLastIndexOf = 0
        iIndex = 0
        Do
            iIndex = IndexOf("{*", iLastIndexOf)
            If iIndex <> -1 Then
                AppendSubStream(iLastIndexOf, iIndex - iLastIndexOf)
                Dim StringSuspect As String
                StringSuspect = SubString(iIndex, 10)
                If StringSuspect.StartsWith("{*apos;*}") Then
                    AppendString("'")
                    iLastIndexOf = iIndex + "{*apos;*}".Length
                ElseIf StringSuspect.StartsWith("{*quot;*}") Then
                    AppendString("""")
                    iLastIndexOf = iIndex + "{*quot;*}".Length
                ElseIf StringSuspect.StartsWith("{*gt;*}") Then
                    AppendString(">")
                    iLastIndexOf = iIndex + "{*gt;*}".Length
                ElseIf StringSuspect.StartsWith("{*lt;*}") Then
                    AppendString("<")
                    iLastIndexOf = iIndex + "{*lt;*}".Length
                ElseIf StringSuspect.StartsWith("{*amp;*}") Then
                    AppendString("&")
                    iLastIndexOf = iIndex + "{*amp;*}".Length
                Else
                    ' An unrecognised "{*" is kept as it is. Copying resumes at the "*".
                    AppendString("{")
                    iLastIndexOf = iIndex + 1
                End If
            Else
                AppendSubStream(iLastIndexOf)
                Exit Do
            End If

        Loop
        SwapOutputToInputStream()
    End Sub

    ''' <summary>
    ''' For each ".css" it walks back one byte at a time, growing sFile up to the match, until sFile
    ''' starts with "&lt;" or with "../_SupportFiles". In that second case, every occurrence of that
    ''' path plus ".css" gets one more "../" through Replace, so href="../_SupportFiles/a.css"
    ''' becomes href="../../_SupportFiles/a.css". The list stops the same path being prefixed twice.
    ''' </summary>
    Friend Sub upDirForSupportFileStyles()
        Dim mySearch As New BinarySearch
        mySearch.stream = InputStream
        Dim specialFoldersUsed As New ArrayList

        Dim i As Integer = mySearch.Search(".css", 0)
        While i <> -1
            'get start of sFile
            Dim idx As Integer = i - 1
            Dim sFile As String = SubString(idx, 1)
            While sFile.StartsWith("<") = False Or sFile.StartsWith(">") = True
                If sFile.StartsWith("../_SupportFiles") Then
                    If specialFoldersUsed.Contains(sFile & ".css") Then
                        Exit While
                    End If
                    sFile = sFile & ".css"
                    Replace(sFile, "../" & sFile)

                    specialFoldersUsed.Add(sFile)
                    Exit While

                End If

                idx -= 1
                sFile = SubString(idx, i - idx)
            End While
            ' Replace swapped in a new input stream, so the search must be pointed at it again
            ' before continuing four bytes past the old match.
            mySearch.stream = InputStream
            i = mySearch.Search(".css", i + 4)

        End While

    End Sub

    ''' <summary>
    ''' CreateNew throws if the file already exists. The whole memory stream is copied from position
    ''' 0, whatever its current position.
    ''' </summary>
    Friend Shared Sub CopyMemoryStreamToFile(ByVal ms As IO.MemoryStream, ByVal Filename As String)
        Dim fs As New IO.FileStream(Filename,
                                    IO.FileMode.CreateNew)
        ms.Position = 0
        Dim baOutputBuffer(BUFFER_SIZE) As Byte
        Dim iBytesRead As Int32

        iBytesRead = ms.Read(baOutputBuffer, 0, BUFFER_SIZE)
        While iBytesRead > 0
            fs.Write(baOutputBuffer, 0, iBytesRead)
            iBytesRead = ms.Read(baOutputBuffer, 0, BUFFER_SIZE)
        End While
        fs.Close()
        fs.Dispose()
    End Sub

    ''' <summary>
    ''' Copies the raw input bytes from the start into the file, overwriting it, with no
    ''' re-encoding.
    ''' </summary>
    Friend Sub SaveInputStreamToFile(ByVal sFilename As String,
                                     Optional ByVal sEncoding As String = "utf-8")
        InputStream.Position = 0
        Dim fs As New IO.FileStream(sFilename, IO.FileMode.Create, IO.FileAccess.Write)
        Dim baOutputBuffer(BUFFER_SIZE) As Byte
        Dim iBytesRead As Int32

        iBytesRead = InputStream.Read(baOutputBuffer, 0, BUFFER_SIZE)
        While iBytesRead > 0
            fs.Write(baOutputBuffer, 0, iBytesRead)
            iBytesRead = InputStream.Read(baOutputBuffer, 0, BUFFER_SIZE)
        End While
        fs.Close()
        fs.Dispose()
    End Sub

    ''' <summary>
    ''' Finds the sElementName element around the first sKeyword at or after StartIndex and returns
    ''' its text. elementStartIndex is set to the byte offset of its "&lt;", and elementEndIndex to
    ''' the offset just past its closing tag. Nothing is returned when the keyword, start tag or a
    ''' closing tag is missing, and the ByRef values may then be partly set.
    ''' </summary>
    Friend Function FindElementByKeyword(ByVal sKeyword As String,
                                         ByVal sElementName As String,
                                         ByRef elementStartIndex As Int32,
                                         ByRef elementEndIndex As Int32,
                                         Optional ByVal StartIndex As Int32 = 0) As String
        If String.IsNullOrEmpty(sKeyword) Then Return Nothing
        Dim iStartIndex As Int32
        Dim sElementName_Open, sElementName_Close, sStartToTest As String
        Dim iNextOpening As Int32
        Dim depth As Int32
        Dim i As Int32
        iStartIndex = IndexOf(sKeyword, StartIndex)
        If iStartIndex = -1 Then Return Nothing
        sElementName_Open = String.Format("<{0}", sElementName)
        sElementName_Close = String.Format("</{0}>", sElementName)
        ' The start tag is the last "<name" before the keyword. That prefix also matches longer
        ' tag names that begin with it.
        elementStartIndex = LastIndexOf(sElementName_Open, iStartIndex)
        If elementStartIndex = -1 Then Return Nothing
        sStartToTest = SubString(elementStartIndex + 1, sElementName.Length)
        If sStartToTest.Equals(sElementName) = False Then
            sElementName = sStartToTest
        End If
        ' The first closing tag after the keyword is a first guess at the end, which the loop
        ' below extends for nesting.
        elementEndIndex = IndexOf(sElementName_Close, iStartIndex)
        If elementEndIndex = -1 Then Return Nothing
        elementEndIndex += sElementName_Close.Length
        depth = 0
        ' Counts "<name" openings nested between the start tag and the end found so far. Each one
        ' pushes the end past one more closing tag, and openings passed on the way count too. For
        ' example, "<div>k<div>x</div></div>" returns the whole string: depth 1 moves the end
        ' from 18 to 24.
        iNextOpening = IndexOf(sElementName_Open, elementStartIndex + 1)
        i = 0
        Do
            While iNextOpening <> -1 AndAlso iNextOpening < elementEndIndex
                depth += 1
                iNextOpening = IndexOf(sElementName_Open, iNextOpening + 1)
            End While
            If i = depth Then Exit Do
            elementEndIndex = IndexOf(sElementName_Close, elementEndIndex)
            If elementEndIndex = -1 Then Return Nothing
            elementEndIndex += sElementName_Close.Length
            i += 1
        Loop

        Return SubString(elementStartIndex, elementEndIndex - elementStartIndex)
    End Function
End Class

''' <summary>
''' Returns the byte offset of the first occurrence of a string's UTF-8 bytes in stream at or after
''' StartIndex, or -1, reading one byte at a time and moving stream.Position.
''' </summary>
Friend Class BinarySearch
    Friend stream As IO.Stream

    Friend Function Search(ByVal stringToLookFor As String, ByVal StartIndex As Int32) As Int32
        Dim baSearch As Byte()
        ' An empty search string has no first byte, so indexing baSearch(0) fails as soon as a
        ' byte is read.
        baSearch = System.Text.Encoding.UTF8.GetBytes(stringToLookFor)
        Dim iByteRead As Int32
        Dim iSearchValueIndex As Int32 = 0
        ' Zero means that no realignment point is recorded. A real one is never zero, since it
        ' lies after the first byte of a partial match.
        Dim reAlignmentPosition As Int32 = 0
        stream.Position = StartIndex
        iByteRead = stream.ReadByte
        While iByteRead <> -1
            If iSearchValueIndex > 0 Then
                If iByteRead = baSearch(0) AndAlso reAlignmentPosition = 0 Then
                    ' This is the earliest byte inside a partial match that could begin a new
                    ' match. On a mismatch, the scan rereads from here so overlapping starts are
                    ' not skipped.
                    reAlignmentPosition = stream.Position - 1
                End If
            End If
            If iByteRead = baSearch(iSearchValueIndex) Then
                iSearchValueIndex += 1
                If iSearchValueIndex = baSearch.Length Then
                    'Found index.
                    Search = stream.Position - baSearch.Length
                    Exit Function
                End If
            Else
                ' A mismatch drops the partial match. For example, searching "ab" in "aab" records
                ' position 1 at the second "a", rewinds there when that "a" fails against "b", and
                ' returns 1.
                iSearchValueIndex = 0
                If reAlignmentPosition <> 0 Then
                    stream.Position = reAlignmentPosition
                    reAlignmentPosition = 0
                End If
            End If
            iByteRead = stream.ReadByte
        End While
        'If this point is reached, then nothing was found.
        Search = -1
    End Function

End Class
