Imports telroZo.Common.nedReports
Imports telroZo.Common.nedReports.RtfWriter
Imports Xunit

''' <summary>
''' The statistics' RTF table: column widths, headings, cut-off text and paging.
''' </summary>
Public Class RTFTableTests

    <Fact>
    Public Sub WidthsAlignHideAndCutColumnsAndPagesFollowTheHeight()
        Dim dt As New DataTable
        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("Nev", GetType(String))
        dt.Columns.Add("Db", GetType(Integer))
        For i = 1 To 30
            dt.Rows.Add(i, "Ellátás " & i.ToString("00") & " hosszú neve", i * 10)
        Next
        ' The ID column (width 0) is left out, the headings go to the printed columns, the
        ' counts are right-aligned, and 10 characters of Courier 10 pt are 1200 twips.
        Dim t As New RTFTable(dt.DefaultView, "Courier New", 10, 18)
        t.SetColumns("Ellátás", "Esetszám")
        t.SetColumnsWidths(0, 10, -5)
        t.RightMargin = 28
        Dim page1 = t.GenerateNextPage(Nothing, 8)
        Assert.Contains("\trpaddr28\trpaddfr3\clbrdrt\brdrs\brdrw10\clbrdrb\brdrs\brdrw10\cellx1200\clbrdrt\brdrs\brdrw10\clbrdrb\brdrs\brdrw10\cellx1800", page1)
        Assert.Contains("\pard\intbl\ql\b Ell\u225?t\u225?s\b0\cell \pard\intbl\qr\b Esetsz\u225?m\b0\cell \row", page1)
        Assert.Contains("\pard\intbl\ql Ell\u225?t\u225?s 01\cell \pard\intbl\qr 10\cell \row", page1)
        Assert.DoesNotContain("hossz", page1)
        ' A page 8 cm high holds (8 - 4) cm of 12 pt lines: the heading (two lines, as "Esetszám"
        ' is wider than its 5 characters) and 7 rows.
        Assert.Contains(" 07\cell", page1)
        Assert.DoesNotContain(" 08\cell", page1)
        Assert.False(t.IsCompleted)

        ' Without a height the rest follows; only the last row has a line below unless every
        ' row is divided; too wide a table is narrowed to the width given.
        Dim rest = t.GenerateNextPage()
        Assert.True(t.IsCompleted)
        Assert.Contains(" 08\cell", rest)
        ' Lines below: the heading's two cells and the last row's two.
        Assert.Equal(5, rest.Split({"\clbrdrb"}, StringSplitOptions.None).Length)
        Dim narrow As New RTFTable(dt.DefaultView, "Courier New", 10, 1)
        narrow.SetColumnsWidths(0, 10, -5)
        Assert.Contains("\cellx378\cellx567", narrow.GenerateNextPage())

        ' Given a document, the page is added to it.
        Dim doc As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian, "Arial", 10)
        doc.addParagraph().AddText("Fej")
        Dim tbl As New RTFTable(dt.DefaultView, "Courier New", 10, 18)
        tbl.SetColumnsWidths(0, 10, -5)
        tbl.TruncateData = False
        tbl.GenerateNextPage(doc)
        Assert.Contains("{\f1\fs20\trowd", doc.render())
        Assert.Contains("Ell\u225?t\u225?s 30 hossz\u250? neve\cell", doc.render())
    End Sub

End Class
