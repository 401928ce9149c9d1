Imports System.IO
Imports telroZo.Nucleus
Imports Xunit

''' <summary>
''' The application object's calculations (age groups, week of pregnancy, labelled text parts)
''' and its look-ups of cases and patients.
''' </summary>
<Collection("NucleusApp")>
Public Class AppRecordsTests

    <Fact>
    Public Sub AgeGroupsPregnancyWeeksAndOpenCases()
        ' Mode 1 skips row 4 (children's subtotal); 14 is still "5 - 14", 15 starts "14 - 18".
        Dim m1 = {0, 1, 4, 5, 14, 15, 18, 19, 54, 55, 74, 75, 90}.Select(Function(a) NucleusApplication.GetKorcsopIdx(a, 1))
        Assert.Equal({0, 1, 1, 2, 2, 3, 3, 5, 8, 9, 10, 11, 11}, m1)
        Dim m2 = {0, 2, 3, 9, 10, 18, 19, 59, 60, 65}.Select(Function(a) NucleusApplication.GetKorcsopIdx(a, 2))
        Assert.Equal({0, 1, 2, 3, 4, 5, 6, 8, 9, 10}, m2)

        ' Due in 140 days: 20 weeks completed; due today: 40; no date: "".
        Assert.Equal("20", NucleusApplication.CalcTerhHet(Today.AddDays(140).ToString("yyyy.MM.dd")))
        Assert.Equal("40", NucleusApplication.CalcTerhHet(Today.ToString("yyyy.MM.dd") & "."))
        Assert.Equal("", NucleusApplication.CalcTerhHet(""))

        Dim keroadat = "Beküldő: X" & vbCrLf & "Kenetszám: 2024/117" & vbCrLf & "Mintavétel: 2024.05.02"
        Assert.Equal("2024/117", NucleusApplication.GetTextDataPart(keroadat, "Kenetszám"))
        Assert.Equal("2024.05.02", NucleusApplication.GetTextDataPart(keroadat, "Mintavétel"))
        Assert.Equal("", NucleusApplication.GetTextDataPart(keroadat, "Lelet"))

        ' A physiotherapy case is open until closing sets Status 2 or writes DateClose.
        Dim app = NewTestDatabase()
        Dim db = app.DBConn
        db.RunSqlCmd("INSERT INTO Kartonok (RecordID, ROOT, Type, DateOpen, ExtraID) VALUES(11, 5, 'FIZIO1', '20240101', 1)")
        db.RunSqlCmd("INSERT INTO Kartonok (RecordID, ROOT, Type, DateOpen, ExtraID) VALUES(12, 5, 'FIZIO1', '20240301', 1)")
        db.RunSqlCmd("INSERT INTO Kartonok (RecordID, ROOT, Type, DateOpen, ExtraID) VALUES(13, 5, 'PATO1', '20240401', 1)")
        Assert.Equal(12L, app.GetOpenCase(5, "FIZIO1"))
        db.RunSqlCmd("UPDATE Kartonok SET Status=2 WHERE RecordID=12")
        Assert.Equal(11L, app.GetOpenCase(5, "FIZIO1"))
        db.RunSqlCmd("UPDATE Kartonok SET DateClose='20240201' WHERE RecordID=11")
        Assert.Equal(0L, app.GetOpenCase(5, "FIZIO1"))
        Assert.True(app.IsKartonExists(13))
        Assert.False(app.IsKartonExists(14))

        Dim pid = db.RunSqlAddRecord("SzemAdatok", 1, "Minta Anna", 21, 21, "<?xml version=""1.0"" encoding=""utf-8""?><Record NEV=""Minta Anna"" TAJSZAM=""111 111 110"" />")
        Assert.True(pid > 0)
        Assert.Equal("111 111 110", app.GetTAJ(21))
        Assert.Equal("", app.GetTAJ(22))
    End Sub

End Class
