Imports System.Globalization
Imports Xunit

Public Class HelperTests

    <Fact>
    Public Sub CulturesComeFromSessionApplicationAndBrowser()
        Dim ctx As System.Web.HttpContext = NewRequest()
        ' With no ServerCulture constant, the server decimal character is expected to be ".".
        Assert.Equal(".", rdInternational.ServerDecimalCharacter)
        ctx.Application("rdConstant-ServerCulture") = "fr-FR"
        Assert.Equal(",", rdInternational.ServerDecimalCharacter)
        ' The expected separator comes from the platform's fr-FR culture, not from a literal
        ' character.
        Assert.Equal(CultureInfo.CreateSpecificCulture("fr-FR").NumberFormat.NumberGroupSeparator, rdInternational.ServerThousandsCharacter)
        ctx.Session("rdUserCulture") = "de-DE"
        ' The session's rdUserCulture drives the Browser values, while ServerCulture drives the
        ' Server ones.
        Assert.Equal(",", rdInternational.BrowserDecimalCharacter)
        Assert.Equal(".", rdInternational.BrowserThousandsSeparatorCharacter)
        Assert.Equal(";", rdInternational.BrowserListSeparatorCharacter)
        ' A named format such as "Short Date" maps to the culture's pattern; a custom pattern such
        ' as "yyyy" passes through unchanged.
        Assert.Equal("dd.MM.yyyy", rdInternational.GetSpecificBrowserDateFormat("Short Date"))
        Assert.Equal("yyyy", rdInternational.GetSpecificBrowserDateFormat("yyyy"))
        ctx.Session("rdUserCulture") = "qq-QQ"
        ' An unknown user culture, qq-QQ, falls back to the server culture, fr-FR.
        Assert.Equal("fr-FR", rdInternational.GetUserCulture().Name)
        Assert.Equal("en-GB", rdInternational.GetSpecificCulture("en-GB").Name)
        ' A known name is kept; an unknown one such as zz-ZZ-x also falls back to fr-FR.
        Assert.Equal("fr-FR", rdInternational.GetSpecificCulture("zz-ZZ-x").Name)
        rdInternational.SetCulture(rdInternational.CultureType.CULTURE_SERVER)
        ' SetCulture changes the culture of the calling thread itself.
        Assert.Equal("fr-FR", Threading.Thread.CurrentThread.CurrentCulture.Name)
        rdInternational.SetCulture(rdInternational.CultureType.CULTURE_INVARIANT)
        Assert.Equal(CultureInfo.InvariantCulture, Threading.Thread.CurrentThread.CurrentCulture)
        Assert.Equal(1234.5, rdInternational.CurrencyToNumber("$1,234.50"))
        ' A currency symbol and group separator are dropped, and parentheses mean negative. So
        ' "$1,234.50" gives 1234.5 and "(€12)" gives -12.
        Assert.Equal(-12, rdInternational.CurrencyToNumber("(€12)"))
    End Sub

    <Fact>
    Public Sub ConcurrentRequestsEachGetTheirOwnCulture()
        Dim contexts() As System.Web.HttpContext = {NewRequest(), NewRequest()}
        Dim sLanguages() As String = {"de-DE", "fr-FR"}
        Dim iWrong As Integer = 0
        Dim threads(1) As Threading.Thread
        For t As Integer = 0 To 1
            ' These are declared inside the loop body, so each lambda captures its own context and
            ' language rather than shared variables.
            Dim ctx As System.Web.HttpContext = contexts(t), sLanguage As String = sLanguages(t)
            ctx.Session("rdUserCulture") = sLanguage
            threads(t) = New Threading.Thread(Sub()
                                                  ' HttpContext.Current is per thread, so each worker
                                                  ' sets it to its own request before calling the
                                                  ' helpers.
                                                  System.Web.HttpContext.Current = ctx
                                                  For i As Integer = 1 To 20000
                                                      ' Both threads add to iWrong, so the increment is
                                                      ' done with Interlocked to avoid lost updates.
                                                      If rdInternational.GetUserCulture().Name <> sLanguage Then Threading.Interlocked.Increment(iWrong)
                                                      If rdInternational.GetSpecificCulture(sLanguage).Name <> sLanguage Then Threading.Interlocked.Increment(iWrong)
                                                  Next
                                              End Sub)
        Next
        Array.ForEach(threads, Sub(th) th.Start())
        Array.ForEach(threads, Sub(th) th.Join())
        ' Two threads, 20000 rounds each, two checks per round: 80000 checks in all, and none may
        ' give the other request's culture.
        Assert.Equal(0, iWrong)
    End Sub

    <Fact>
    Public Sub HtmlAttributesAndClassesAreAddedOrAppended()
        Dim sDiv As String = "<div id=""a"">x</div>"
        HTMLUtility.addAttribute("title", "t", sDiv)
        Assert.Equal("<div id=""a"" title=""t"">x</div>", sDiv)
        HTMLUtility.addAttribute("id", "b", sDiv)
        ' An attribute that is already present keeps its value: id stays "a".
        Assert.Equal("<div id=""a"" title=""t"">x</div>", sDiv)
        HTMLUtility.appendClass("one", sDiv)
        HTMLUtility.appendClass("two", sDiv)
        ' With no class attribute, the first call adds one. The second call puts its class in
        ' front, giving "two one".
        Assert.Equal("<div id=""a"" title=""t"" class=""two one"">x</div>", sDiv)
        HTMLUtility.addClass("three", sDiv)
        HTMLUtility.appendAttribute("style", "color:red", ";", False, sDiv)
        ' Neither call changes the element here.
        Assert.Equal("<div id=""a"" title=""t"" class=""two one"">x</div>", sDiv)
        Dim sText As String = "no element"
        HTMLUtility.addClass("c", sText)
        ' A string with no element is left as it was.
        Assert.Equal("no element", sText)
    End Sub

    <Fact>
    Public Sub StringHelpers()
        Assert.True(StringUtility.isStringBlank(Nothing))
        Assert.True(StringUtility.isStringBlank(""))
        ' A single space counts as not blank, so the check does not trim.
        Assert.True(StringUtility.isStringNotBlank(" "))
        Assert.Equal("a-b.c", StringUtility.replaceFirst("a.b.c", ".", "-"))
        ' The "." is taken literally, not as a pattern. "abc" has no dot, so it is returned
        ' unchanged.
        Assert.Equal("abc", StringUtility.replaceFirst("abc", ".", "-"))
    End Sub

    <Fact>
    Public Sub IntComparerSortsValuesWithRepeatsAsIntegers()
        ' Strings and integers are mixed, with repeats. Sorted as text, "10" would come before
        ' "9", so a numeric order proves integer comparison.
        Dim values() As Object = {"10", "9", 10, "1", "9", 100, "10", "2", "9", "10", "1", "3", "10", "9", "2", "1", "100"}
        Array.Sort(values, New rdUtilIntComparer())
        Assert.Equal({1, 1, 1, 2, 2, 3, 9, 9, 9, 9, 10, 10, 10, 10, 10, 100, 100}, values.Select(Function(v) CInt(v)))
        ' A string and an integer with the same value compare as equal.
        Assert.Equal(0, New rdUtilIntComparer().Compare("7", 7))
    End Sub
End Class
