Imports Xunit

Public Class ConditionalPartTests

    <Fact>
    Public Sub ConditionalPartsShowOnlyWhereTheirConditionHolds()
        NewRequest()
        ' The header holds three conditional parts: one always true, one true only on page 1, and
        ' one never true. The third condition is escaped as &gt; so the markup stays valid.
        Dim sHeader As String = "<DIV>Sales _StyleSheets/print.css</DIV>" & _
            "<rdCondPrintable1 rdCondition=""1 == 1"">Draft</rdCondPrintable1>" & _
            "<rdCondPrintable2 rdCondition=""rdPrintablePageNr == 1"">First page</rdCondPrintable2>" & _
            "<rdCondPrintable3 rdCondition=""2 &gt; 3"">Never</rdCondPrintable3>"
        ' The footer carries the page tokens and a part that holds only on the last page.
        Dim sFooter As String = "Page rdPrintablePageNr of rdPrintablePageCount _Images/f.png" & _
            "<rdCondPrintable4 rdCondition=""rdPrintablePageNr == rdPrintablePageCount""> - last page</rdCondPrintable4>"
        ' 120 rows make at least three pages, so there is a first, a middle and a last page to
        ' check.
        Dim pages() As String = PdfPages(ExportStream(Report(DataTable("dt", 120), sHeader, sFooter), Definition()))
        Assert.True(pages.Length >= 3)
        For i As Integer = 0 To pages.Length - 1
            ' The count is exactly one, so a header part repeated on a page fails the test.
            Assert.Equal(1, Count(pages(i), "Draft"))
            Assert.Equal(If(i = 0, 1, 0), Count(pages(i), "First page"))
            Assert.DoesNotContain("Never", pages(i))
            Assert.Equal(If(i = pages.Length - 1, 1, 0), Count(pages(i), "last page"))
            ' The per-page header keeps the paths rewritten once for the work folder.
            Assert.Contains(" ../../_StyleSheets/print.css", pages(i))
            ' The footer path gains one ../ while the header stylesheet path gains two.
            Assert.Contains(" ../_Images/f.png", pages(i))
        Next
    End Sub

    <Fact>
    Public Sub HeaderAndFooterThatAreNotXmlKeepTheirPartsAndExport()
        NewRequest()
        ' &nbsp; is not one of XML's predefined entities, so neither part parses as XML.
        Dim sHeader As String = "<DIV>Sales&nbsp;Report</DIV><rdCondPrintable1 rdCondition=""rdPrintablePageNr == 1"">First page</rdCondPrintable1>"
        Dim sFooter As String = "<DIV>Sales&nbsp;Report</DIV><rdCondPrintable2 rdCondition=""rdPrintablePageNr == 2"">Second page</rdCondPrintable2>"
        Dim pages() As String = PdfPages(ExportStream(Report(DataTable("dt", 60), sHeader, sFooter), Definition()))
        Assert.True(pages.Length >= 2)
        ' Both parts are expected on every page, whatever its number.
        Assert.All(pages, Sub(p) Assert.Contains("First page", p))
        Assert.All(pages, Sub(p) Assert.Contains("Second page", p))
    End Sub
End Class
