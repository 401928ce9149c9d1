' Builds a main database holding two patients and a practice database holding only one of them,
' then points the practice database at the main file. It runs the sync window by clicking its
' start button and checks that the missing patient arrives once, while the shared one is not
' doubled. The addPatient lambda reads app.DBConn on each call, so the order of calls decides
' which database each patient lands in.
Imports System.IO
Imports System.Windows.Forms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.ExternalConnections
Imports Xunit

''' <summary>Synchronisation with the main system (GP SYNC).</summary>
Public Class Tools3Tests

    <Fact>
    Public Sub SyncTakesOverThePracticesMissingPatients()
        Dim app = NucleusApplication.NucleusApp
        Dim mainFile = Path.Combine(Path.GetTempPath(), $"nucleus-main-{Guid.NewGuid():N}.sdf")
        Assert.True(app.DBConnect("4.0", mainFile, "pwd"), app.DBConnectError)
        ' Adds a register root, a card tied to it, personal data, a Kartonok row and a TAJ row,
        ' and returns the root ID.
        Dim addPatient = Function(taj As String, nev As String) As Long
                             Dim db = app.DBConn
                             Dim r = db.RunSqlAddRecord("Regiszter", 1, "00001", 0, 0, "<Record />")
                             Dim card = db.RunSqlAddRecord("Torzskart", 1, "", r, r, "<Record />")
                             db.RunSqlAddRecord("SzemAdatok", 1, nev, r, card, $"<Record CSALADI_NEV=""{nev}"" KERESZTNEV=""Anna"" SZUL_IDO=""1980.01.02"" TAJSZAM=""{taj}"" />")
                             db.RunParametricSql("INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, Prx) VALUES (@C, @R, 'Törzskarton_NO', '20240101', 1)", "@C", card, "@R", r)
                             db.RunParametricSql("INSERT INTO TAJ (Root, TAJ) VALUES (@R, @T)", "@R", r, "@T", taj)
                             Return r
                         End Function
        addPatient("111 111 110", "Kovács")
        addPatient("222 222 220", "Szabó")
        ' Switches app to a fresh database, while mainFile keeps both patients on disk.
        NewTestDatabase()
        addPatient("222 222 220", "Szabó")
        app.DBConn.SetConfig("MainSystem", mainFile)
        app.LoggedInUser.Praxis = 1

        Using sync As New DataSync
            sync.Show()
            ' Takes the first Button of the first FlowLayoutPanel, so a layout change breaks this
            ' lookup.
            Dim start = sync.Controls.OfType(Of FlowLayoutPanel)().First().Controls.OfType(Of Button)().First()
            start.PerformClick()
        End Using

        ' The missing patient arrives with personal data, card and TAJ; the one already here is not doubled.
        Dim root = telroZo.Nucleus.Common.DataModel.Person.GetID("111111110")
        Assert.True(root > 0)
        Assert.Equal("Kovács", telroZo.Nucleus.Common.DataModel.Person.GetPerson(root, False).CsaladiNev)
        Assert.Equal(1, CInt(app.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Kartonok WHERE Root={root} AND Type='Törzskarton_NO'")))
        ' Szabó exists in both databases, so a count of one shows no duplicate.
        Assert.Equal(1, CInt(app.DBConn.RunScalarQry("SELECT COUNT(*) FROM TAJ WHERE TAJ='222 222 220'")))
    End Sub

End Class
