Imports System.IO
Imports System.Windows.Forms
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports Xunit

''' <summary>
''' The CO cards' further jobs behind the licence gate (CO jobs 32–37, 39, 40, 42): documents,
''' referrals, prescriptions and EESZT from the cards, vaccinations, master data, data-entry aids
''' and results by e-mail, driven from the cards' buttons.
''' </summary>
Public Class COCard2Tests

    <Fact>
    Public Sub CO40_CardDocuments_AScannedDocumentIsListedOnTheCardAndDeleted()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim root = COData.Employee(COData.Employer(co, "Gyár Kft."), "Kiss", "Éva", "1980.02.02", "222 222 220")
        Dim scan = Path.Combine(App.AppDataFolder, "lelet.pdf")
        File.WriteAllText(scan, "%PDF-1.4 lelet")
        Dialogs.Answer(Sub(f) COData.ChooseInFinder(f, "Kiss"))
        Click(co.MainMenu, "Btn02")
        Dim master = COCardTests.OpenCard("Törzskarton")
        Dialogs.Answer(Sub(d) OpenFile(d, scan))
        Dialogs.Answer(Sub(d) Press(d, "OPT1"))
        Dialogs.Answer(Sub(d)
                           d.Controls.Find("Value", True).Single().Text = "Vérkép"
                           Press(d, "OK")
                       End Sub)
        Press(master, "_DOKSCAN")
        Dim table = CType(master.Controls.Find("_DOKUMENTUMOK", True).Single(), nedTableView)
        Dim row = table.Rows.Cast(Of DokumentumRec).Single()
        Assert.Equal({"Beutaló", "Vérkép"}, {CStr(row.Tipus.Value), CStr(row.Leiras.Value)})
        Dim stored = Path.Combine(App.ArchiveFolder, CStr(App.DBConn.RunScalarQry($"SELECT ArchiveFile FROM Dokumentumok WHERE Root={root}")).Replace("\"c, Path.DirectorySeparatorChar))
        Assert.Equal("%PDF-1.4 lelet", File.ReadAllText(stored))

        table.TableControl.Items(0).Selected = True
        Press(master, "_DOKDEL")
        master.Close()
        Assert.Empty(table.Rows)
        Assert.Equal(0, CInt(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Dokumentumok WHERE Root={root}")))
        Assert.False(File.Exists(stored))
    End Sub

    Private Shared Iterator Function All(c As Control) As IEnumerable(Of Control)
        For Each x As Control In c.Controls
            Yield x
            For Each y In All(x)
                Yield y
            Next
        Next
    End Function

    ''' <summary>Answers a file dialog with the file.</summary>
    Private Shared Sub OpenFile(d As Form, file As String)
        All(d).OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        All(d).OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
    End Sub

    Private Shared Sub Press(f As Control, name As String)
        COCardTests.Press(f, name)
    End Sub

End Class
