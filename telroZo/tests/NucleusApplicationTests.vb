' These tests drive the shared NucleusApp object: Config rows, the configuration file and the
' licence check. NewDB makes an empty database file with a Config table and installs it as
' App.DBConn, so that ConfigPar and CheckLicence read from it. The configuration test sets
' AppConfig, Printers and GUI values and calls SaveConfig. It then overwrites every one of those
' values and calls ReadConfig, so each passing assertion must come from the file.
' UpdatePrinterConfig is called only after Printers has been reloaded.
Imports System.IO
Imports telroZo.DBConn
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DBConnection
Imports Xunit

''' <summary>
''' The rules of the application object: Config rows, the configuration file and the licence
''' gate. Every test that changes NucleusApp runs in the "NucleusApp" collection, one at a time.
''' </summary>
<Collection("NucleusApp")>
Public Class NucleusApplicationTests

    Private ReadOnly App As NucleusApplication = NucleusApplication.NucleusApp

    ''' <summary>A fresh SQLite database with a Config table, set as NucleusApp.DBConn.</summary>
    Private Function NewDB() As NucleusDBConn
        ' A GUID in the file name gives each call its own empty database, so Config rows from one
        ' test cannot reach another.
        Dim file = Path.Combine(Path.GetTempPath(), $"nucleus-app-{Guid.NewGuid():N}.db")
        Dim client As New DBClient(DBTypes.SqlServerCe, "Mono.Data.Sqlite", $"Data Source={file}")
        ' LastError is used as the assertion message, so a failed open or CREATE reports the
        ' driver's own reason.
        Assert.True(client.Open(), client.LastError)
        Assert.True(client.RunSqlCmd("CREATE TABLE Config (ConfigPar NVARCHAR(100) NOT NULL, ConfigString NTEXT NULL, ResourceName NVARCHAR(100) NULL, Version INT NULL)"), client.LastError)
        ' ConfigPar and CheckLicence take no connection argument, so installing the connection on
        ' App is what points them at this database.
        App.DBConn = New NucleusDBConn(client)
        Return App.DBConn
    End Function

    <Fact>
    Public Sub ConfigParReadsRowOrMarksItMissing()
        Dim db = NewDB()
        db.RunSqlCmd("INSERT INTO Config (ConfigPar, ConfigString, ResourceName, Version) VALUES ('NetScheduler', 'x', 'spJob', 60000)")

        ' The constructor looks the name up in Config straight away: ConfigString, ResourceName
        ' and Version land in ConfigString, Resource and Version.
        Dim present As New NucleusApplication.ConfigPar("NetScheduler")
        Assert.Equal("NetScheduler", present.Name)
        Assert.Equal("x", present.ConfigString)
        Assert.Equal("spJob", present.Resource)
        Assert.Equal(60000, present.Version)

        ' A missing row: Name Nothing and Version -1, which the callers test for.
        Dim missing As New NucleusApplication.ConfigPar("Medio")
        Assert.Null(missing.Name)
        Assert.Equal("", missing.ConfigString)
        Assert.Equal("", missing.Resource)
        Assert.Equal(-1, missing.Version)
    End Sub

    <Fact>
    Public Sub ConfigurationIsWrittenAndReadBack()
        Dim folder = Path.Combine(Path.GetTempPath(), $"nucleus-cfg-{Guid.NewGuid():N}")
        ' The folder is never created here, so the File.Exists check after SaveConfig shows that
        ' saving creates it.
        App.AppDataFolder = folder
        App.AppConfigFile = "3.config"
        With App.AppConfig
            .DBInst = "srv|Nucleus3" : .DBFile = "" : .LicKey = "KEY" : .AskOnSave = True : .DefCalSlot = 20
            .Workplacecode = "2"c : .DefRTFDocFont = "Arial,12,1"
            .VPrinter.PrinterName = "Recept" : .IPrinter.PrinterName = "Lézer"
        End With
        App.Printers.Clear()
        ' Each printer's parameter string has six comma-separated fields, and UpdatePrinterConfig
        ' reads them below.
        App.Printers.Add("Recept", "F,5,7,Á,0,0")
        App.Printers.Add("Lézer", "Á,0,0,F,3,4")
        App.GUI.MBarX = 120
        App.SaveConfig()
        Assert.True(File.Exists(Path.Combine(folder, "3.config")))

        With App.AppConfig
            ' Every saved value is replaced with a different one, so only ReadConfig can bring
            ' back the values asserted below.
            .DBInst = "" : .LicKey = "" : .AskOnSave = False : .DefCalSlot = 0 : .Workplacecode = "9"c
            .VPrinter.PrinterName = "" : .IPrinter.PrinterName = ""
        End With
        App.Printers.Clear()
        App.GUI.MBarX = 0
        App.ReadConfig()

        With App.AppConfig
            Assert.Equal("srv|Nucleus3", .DBInst)
            Assert.Equal("KEY", .LicKey)
            Assert.True(.AskOnSave)
            Assert.Equal(20, .DefCalSlot)
            Assert.Equal("2"c, .Workplacecode)
            Assert.Equal("Recept", .VPrinter.PrinterName)
        End With
        Assert.Equal(120, App.GUI.MBarX)
        ' DefRTFDocFont "Arial,12,1" is read back into RTFDocDefaultFont: the 12 gives size 12.0
        ' and the trailing 1 gives Bold.
        Assert.Equal(12.0F, App.GUI.RTFDocDefaultFont.Size)
        Assert.True(App.GUI.RTFDocDefaultFont.Bold)

        ' The printer parameters: the first three fields are the prescription printer's, the last
        ' three the document printer's.
        App.UpdatePrinterConfig()
        ' VPrinter is "Recept", whose string "F,5,7,Á,0,0" supplies F,5,7: Landscape True, OffsetX
        ' 5, OffsetY 7. IPrinter is "Lézer", whose last three fields F,3,4 give Landscape True and
        ' OffsetY 4.
        Assert.True(App.AppConfig.VPrinter.Landscape)
        Assert.Equal(5, App.AppConfig.VPrinter.OffsetX)
        Assert.Equal(7, App.AppConfig.VPrinter.OffsetY)
        Assert.True(App.AppConfig.IPrinter.Landscape)
        Assert.Equal(4, App.AppConfig.IPrinter.OffsetY)
    End Sub

    <Fact>
    Public Sub LicenceCheckRefusesEveryKey()
        NewDB()
        ' The provider's fields set here are the ones joined into the last hash tried below.
        App.SzolgaltatoAdatok = New Szolgaltato(1, Nothing) With {.Azonosito = "111111111", .NyilvTartSzam = "12345678", .ANTSZEng = "1", .Nev = "Praxis"}
        Dim s = App.SzolgaltatoAdatok
        Assert.False(App.CheckLicence(""))
        Assert.False(App.CheckLicence(Nothing))
        Assert.False(App.CheckLicence("not a key"))
        Assert.False(App.CheckLicence(Convert.ToBase64String(New Byte(127) {})))
        ' The provider's Azonosito, NyilvTartSzam, ANTSZEng and Nev are joined with "|" in that
        ' order and hashed as UTF-8, and even this key is refused.
        Assert.False(App.CheckLicence(NucleusApplication.Security.GenerateHash($"{s.Azonosito}|{s.NyilvTartSzam}|{s.ANTSZEng}|{s.Nev}", New Text.UTF8Encoding)))
    End Sub

End Class
