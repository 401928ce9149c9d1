Imports Nucleus
Imports telroZo.DBConn
Imports telroZo.Nucleus.Common.DBConnection

''' <summary>
''' The GP settings dialog driven as a user drives it: fields set, buttons clicked.
''' </summary>
Public Class BeallitasokGPTests

    Private ReadOnly App As NucleusApplication = NucleusApplication.NucleusApp

    Private Shared Function TempName(prefix As String) As String
        Return Path.Combine(Path.GetTempPath(), $"{prefix}-{Guid.NewGuid():N}")
    End Function

    <Fact>
    Public Sub OkWritesTheDatabaseFileIntoTheConfiguration()
        Dim folder = TempName("nucleus-gp-cfg")
        App.AppDataFolder = folder
        App.AppConfigFile = "Nucleus.config"
        App.DBConn = Nothing
        App.AppConfig.DBFile = "" : App.AppConfig.DBInst = "" : App.AppConfig.DBCEVer = "4.0"

        ' First start: no database yet; the user picks a Compact 3.5 file and presses OK.
        Using dlg As New BeallitasokGP
            dlg.Show()
            Find(Of ComboBox)(dlg, "DBType").SelectedIndex = 0
            Find(Of TextBox)(dlg, "DBFileName").Text = "C:\Nucleus\Praxis.sdf"
            Find(Of Button)(dlg, "OK_Button").PerformClick()
            Assert.Equal(DialogResult.OK, dlg.DialogResult)
        End Using

        Assert.Equal("C:\Nucleus\Praxis.sdf", App.AppConfig.DBFile)
        Assert.Equal("3.5", App.AppConfig.DBCEVer)
        Dim saved = XDocument.Load(Path.Combine(folder, "Nucleus.config")).Root
        Assert.Equal("C:\Nucleus\Praxis.sdf", saved.Element("DBFile").Value)
        Assert.Equal("3.5", saved.Element("DBCEVer").Value)
    End Sub

    <Fact>
    Public Sub LicenceFileWithAWrongHashIsRefused()
        Dialogs.Reset()
        ' A new start: no window of an earlier test is left; the dialog gets a database of its own.
        NewPractice(NucleusApplication.FE.GP, "GP")
        App.DBConn.Dispose()
        App.AppDataFolder = TempName("nucleus-gp-lic")
        Dim dbFile = TempName("nucleus-gp-lic") & ".db"
        Dim client As New DBClient(DBTypes.SqlServerCe, "Mono.Data.Sqlite", $"Data Source={dbFile}")
        Assert.True(client.Open(), client.LastError)
        App.DBConn = New NucleusDBConn(client)
        App.AppConfig.DBFile = dbFile : App.AppConfig.DBInst = "" : App.AppConfig.LicKey = ""
        Dim licFile = TempName("NucleusGP") & ".lic"
        File.WriteAllText(licFile, "<Licensz><NucleusGP LICENCE_KEY=""bm90IHRoZSBoYXNo"" />" &
                                   "<Szolgaltato AZON=""111222333"" NYILVTSZAM=""010203040"" ANTSZ_ENG=""E-1"" NEV=""Teszt Rendelő"" />" &
                                   "<Orvos PECSET=""12345"" NEV=""Dr. Teszt"" /></Licensz>")

        ' The message boxes of the dialog are closed as they come up; their titles are kept.
        Dim titles As New List(Of String)
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) Not TypeOf x Is BeallitasokGP).ToList()
                                            titles.Add(f.Text)
                                            f.Close()
                                        Next
                                    End Sub
            closer.Start()
            Using dlg As New BeallitasokGP
                dlg.Show()
                ' The messages the disposed windows left are handled first, as the program's loop would:
                ' Mono ends the next modal loop (the first message box) on one of them.
                Application.DoEvents()
                Find(Of TextBox)(dlg, "LicFileName").Text = licFile
                Find(Of Button)(dlg, "B_LoadLicence").PerformClick()
                Assert.Contains(titles.Concat(Dialogs.Messages), Function(t) t.StartsWith("Licenszfájl olvasása"))
                Assert.Equal("", Find(Of TextBox)(dlg, "SzolgAzon").Text)
                Assert.Equal("", Find(Of TextBox)(dlg, "SzolgNeve").Text)
            End Using
        End Using
        Assert.Equal("", App.AppConfig.LicKey)
        App.DBConn.Dispose()
        App.DBConn = Nothing
    End Sub

End Class
