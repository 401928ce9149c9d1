''' <summary>
''' GP jobs 27–30 behind the licence gate: lab results downloaded from DIAGON and loaded from
''' FőnixWeb files, a patient's data asked from eMedworks, scanned documents read into the patients'
''' archives.
''' </summary>
Public Class GPAdminOutsideTests

    ''' <summary>The results of a result file: two tests of the patient's day, one of an unknown TAJ.</summary>
    Private Shared Function ResultFile() As String
        ' Each row is TAJ;date;test;value;unit. The two rows for 111111110 belong to the patient
        ' each test creates, and the third TAJ matches no patient.
        Dim file = Path.Combine(App.AppDataFolder, "leletek.txt")
        IO.File.WriteAllLines(file, {$"111111110;{Today:yyyy.MM.dd};Glükóz;5.4;mmol/l", $"111111110;{Today:yyyy.MM.dd};Koleszterin;4.9;mmol/l", $"123456788;{Today:yyyy.MM.dd};Glükóz;6.1;mmol/l"})
        Return file
    End Function

    ''' <summary>Loads a FőnixWeb result file from the menu's FONIX window, as the user does.</summary>
    Friend Shared Sub LoadResultFile(gp As Global.Nucleus.NucleusGP, file As String)
        ' The FONIX window is answered first: its load button is pressed once the window is shown.
        ' The second answer picks the result file in the file dialog that follows.
        Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                PressCaption(f, "Leletfájlok betöltése...")
                                                f.Close()
                                            End Sub))
        Dialogs.Answer(Sub(f) PickFile(f, file))
        Click(gp.MainMenu, "FONIX")
    End Sub

    Private Shared Sub AssertLabStored(root As Long)
        Dim lab = App.DBConn.GetDataXML($"Root={root} AND RecordType='Labor'")
        Assert.Contains("Glükóz", lab)
        Assert.Contains("4.9", lab)
        ' The day's two results must land in one Labor record, and the unknown TAJ's row must add
        ' none, so exactly one such record exists.
        Assert.Equal(1L, CLng(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM Data WHERE RecordType='Labor'")))
    End Sub

    <Fact>
    Public Sub GP27_DiagonDownload_StoresThePatientsResults()
        Dialogs.Reset()
        ' The result server's file gets a unique temp name. The results are copied into it only
        ' after the patient has been created.
        Using results As New ResultServer.ResultServer(0, Path.Combine(Path.GetTempPath(), $"leletek-{Guid.NewGuid():N}.txt"))
            Dim gp = BeginGP($"DiagonLaborURL={results.Url}")
            Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            root.Close()
            File.Copy(ResultFile(), results.File)
            Dim log = ""
            Dialogs.Answer(Sub(f)
                               PressCaption(f, "Letöltés")
                               ' The log is read from the window's first multiline text box, after
                               ' Letöltés has run.
                               log = All(f).OfType(Of TextBox)().First(Function(t) t.Multiline).Text
                               f.Close()
                           End Sub)
            Click(gp.MainMenu, "DIAGON")
            Assert.Contains("Ismeretlen TAJ szám: 123456788", log)
            Assert.Contains("1 leletrekord mentve.", log)
            AssertLabStored(root.ExtraID)
        End Using
    End Sub

    <Fact>
    Public Sub GP29_FonixWebFile_StoresThePatientsResults()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        root.Close()
        LoadResultFile(gp, ResultFile())
        AssertLabStored(root.ExtraID)
    End Sub

    <Fact>
    Public Sub GP28_eMedworks_ShowsThePatientsData()
        Dialogs.Reset()
        Using results As New ResultServer.ResultServer(0, Path.Combine(Path.GetTempPath(), $"leletek-{Guid.NewGuid():N}.txt"))
            Dim gp = BeginGP(Sub()
                                 App.DBConn.SetConfig("eMedWorkSEnabled", "true")
                                 ' eMedworks is switched on and given one configuration row
                                 ' pointing at the local result server, both before the program
                                 ' starts.
                                 App.DBConn.RunParametricSql("INSERT INTO Config (ConfigPar, ConfigString, ResourceName) VALUES ('eMedWorksConf1', @Url, 'Kórház')", "@Url", results.Url)
                             End Sub)
            NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
            File.Copy(ResultFile(), results.File)
            Click(gp.MainMenu, "EMEDW")
            Dim w = CType(App.AppForms.EMedworksKomm, Form)
            Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
            PressCaption(w, "Páciens...")
            Dim answer = All(w).OfType(Of TextBox)().First(Function(t) t.Multiline).Text
            Assert.Contains("Koleszterin", answer)
            ' Only the chosen patient's results may come back, and the 6.1 value belongs to the
            ' unknown TAJ.
            Assert.DoesNotContain("6.1 mmol", answer)
            w.Close()
        End Using
    End Sub

    <Fact>
    Public Sub GP30_DocumentImport_ArchivesThePatientsScans()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        card.Close()
        Dim folder = Path.Combine(App.AppDataFolder, "scan")
        Directory.CreateDirectory(folder)
        ' The scan named with the patient's TAJ digits before the underscore must be archived for
        ' her, with the rest of its name as the description. The other file matches no patient.
        File.WriteAllText(Path.Combine(folder, "111111110_zarojelentes.pdf"), "%PDF-1.4 zárójelentés")
        File.WriteAllText(Path.Combine(folder, "ismeretlen.pdf"), "%PDF-1.4")
        Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                PressCaption(f, "Mappa beolvasása...")
                                                f.Close()
                                            End Sub))
        Dialogs.Answer(Sub(f) PickFolder(f, folder))
        Click(gp.MainMenu, "DOKIMP")
        Assert.Equal("zarojelentes", CStr(App.DBConn.RunScalarQry($"SELECT Description FROM Dokumentumok WHERE Root={card.ExtraID}")))
        ' The matched scan must end up in a Beolvasva subfolder, and the unmatched file must stay
        ' where it was.
        Assert.True(File.Exists(Path.Combine(folder, "Beolvasva", "111111110_zarojelentes.pdf")))
        Assert.True(File.Exists(Path.Combine(folder, "ismeretlen.pdf")))
    End Sub

End Class
