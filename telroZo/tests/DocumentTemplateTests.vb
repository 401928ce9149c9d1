Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' Merge templates (fields and repeating blocks) and the addressing of template table cells.
''' </summary>
Public Class DocumentTemplateTests

    <Fact>
    Public Sub MergeRepeatsBlocksPerRowAndFindsCellsByTableRowColumn()
        Dim ds As New DataSet
        Dim head = ds.Tables.Add("doc")
        head.Columns.Add("NEV") : head.Rows.Add("Kovács Ödön")
        Dim items = ds.Tables.Add("OLTP1")
        items.Columns.Add("C1") : items.Columns.Add("C2")
        items.Rows.Add("BCG", "A1") : items.Rows.Add("Tetanusz", "B{2}")
        Dim merged = RTFDocument.MergeTemplate("{\rtf1 <#doc.NEV>\par <#BEGIN OLTP1>\par <#OLTP1.C1>=<#OLTP1.C2>;<#END OLTP1>\par <#NINCS.X>}", ds)
        ' Non-ASCII as \u, braces escaped; the marker paragraphs vanish; an unknown table gives "".
        Assert.Equal("{\rtf1 Kov\u225?cs \u214?d\u246?n\par BCG=A1;Tetanusz=B\{2\};}", merged)

        ' Two rows of table 1 in a row, a paragraph, then table 2; the row definition that Word
        ' repeats before \row doesn't count as a row.
        Dim rtf = "{\rtf1 \trowd\cellx100\cellx200 a\cell b\cell{\trowd\cellx100\cellx200\row}\trowd\cellx100\cellx200 c\cell d\cell\row\pard x\par \trowd\cellx100 e\cell\row}"
        Dim start As Integer
        Dim pos = RTFDocument.FindCell(rtf, 1, 2, 2, start)
        Assert.Equal("d", rtf.Substring(start, pos - start).Trim())
        pos = RTFDocument.FindCell(rtf, 2, 1, 1, start)
        Assert.Equal("e", rtf.Substring(start, pos - start).Trim())
        Assert.Equal(-1, RTFDocument.FindCell(rtf, 3, 1, 1, start))
    End Sub

End Class
