Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports Xunit

''' <summary>
''' Sick leave: a patient put on sick leave gets a sheet whose journal number runs per practice
''' and per year of the start's ISO week, and a number in use is recognised.
''' </summary>
<Collection("NucleusApp")>
Public Class TappenzTests

    <Fact>
    Public Sub JournalNumbersRunPerPracticeAndWeekYear()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn.DBClient
        app.LoggedInUser.Praxis = 2
        db.RunParametricSql("INSERT INTO Config (ConfigPar, ResourceName, Version) VALUES (@P, 'TPLap', 1)", "@P", "TáppénzesLap")
        db.RunParametricSql("INSERT INTO Resources (ResourceType, ResourceName, Version, XML) VALUES ('nedForm', 'TPLap', 1, @X)", "@X",
            "<nedForm RootPanel=""TAPPENZNAPLO""><Panel Name=""TAPPENZNAPLO"" RecordType=""TPNaplo"" /></nedForm>")
        app.DBConn.RunSqlAddRecord("SzemAdatok", 1, "Minta Anna", 21, 21, "<Record CSALADI_NEV=""Minta"" KERESZTNEV=""Anna"" SZUL_IDO=""1980.05.17"" TAJSZAM=""111111110"" />")

        Using vl As New nedForm("VL", 1, "<nedForm><Panel Name=""BETEGFORGNAPLO"" /></nedForm>", 21, 0, True, Nothing)
            ' Sunday 3 January 2021 belongs to week 53 of 2020: the 2020 series.
            Dim id1 = TappenzLap.TappenzreVetel(vl, False, "2021.01.03")
            Assert.True(id1 > 0)
            Dim k = db.RunSqlToRow("SELECT Root, Type, DateOpen, Prx FROM Kartonok WHERE RecordID=@ID", "@ID", id1)
            Assert.Equal({"21", "TáppénzesLap", "20210103", "2"}, k.Select(Function(v) CStr(v).Trim()).ToArray())
            Dim xml = app.DBConn.GetDataXML(id1)
            Assert.Equal({"0001", "2020 / 53", "Minta Anna"}, {XmlFunctions.GetXMLAttribute(xml, "TPNAPLOSORSZAM"), XmlFunctions.GetXMLAttribute(xml, "HET"), XmlFunctions.GetXMLAttribute(xml, "NEV")})

            ' Closed sheets: the next ones of 2021 start again from 0001, then count on.
            db.RunSqlCmd("UPDATE Kartonok SET DateClose='20210110'")
            Dim id2 = TappenzLap.TappenzreVetel(vl, False, "2021.01.11")
            db.RunSqlCmd("UPDATE Kartonok SET DateClose='20210120'")
            Dim id3 = TappenzLap.TappenzreVetel(vl, False, "2021.02.01")
            Assert.Equal({"0001", "0002"}, {XmlFunctions.GetXMLAttribute(app.DBConn.GetDataXML(id2), "TPNAPLOSORSZAM"), XmlFunctions.GetXMLAttribute(app.DBConn.GetDataXML(id3), "TPNAPLOSORSZAM")})
        End Using

        Assert.True(TappenzLap.IsNaploInUse("0002", "2021", 2))
        Assert.False(TappenzLap.IsNaploInUse("0002", "2020", 2))
        Assert.False(TappenzLap.IsNaploInUse("0001", "2021", 1))
    End Sub

End Class
