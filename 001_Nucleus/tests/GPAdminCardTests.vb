Imports System.IO
Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Nucleus
Imports Xunit

''' <summary>
''' GP job 25 (card export/import) behind the licence gate.
''' </summary>
Public Class GPAdminCardTests

    ''' <summary>A registered patient as the re-registration writes one; returns the root (Regiszter) ID.</summary>
    Friend Shared Function NewPatient(name As String, taj As String, Optional birth As String = "1950.01.01", Optional sex As String = "2 - Nő") As Long
        Dim db = App.DBConn
        Dim root = db.RunSqlAddRecord("Regiszter", 1, "00001", 0, 0, $"<Record REGISZTERSZAM=""00001"" BEJELENT_JC=""Bejelentkezés"" BEJELENT_IDO=""{Today:yyyy.MM.dd}"" />")
        Dim card = db.RunSqlAddRecord("Torzskart", 1, "2030.01.01", root, root, $"<Record TORZSKART_KITOLT=""{Today:yyyy.MM.dd}"" />")
        db.RunSqlCmd($"INSERT INTO Kartonok (RecordID, ROOT, Type, Status, DateOpen, Prx) VALUES ({card},{root},'Törzskarton_NO',0,'{Today:yyyyMMdd}',1)")
        db.RunSqlAddRecord("SzemAdatok", 1, $"{name} ({birth})", root, card, $"<Record NEV=""{name}"" TAJSZAM=""{taj}"" SZUL_IDO=""{birth}"" NEM=""{sex}"" />")
        db.RunSqlCmd($"INSERT INTO TAJ (ROOT, TAJ) VALUES ({root},'{taj}')")
        Return root
    End Function

    <Fact>
    Public Sub GP25_CardExport_WritesTheFileAndDeregisters()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim pid = NewPatient("Minta Mária", "111 111 110")
        Dim folder = Path.Combine(App.AppDataFolder, "export")
        Directory.CreateDirectory(folder)
        gp.FolderBrowserDialog.SelectedPath = folder
        Dialogs.Answer(DialogResult.OK)     ' the patient search: the one patient
        Dialogs.Answer(DialogResult.OK)     ' the folder
        Dialogs.Answer(DialogResult.Yes)    ' deregister the patient
        Click(gp.MainMenu, "TKEXP")
        Dim exported = XElement.Load(Path.Combine(folder, "111 111 110.exp"))
        Assert.Contains(exported.Elements("Data"), Function(d) CStr(d.@RecordKey) = "Minta Mária (1950.01.01)")
        Assert.Contains("KIJELENT_IDO", CStr(App.DBConn.RunScalarQry($"SELECT XML FROM Data WHERE ID={pid}")))
        Assert.Equal(Today.ToString("yyyyMMdd"), CStr(App.DBConn.RunScalarQry($"SELECT DateClose FROM Kartonok WHERE Root={pid}")))
    End Sub

    <Fact>
    Public Sub GP25_CardImport_AddsThePatient()
        Dialogs.Reset()
        BeginGP()
        NewPatient("Minta Mária", "111 111 110")
        Dim folder = Path.Combine(App.AppDataFolder, "export")
        Directory.CreateDirectory(folder)
        Assert.True(NucleusApplication.ExportTKToFile(CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ")), folder, Doctor))
        Dim gp = BeginGP()          ' the other practice's database
        gp.OpenFileDialog.FileName = Path.Combine(folder, "111 111 110.exp")
        Dialogs.Answer(Sub(f) f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick())
        Click(gp.MainMenu, "TKIMP")
        Dim root = App.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'")
        Assert.NotNull(root)
        Assert.Equal("Minta Mária (1950.01.01)", CStr(App.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE RecordType='SzemAdatok' AND Root={root}")))
        Assert.Empty(Dialogs.Messages)
    End Sub

End Class
