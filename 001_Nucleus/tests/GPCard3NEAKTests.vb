Imports telroZo.Nucleus.Common.ReportWindows

''' <summary>
''' GP job 48 behind the licence gate: NEAK's processing of the change report (or of the full TAJ
''' list) on the master card's NEAK page: a patient NEAK moved to another doctor reported back
''' the day after, and the results printed.
''' </summary>
Public Class GPCard3NEAKTests

    ''' <summary>The master card's NEAK page of a new patient (NEAK's answer is put into its list by the test).</summary>
    Private Shared Function NEAKPage(gp As Global.Nucleus.NucleusGP, ByRef card As nedForm) As nedFormPanel
        NewPatient(gp, "Teszt", "Tamás", "1960.02.02", "1 - Férfi", "333 333 330").Close()
        card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Return card.FindPanel("VALTFELD")
    End Function

    ''' <summary>The text of the document window that the print opened, whose print button prints the <paramref name="texts"/>.</summary>
    Private Shared Function Printed(ParamArray texts() As String) As String
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
        Assert.Contains("\b ", doc.Rtf)                             ' shown as written (the bold title), not all in the box's font
        Dim text = doc.Text & ": " & PlainText(doc.Rtf)
        PrintedPdf(PrintOut(doc), texts)
        doc.Close()
        Return text
    End Function

    <Fact>
    Public Sub GP48_ChangeReportResults_TheMovedPatientIsReportedBackAndTheResultsPrinted()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card As nedForm = Nothing
        Dim page = NEAKPage(gp, card)
        page.AddRowToListview("VALTFELD", {"111 111 110", "Minta Mária (1950.01.01)", "00002", "2024.01.05", "KI  - Másik orvoshoz jelentkezett", "Új orvos: 54321, bejeldat.:2024.03.15"})
        page.AddRowToListview("VALTFELD", {"333 333 330", "Teszt Tamás (1960.02.02)", "00001", "2024.01.05", "BE  - Elfogadva", ""})
        Dim list = page.FindListView("VALTFELD")
        list.Items(0).Selected = True
        Dialogs.Answer(DialogResult.Yes)      ' report her back?
        Press(card, "KKIVissza")
        Assert.Equal("Visszajelentve!!!", list.Items(0).SubItems(5).Text)
        Dim mk = App.DBConn.RunSqlToRow($"SELECT DateOpen, DateClose, Status FROM Kartonok WHERE Root={card.ExtraID}")
        Assert.Equal({"20240316", "", "0"}, mk.Select(Function(v) If(IsDBNull(v), "", CStr(v))))

        Press(card, "PrintValtFeld")
        Dim text = Printed("Minta Mária", "Visszajelentve!!!")
        Assert.StartsWith("Változásjelentés feldolgozása", text)
        Assert.Contains("Visszajelentve!!!", text)
        Assert.Contains("BE  - Elfogadva", text)
        card.Close()
    End Sub

    <Fact>
    Public Sub GP48_FullTAJListCheck_TheStatusesArePrinted()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card As nedForm = Nothing
        Dim page = NEAKPage(gp, card)
        Dim answer As New DataTable
        For Each c In {"TAJ", "Név (Szül.idő)", "Státusz"}
            answer.Columns.Add(c)
        Next
        answer.Rows.Add("111 111 110", "Minta Mária (1950.01.01)", "Nyilvántartott")
        answer.Rows.Add("333 333 330", "Teszt Tamás (1960.02.02)", "Más orvosnál")
        page.PopulateListview("VALTFELD", answer)
        Press(card, "PrintTTLista")
        Dim text = Printed("Teszt Tamás", "Más orvosnál")
        Assert.StartsWith("NEAK teljes taj lista ellenőrzése", text)
        Assert.Contains("Nyilvántartott", text, StringComparison.Ordinal)
        Assert.Contains("Más orvosnál", text)
        card.Close()
    End Sub

End Class
