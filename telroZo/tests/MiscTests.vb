Imports System.IO
Imports telroZo.Nucleus
Imports Xunit

''' <summary>
''' The application's miscellaneous jobs: moving a patient's master card between databases.
''' </summary>
<Collection("NucleusApp")>
Public Class MiscTests

    <Fact>
    Public Sub MasterCardExportImportRoundTrip()
        Dim app = NewTestDatabase()
        Dim folder = Path.Combine(Path.GetTempPath(), $"nucleus-misc-{Guid.NewGuid():N}")
        Directory.CreateDirectory(folder)
        Dim db = app.DBConn
        ' The root record links to itself; the card is a child of the root, its sheet a child of the card.
        Dim pid = db.RunSqlAddRecord("Regiszter", 1, "00042", 0, 0, "<Record />")
        db.RunParametricSql("UPDATE Data SET Root=@ID, Parent=@ID WHERE ID=@ID", "@ID", pid)
        db.RunSqlAddRecord("SzemAdatok", 1, "Minta Anna", pid, pid, "<Record CSALADI_NEV=""Minta"" KERESZTNEV=""Anna"" MEGJ=""a&#xA;b"" TAJSZAM=""111 111 110"" />")
        Dim card = db.RunSqlAddRecord("Törzskarton", 1, "TK", pid, pid, "<Record />")
        Dim sheet = db.RunSqlAddRecord("VizsgLap", 1, "VL", pid, card, "<Record />")
        db.RunParametricSql("INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES (@R, @P, 'Törzskarton', '20240105', 1)", "@R", card, "@P", pid)
        db.RunParametricSql("INSERT INTO TAJ (Root, TAJ, Valid) VALUES (@P, '111 111 110', 1)", "@P", pid)

        Assert.True(NucleusApplication.ExportTKToFile(pid, folder, "12345|Dr. Teszt"))
        Dim exp = Path.Combine(folder, "111 111 110.exp")
        Assert.True(IO.File.Exists(exp))
        db.RunSqlCmd("DELETE FROM TAJ")

        Dim newPid = NucleusApplication.ImportTKFromFile(exp)
        Assert.True(newPid > sheet)
        Assert.Equal("00042", db.GetRecordKey(newPid))
        Assert.Equal(newPid, CLng(db.RunScalarQry($"SELECT Root FROM Data WHERE ID={newPid}")))
        Dim p = telroZo.Nucleus.Common.DataModel.Person.GetPerson(newPid, True)
        Assert.Equal("Minta Anna", p.Nev)
        Assert.Contains("a" & vbLf & "b", db.GetDataXML(newPid, "SzemAdatok").Replace("&#xA;", vbLf))
        ' The sheet still hangs under the imported card, and the card row points to the new card.
        Dim newCard = CLng(db.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={newPid} AND Type='Törzskarton'"))
        Assert.Equal(newCard, CLng(db.RunScalarQry($"SELECT Parent FROM Data WHERE Root={newPid} AND RecordType='VizsgLap'")))
        Assert.Equal("TK", db.GetRecordKey(newCard))
        Assert.Equal(newPid, CLng(db.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'")))
        Assert.Equal(0L, NucleusApplication.ImportTKFromFile(Path.Combine(folder, "missing.exp")))
        Directory.Delete(folder, True)
    End Sub

End Class
