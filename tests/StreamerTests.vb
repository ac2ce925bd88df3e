Imports System.IO
Imports System.Text
Imports Xunit

Public Class StreamerTests

    ''' <summary>
    ''' Builds a streamer over UTF-8 bytes without a preamble. It reads either from a memory stream
    ''' or from a file, with a fresh folder as the second argument.
    ''' </summary>
    Private Shared Function Streamer(ByVal sText As String, Optional ByVal bFile As Boolean = False) As rdServerHtmlStreamer
        Dim sDir As String = NewFolder()
        If bFile Then
            Dim sFile As String = Path.Combine(sDir, "input.htm")
            File.WriteAllBytes(sFile, Encoding.UTF8.GetBytes(sText))
            Return New rdServerHtmlStreamer(sFile, sDir)
        End If
        Return New rdServerHtmlStreamer(New MemoryStream(Encoding.UTF8.GetBytes(sText)), sDir)
    End Function

    Private Shared Function Content(ByVal hs As rdServerHtmlStreamer) As String
        ' Reads the whole content by taking a substring from offset 0 for the full length.
        Return hs.SubString(0, hs.Length)
    End Function

    <Fact>
    Public Sub SearchFindsOverlappingStartsAndAnswersMinusOneForNone()
        ' In "aaab" the partial match at offset 0 fails at the third character. The search must
        ' still find "aab" starting at 1.
        Assert.Equal(1, Streamer("aaab").IndexOf("aab", 0))
        Assert.Equal(2, Streamer("xyaab").IndexOf("aab", 1))
        Assert.Equal(-1, Streamer("aaab").IndexOf("abc", 0))
        Dim hs As rdServerHtmlStreamer = Streamer("a-a-a")
        Assert.Equal(4, hs.LastIndexOf("a"))
        ' Searching back from offset 3 in "a-a-a", whose matches sit at 0, 2 and 4, finds the one
        ' at 2.
        Assert.Equal(2, hs.LastIndexOf("a", 3))
        Assert.Equal(-1, hs.LastIndexOf("b"))
        Assert.Equal(2, Streamer("aaaa").CountOf("aa"))
        ' Matches do not overlap, and offsets are bytes, as for ASCII text.
        Assert.Equal(0, Streamer("aaa").LastIndexOf("aa"))
        ' In UTF-8, "ééé" is 6 bytes and "éé" is 4, so only one match fits. The last match also
        ' starts at byte 0.
        Assert.Equal(1, Streamer("ééé").CountOf("éé"))
        Assert.Equal(0, Streamer("ééé").LastIndexOf("éé"))
        ' The first "é" takes 2 bytes and " and " takes 5, so the second "é" starts at byte 7.
        Assert.Equal(7, Streamer("é and é").LastIndexOf("é"))
        ' With a single argument, the substring runs from byte 3 to the end.
        Assert.Equal("-a", hs.SubString(3))
    End Sub

    <Fact>
    Public Sub FindElementByKeywordReturnsTheEnclosingElement()
        Dim iStart, iEnd As Integer
        Dim hs As rdServerHtmlStreamer = Streamer("<p>x</p><div>k<div>x</div></div>!")
        ' The enclosing div opens after the 8-character "<p>x</p>" and is 24 characters long. So
        ' iStart is 8 and iEnd is 32, one past its last character.
        Assert.Equal("<div>k<div>x</div></div>", hs.FindElementByKeyword("k", "div", iStart, iEnd))
        Assert.Equal(8, iStart)
        Assert.Equal(32, iEnd)
        ' Children that open after an earlier child has closed count too.
        Assert.Equal("<div>k<div>a</div><div>b</div></div>", Streamer("<div>k<div>a</div><div>b</div></div>!").FindElementByKeyword("k", "div", iStart, iEnd))
        ' When the keyword sits inside no opened div, or the div never closes, the result is
        ' Nothing.
        Assert.Null(Streamer("<p>zz</p>k</div>").FindElementByKeyword("k", "div", iStart, iEnd))
        Assert.Null(Streamer("<div>zz").FindElementByKeyword("zz", "div", iStart, iEnd))
        ' With a final argument of 7, the same simple search is expected to return Nothing.
        Assert.Null(Streamer("<div>k</div>").FindElementByKeyword("k", "div", iStart, iEnd, 7))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub EditsWorkOnMemoryAndFileStreams(ByVal bFile As Boolean)
        Dim hs As rdServerHtmlStreamer = Streamer("héllo é end", bFile)
        ' Replacing the 2-byte "é" with a 1-byte "e" shrinks the content. The byte offsets used
        ' next refer to the shortened text.
        hs.Replace("é", "e")
        Assert.Equal("hello e end", Content(hs))
        hs.Insert(5, ",")
        Assert.Equal("hello, e end", Content(hs))
        ' In "hello, e end", bytes 6 and 7 are " e", so removing them leaves "hello, end".
        hs.Remove(6, 2)
        Assert.Equal("hello, end", Content(hs))
        ' The expected result drops only the comma at byte 5.
        hs.Remove1(5, 6, 4)
        Assert.Equal("hello end", Content(hs))
    End Sub

    <Fact>
    Public Sub ReplaceStringsRewritesEveryLineInItsEncoding()
        ' The pairs are applied in order, so an "a" first becomes "b" and then "c".
        Dim pairs(,) As String = {{"a", "b"}, {"b", "c"}}
        Dim hs As rdServerHtmlStreamer = Streamer("a" & vbLf & "xa")
        hs.ReplaceStrings(pairs)
        ' The rewritten text gains a U+FEFF preamble, and every line, including the last, ends
        ' with Environment.NewLine instead of the original LF.
        Assert.Equal(ChrW(&HFEFF) & "c" & Environment.NewLine & "xc" & Environment.NewLine, Content(hs))
        hs = Streamer("a")
        hs.ReplaceStrings1(pairs)
        ' This form is expected to write UTF-16 little-endian bytes with their preamble.
        Assert.Equal(Encoding.Unicode.GetPreamble().Concat(Encoding.Unicode.GetBytes("c" & Environment.NewLine)), ReadAll(hs))
        hs = Streamer("é a")
        hs.ReplaceStringPairs(pairs, "iso-8859-1")
        ' With iso-8859-1, "é" becomes a single byte and no preamble is written.
        Assert.Equal(Encoding.GetEncoding("iso-8859-1").GetBytes("é c" & Environment.NewLine), ReadAll(hs))
    End Sub

    Private Shared Function ReadAll(ByVal hs As rdServerHtmlStreamer) As Byte()
        ' Reads the saved raw bytes rather than decoded text, so encoding and preamble can be
        ' compared exactly.
        Dim sFile As String = Path.Combine(NewFolder(), "out.txt")
        hs.SaveInputStreamToFile(sFile)
        Return File.ReadAllBytes(sFile)
    End Function

    <Fact>
    Public Sub XslCompliantMarksAmpersandsAndDeCompliantRestoresPlaceholders()
        Dim hs As rdServerHtmlStreamer = Streamer("a&b&amp;c")
        hs.XSLCompliant()
        ' A bare "&" becomes a placeholder, while the existing "&amp;" entity is left as it is.
        Assert.Equal("a{*amp;*}b&amp;c", Content(hs))
        hs = Streamer("{*lt;*}b{*gt;*} {*quot;*}{*apos;*}{*amp;*} .x{*zoom:1}")
        hs.XSLDeCompliant()
        ' Each placeholder turns back into its character. "{*zoom:1}" matches none of them and
        ' stays unchanged.
        Assert.Equal("<b> ""'& .x{*zoom:1}", Content(hs))
    End Sub

    <Fact>
    Public Sub SupportFileStylesMoveUpOneFolderOnce()
        Dim sLink As String = "<LINK href=""../_SupportFiles/x.css"">"
        Dim hs As rdServerHtmlStreamer = Streamer(sLink & sLink & "<LINK href=""../_SupportFiles/y.css"">")
        ' The rewrite runs on a task with a 20-second limit, so a loop that never ends fails the
        ' test instead of hanging the run.
        Assert.True(Threading.Tasks.Task.Run(Sub() hs.upDirForSupportFileStyles()).Wait(20000))
        ' The duplicated link is rewritten both times, and each link gains exactly one "../".
        Assert.Equal(2, Count(Content(hs), """../../_SupportFiles/x.css"""))
        Assert.Equal(1, Count(Content(hs), """../../_SupportFiles/y.css"""))
    End Sub

    <Fact>
    Public Sub SaveAndCopyWriteTheBytesToFiles()
        Dim sDir As String = NewFolder()
        Dim ms As New MemoryStream(Encoding.UTF8.GetBytes("<p>é</p>"))
        rdServerHtmlStreamer.CopyMemoryStreamToFile(ms, Path.Combine(sDir, "copy.htm"))
        Assert.Equal("<p>é</p>", File.ReadAllText(Path.Combine(sDir, "copy.htm")))
        ' Copying again onto a file that already exists is expected to throw rather than
        ' overwrite.
        Assert.ThrowsAny(Of IOException)(Sub() rdServerHtmlStreamer.CopyMemoryStreamToFile(ms, Path.Combine(sDir, "copy.htm")))
        ' Saving the input stream, by contrast, replaces the existing file's content.
        Streamer("<p>saved</p>", True).SaveInputStreamToFile(Path.Combine(sDir, "copy.htm"))
        Assert.Equal("<p>saved</p>", File.ReadAllText(Path.Combine(sDir, "copy.htm")))
    End Sub
End Class
