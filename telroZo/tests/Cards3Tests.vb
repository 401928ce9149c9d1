Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports Xunit

''' <summary>
''' The NEAK change report of the master cards: which cards it lists, and a patient reported back.
''' </summary>
<Collection("NucleusApp")>
Public Class Cards3Tests

    <Fact>
    Public Sub ChangeReportListsUnreportedCardsAndAReportedBackPatientJoinsAgain()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn
        ' Root 10 joined and was reported; root 11 is new; root 12 was reported and left this month.
        db.RunSqlCmd("INSERT INTO Kartonok (RecordID,Root,Type,Status,DateOpen,Prx) VALUES (100,10,'Törzskarton_NO',1,'20240105',1)")
        db.RunSqlCmd("INSERT INTO Kartonok (RecordID,Root,Type,Status,DateOpen,Prx) VALUES (110,11,'Törzskarton_FI',0,'20240310',1)")
        db.RunSqlCmd("INSERT INTO Kartonok (RecordID,Root,Type,Status,DateOpen,DateClose,Prx) VALUES (120,12,'Törzskarton_FI',1,'20230101','20240315',1)")
        Dim roots = Function(t As DataTable) t.Rows.Cast(Of DataRow)().Select(Function(r) CLng(r("ROOT"))).ToList()
        Assert.Equal({11L, 12L}, roots(Torzskarton.ValtozasJelentes(1, "20240301", "20240331", False, True)))
        ' The full TAJ list holds the cards open at the end of the period.
        Assert.Equal({10L, 11L}, roots(Torzskarton.ValtozasJelentes(1, "", "20240331", True, False)))

        ' Root 12 moved to another doctor on 2024.03.15: reported back, it joins again on the 16th.
        Dim reg = db.RunSqlAddRecord("Regiszter", 1, "00012", 0, 0, "<Record KIJELENT_IDO=""2024.03.15"" />")
        db.RunSqlCmd($"UPDATE Kartonok SET Root={reg} WHERE RecordID=120")
        Assert.True(Torzskarton.Visszajelentes(reg, "2024.03.15"))
        Assert.Equal(Of Object)("20240316", db.RunScalarQry($"SELECT DateOpen FROM Kartonok WHERE Root={reg} AND DateClose IS NULL AND Status=0"))
        Assert.Contains("BEJELENT_IDO=""2024.03.16""", db.GetDataXML(reg))
        Assert.DoesNotContain("KIJELENT_IDO", db.GetDataXML(reg))
    End Sub

End Class
