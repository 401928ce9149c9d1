Imports System.IO
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' Stored documents (save, find, reopen, delete) and the validity dates of fitness opinions.
''' </summary>
<Collection("NucleusApp")>
Public Class ReportsTests

    <Fact>
    Public Sub DrivingFitnessValidityFollowsAgeGroupAndBirthday()
        Dim exam = New Date(2024, 3, 1)
        ' Group 1, aged 30 (born 1993.06.15): 10 years, then the first birthday after.
        Assert.Equal(New Date(2034, 6, 15), NucleusApplication.JogsiErvDate("1. csoport", New Date(1993, 6, 15), exam))
        ' Group 1, aged 65: 3 years; the birthday of the deadline year has passed, so the next one.
        Assert.Equal(New Date(2028, 1, 10), NucleusApplication.JogsiErvDate("1", New Date(1959, 1, 10), exam))
        ' Group 2, aged 45: 5 years, moved back to the last birthday before the deadline.
        Assert.Equal(New Date(2028, 6, 15), NucleusApplication.JogsiErvDate("2. csoport", New Date(1978, 6, 15), exam))
        ' Group 2 at 64: 3 years; a 29 February birthday falls on the 28th in a common year.
        Assert.Equal(New Date(2027, 2, 28), NucleusApplication.JogsiErvDate("II.", New Date(1960, 2, 29), exam))
    End Sub

    <Fact>
    Public Sub RtfDocumentIsStoredFoundReopenedAndDeleted()
        Dim app = NewTestDatabase()
        app.DBConn.DBClient.RunParametricSql("INSERT INTO Resources (ResourceType, ResourceName, Version, Status, XML) VALUES ('nedReport', 'rtf_CoVStat', 1, 1, @X)",
                                             "@X", "{\rtf1\ansi Beteg: <#BETEG_NEVE>\par Orvos: <#ORVOS_NEV>\par}")
        Dim doc = app.LaunchRTFDoc("rtf_CoVStat", 1, 7, 70, New Orvos("12345", "Teszt Elek"), "Státuszlap", False)
        Assert.Equal({"BETEG_NEVE", "ORVOS_NEV"}, doc.GetTextFields())
        doc.PopulateTextFields({"Minta Anna", Nothing})
        Assert.Contains("Minta Anna", doc.Controls.Find("RTB", True)(0).Text)
        doc.DocumentTitle = "Státuszlap"
        doc.DocumentType = "Egyéb dokumentum"
        Assert.True(app.SaveRTFDocToDB(doc, "2024.05.02"))
        Dim id = doc.RecordID
        Assert.True(id > 0)
        Assert.Equal(id, NucleusApplication.FindDocument("rtf_CoV%", 7, 70, True))
        Assert.Equal(-1L, NucleusApplication.FindDocument("rtf_CoV%", 7, 71, True))
        ' Saving again rewrites the same row.
        Assert.True(app.SaveRTFDocToDB(doc))
        Assert.Equal(id, doc.RecordID)
        doc.Dispose()

        Dim reopened = app.OpenRTF(id)
        Assert.NotNull(reopened)
        Assert.Contains("Minta Anna", reopened.Controls.Find("RTB", True)(0).Text)
        app.FormMgr.CloseForm(reopened)

        Assert.True(app.DokDelete(Nothing, id))
        Assert.Equal(-1L, NucleusApplication.FindDocument("rtf_CoV%", 7, 70, True))
        Assert.Equal(0L, Convert.ToInt64(app.DBConn.DBClient.RunParametricScalar("SELECT COUNT(*) FROM Data WHERE RecordType='Report' AND Root=@R", "@R", 7L)))
    End Sub

End Class
