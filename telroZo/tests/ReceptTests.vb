Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.nedRecept
Imports Xunit

''' <summary>The marks of a drug row in the prescription lists ("Felírás" and "EESZT" cells).</summary>
<Collection("NucleusApp")>
Public Class ReceptTests

    <Fact>
    Public Sub FelirasMarksFollowTheSheetsPrescription()
        Dim db = NewTestDatabase().DBConn.DBClient
        ' Prescription record 5 is written on sheet 10, not issued yet; it was printed on sheet 7 before.
        Dim rid = db.RunSqlCmdID("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status) VALUES (5, 1, 10, 'T', 0)")
        db.RunParametricSql("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, Printed) VALUES (5, 1, 7, 'T', 1, @D)", "@D", New Date(2024, 1, 15))
        Dim rec As New GyogyszerRec With {.ID = 5}
        Gyogyszereles.SetFelirValue(rec, 10)
        Assert.Equal("+", rec.Feliras.ToString())
        Assert.Equal("", rec.EESZT.ToString())
        Gyogyszereles.SetFelirValue(rec, 11)
        Assert.Equal("2024.01.15", rec.Feliras.ToString())

        ' Issued on sheet 10 and its eRecept send failed.
        db.RunParametricSql("UPDATE Receptek SET Printed=@D, Status=3 WHERE ID=@ID", "@D", New Date(2024, 3, 2), "@ID", rid)
        db.RunParametricSql("INSERT INTO EESZTTasks (TaskType, RefID, Status) VALUES ('RS', @ID, -1)", "@ID", rid)
        Gyogyszereles.SetFelirValue(rec, 10)
        Assert.Equal("2024.03.02", rec.Feliras.ToString())
        Assert.Equal("!", rec.EESZT.ToString())
    End Sub

End Class
