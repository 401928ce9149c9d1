' These tests check the clients that talk to outside systems against local servers started on port
' 0. Each client is pointed at its server, either directly or through a Config row written after
' the server starts. The update test reads an XML manifest and runs a SQL script into the
' application's database. The invoice test calls Send once per invoice and records every call in
' SzlaNAV. The clock test asserts the offset that CheckTime measures. Each test disconnects its
' database at the end.
Imports System.IO
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' Rules of the outside-system clients that no front-end job reaches: the update site's version and database checks
''' with the drug database download, the NAV invoice report (no first-commit window issues invoices), the clock check.
''' </summary>
<Collection("NucleusApp")>
Public Class OutsideSystemsTests

    <Fact>
    Public Sub UpdateSite_OffersOnlyNewerVersionsAndTakesOverTheDrugDatabase()
        Dim app = NewTestDatabase()
        Dim folder = Path.Combine(Path.GetTempPath(), $"site-{Guid.NewGuid():N}")
        ' The site folder has the layout the client expects: an Update folder holding the manifest
        ' and the SQL script for the drug database.
        Directory.CreateDirectory(Path.Combine(folder, "Update"))
        File.WriteAllText(Path.Combine(folder, "Update", "Nucleus.GP.update.xml"),
            "<Updates><Database Name=""PUPHADB"" Version=""20250301"" MinSWVersion=""1.10.0.0"" Url=""PUPHA.sdf"" /></Updates>")
        ' GO lines separate the script's statements: Config with its PUPHA_Dátum row, GYOGYSZ with
        ' two drugs, then ATC.
        File.WriteAllText(Path.Combine(folder, "Update", "PUPHA.sdf.sql"),
            "CREATE TABLE Config (ConfigPar NVARCHAR(100) NOT NULL, ConfigString NVARCHAR(MAX) NULL)" & vbLf & "GO" & vbLf &
            "INSERT INTO Config (ConfigPar, ConfigString) VALUES ('PUPHA_Dátum', '20250301')" & vbLf & "GO" & vbLf &
            "CREATE TABLE GYOGYSZ (OEP_TTT NVARCHAR(9) NOT NULL, OEP_NEV NVARCHAR(255) NULL)" & vbLf & "GO" & vbLf &
            "INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV) VALUES ('111111111', 'Alfa tabl.'), ('222222222', 'Béta kúp')" & vbLf & "GO" & vbLf &
            "CREATE TABLE ATC (ATCKOD NVARCHAR(10) NOT NULL, ATCNEV NVARCHAR(255) NULL)")
        ' Port 0 makes the site pick a free port, and site.Url carries the address it chose.
        Using site As New WebSite.WebSite(0, folder)
            Dim upd = site.Url & "Update/Nucleus.GP.update.xml"
            ' The site answers, so the check passes here, while the unreachable address at the end
            ' fails.
            Assert.True(AutoUpdate.CheckUpdateWebSite(site.Url))
            ' Versions compare by their numbers: 1.10 is newer than 1.9.
            Assert.Equal(1, AutoUpdate.CompareVersions("1.9.0.0", "1.10.0.0"))
            ' A newer database is offered only to a program of at least its MinSWVersion, and only while it is newer.
            Assert.Equal("", AutoUpdate.CheckForPUPHAUpdate(upd, "PUPHADB", "20250101", "1.9.0.0"))
            ' Here the program version meets MinSWVersion and 20250101 is older than 20250301, so
            ' the manifest's Url "PUPHA.sdf" comes back resolved against the Update folder.
            Dim url = AutoUpdate.CheckForPUPHAUpdate(upd, "PUPHADB", "20250101", "1.10.0.0")
            Assert.Equal(site.Url & "Update/PUPHA.sdf", url)
            ' If the local date already equals the manifest's Version, nothing is offered.
            Assert.Equal("", AutoUpdate.CheckForPUPHAUpdate(upd, "PUPHADB", "20250301", "1.10.0.0"))
            Using dbu As New DBUpdater
                ' The dialog runs the script found next to that name and returns the PUPHA_Dátum
                ' the script stored.
                Assert.Equal("20250301", dbu.ShowDialog(url))
            End Using
        End Using
        ' These checks run after the site has been disposed, so the rows must be in the
        ' application's own database.
        Assert.Equal("20250301", app.DBConn.GetConfig("PUPHA_Dátum"))
        Assert.Equal({"Alfa tabl.", "Béta kúp"}, app.DBConn.RunSqlToList("SELECT OEP_NEV FROM GYOGYSZ ORDER BY OEP_TTT"))
        ' Nothing listens on loopback port 1, and the check answers False rather than throwing.
        Assert.False(AutoUpdate.CheckUpdateWebSite("http://127.0.0.1:1/"))
        app.DBConn.Disconnect()
    End Sub

    <Fact>
    Public Sub NAVOnline_ReportsTheInvoiceAndRecordsEachCall()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn
        ' The invoice, invoice-line and NAV-call tables are created here for Send to read from and
        ' write to.
        Assert.True(db.RunSqlCmd("CREATE TABLE SzlaSzamlak (ID INT IDENTITY(1,1) PRIMARY KEY, SzamlaSzam NVARCHAR(15) NULL, Kibocsatas DATETIME NOT NULL, Teljesites DATETIME NOT NULL, FizMod NVARCHAR(15) NOT NULL, FizHatido DATETIME NOT NULL, NettoTotal FLOAT NOT NULL, BruttoTotal FLOAT NOT NULL, KibocsatoNev NVARCHAR(50) NOT NULL, KibocsatoCimsor1 NVARCHAR(50) NULL, KibocsatoCimsor2 NVARCHAR(50) NULL, VevoNev NVARCHAR(50) NOT NULL, VevoCimsor1 NVARCHAR(50) NULL, VevoCimsor2 NVARCHAR(50) NULL)"), db.LastError)
        Assert.True(db.RunSqlCmd("CREATE TABLE SzlaTetelsor (SzamlaId INT NOT NULL, Sor INT NOT NULL, Megnevezes NVARCHAR(50) NOT NULL, AfaCsop NCHAR(3) NOT NULL, Mennyiseg FLOAT NOT NULL, ME NVARCHAR(8) NOT NULL, AfaErtek FLOAT NOT NULL, NettoEgysegar FLOAT NOT NULL, BruttoEgysegar FLOAT NOT NULL, NettoOssz FLOAT NOT NULL, BruttoOssz FLOAT NOT NULL)"), db.LastError)
        Assert.True(db.RunSqlCmd("CREATE TABLE SzlaNAV (TaskID INT IDENTITY(1,1) PRIMARY KEY NOT NULL, SzamlaId INT NOT NULL, Keresazon INT NOT NULL, Action INT NOT NULL, ActionTime DATETIME NULL, HTTPResponse INT NULL, TranID NVARCHAR(16) NULL, Uzenet NVARCHAR(2000) NULL, TaxNr NVARCHAR(8) NULL)"), db.LastError)
        ' Invoice 1 gets a number and invoice 2 gets none; Nothing becomes DBNull so that the
        ' column is stored as NULL.
        For Each number In {"2025/0001", Nothing}
            Dim id = db.DBClient.RunSqlCmdID("INSERT INTO SzlaSzamlak (SzamlaSzam, Kibocsatas, Teljesites, FizMod, FizHatido, NettoTotal, BruttoTotal, KibocsatoNev, VevoNev) VALUES (@N, @D, @D, 'Készpénz', @D, 1000, 1270, 'Praxis Kft.', 'Minta Anna')", "@N", If(CObj(number), DBNull.Value), "@D", Today)
            Assert.True(db.RunParametricSql("INSERT INTO SzlaTetelsor VALUES (@ID, 1, 'Vizsgálat', '27%', 1, 'alkalom', 270, 1000, 1270, 1000, 1270)", "@ID", id))
        Next
        Dim told As New List(Of String)
        ' Only ChangeStatus events are kept, and each one records the Result text reported with
        ' it.
        Dim callBack As EventHandler = Sub(s, e) If CType(e, Global.telroZo.Common.nedEventArgs).EventType = Global.telroZo.Common.EventTypes.ChangeStatus Then told.Add(CType(s, NAVCommEventArgs).Result)
        ' The server accepts TECHUSER with the password "titok", and the three Config rows below
        ' give Send its address and login.
        Using nav As New NAVOnline.NAVOnline(0, "TECHUSER", "titok")
            db.SetConfig("NAVOnlineURL", nav.Url)
            db.SetConfig("NAVOnlineUser", "TECHUSER")
            db.SetConfig("NAVOnlinePwd", "titok")
            Assert.Equal("DONE", Nucleus.Common.NAVOnline.Send(1, callBack))
            ' An invoice without a number is aborted with this message.
            Assert.Equal("ABORTED: Hiányzó számlaszám.", Nucleus.Common.NAVOnline.Send(2, callBack))
            Assert.Equal("2025/0001", nav.Invoices().Single().@Number)
            ' Changing only the password row makes the next Send fail with a message that mentions
            ' the password.
            db.SetConfig("NAVOnlinePwd", "rossz")
            Assert.Contains("jelszó", Nucleus.Common.NAVOnline.Send(1, callBack))
        End Using
        Assert.Equal({"200", "200", "200", "200", "401"}, told)
        Dim calls = db.RunSqlToTable("SELECT Keresazon, Action, HTTPResponse, TranID, Uzenet FROM SzlaNAV WHERE SzamlaId=1 ORDER BY TaskID")
        ' Keresazon counts the calls for invoice 1 in order. The first Send makes action 1 and
        ' then action 2, both answered with 200. The resend with the wrong password starts again
        ' at action 1 and gets 401.
        Assert.Equal({"1 1 200", "2 2 200", "3 1 401"}, calls.Rows.Cast(Of DataRow).Select(Function(r) $"{r(0)} {r(1)} {r(2)}"))
        ' Both calls of the first Send share one TranID, and the second call's Uzenet holds the
        ' DONE that Send returned.
        Assert.Equal(calls.Rows(0)("TranID"), calls.Rows(1)("TranID"))
        Assert.Equal("DONE", calls.Rows(1)("Uzenet"))
        db.Disconnect()
    End Sub

    <Fact>
    Public Sub NTPClient_MeasuresTheServersOffsetFromTheConfigRow()
        Dim app = NewTestDatabase()
        Dim drift As Integer
        ' The measured drift must land within 1000 of the server's offset of 600000.
        Using ntp As New NTPServer.NTPServer(0, 600000)
            ' The NTPServer Config row sends the client to the local server rather than to the
            ' host name passed to its constructor.
            app.DBConn.SetConfig("NTPServer", ntp.Address)
            Assert.True(New Nucleus.Common.NTP.Client("time.google.com").CheckTime(drift))
            Assert.InRange(drift, 599000, 601000)
        End Using
        ' Once the server is disposed, CheckTime reports failure and returns False.
        Assert.False(New Nucleus.Common.NTP.Client("time.google.com").CheckTime(drift))
        app.DBConn.Disconnect()
    End Sub

End Class
