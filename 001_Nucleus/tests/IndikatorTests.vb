' Checks that the indicators window turns each patient's Indikacio bits into one cell per
' indicator: both bits of a pair give a green "+", the pair's first bit alone a red "!".
Imports Nucleus

''' <summary>
''' The indicators window (GP job 12): each indicator is two bits of TAJ.Indikacio.
''' </summary>
Public Class IndikatorTests

    <Fact>
    Public Sub IndicatorBitsShowAsDoneOrMissingCells()
        Dim app = NucleusApplication.NucleusApp
        ' A new database file per run, named by a fresh GUID, so no earlier run's rows reach the
        ' list.
        Dim dbFile = Path.Combine(Path.GetTempPath(), $"nucleus-ind-{Guid.NewGuid():N}.sdf")
        Assert.True(app.DBConnect("3.5", dbFile, ""), app.DBConnectError)
        app.IsChildPraxis = False
        ' Bits 0-1 both set: the first indicator is done (+); bit 2 alone: the second is due (!).
        app.DBConn.RunSqlAddRecord("SzemAdatok", 1, "Kovács János (1950.01.01)", 500, 500, "<Record />")
        app.DBConn.RunSqlAddRecord("SzemAdatok", 1, "Kiss Éva (1960.02.02)", 600, 600, "<Record />")
        app.DBConn.RunSqlCmd("INSERT INTO TAJ (Root,TAJ,Indikacio) VALUES (500,'111111110',7)")
        ' Indikacio 0 sets no indicator bit, and the single-row check below expects this patient
        ' to be left out of the list.
        app.DBConn.RunSqlCmd("INSERT INTO TAJ (Root,TAJ,Indikacio) VALUES (600,'123456788',0)")

        Using ind As New Indikator
            ind.Show()
            Activate(ind)
            Dim list = CType(ind.Controls.Find("IndikatorList", True).Single(), ListView)
            Assert.Equal(13, list.Columns.Count)
            Dim row = list.Items.Cast(Of ListViewItem).Single()
            ' 7 is binary 111, so bits 4-5 of the third indicator are clear and its cell is empty.
            Assert.Equal({"Kovács János (1950.01.01)", "111111110", "+", "!", ""}, row.SubItems.Cast(Of ListViewItem.ListViewSubItem).Take(5).Select(Function(s) s.Text))
            Assert.Equal(Drawing.Color.Green, row.SubItems(2).BackColor)
            Assert.Equal(Drawing.Color.Red, row.SubItems(3).BackColor)
        End Using
    End Sub

End Class
