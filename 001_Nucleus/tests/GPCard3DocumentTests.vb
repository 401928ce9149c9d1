Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common.ReportWindows

''' <summary>
''' GP job 9 behind the licence gate: the sleep apnoea questionnaire that the driving-licence
''' fitness opinion sends (Apnoe) for the patient; the driving-licence restrictions document (JogsiKorl).
''' </summary>
Public Class GPCard3DocumentTests

    <Fact>
    Public Sub GP09_Apnoe_TheDrivingLicenceOpinionOpensThePatientsQuestionnaire()
        Dialogs.Reset()
        Dim gp = BeginGP()
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        PickTemplate("Gépjárművezetői alkalmassági vélemény")
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Click(gp.MainMenu, "Btn05")
        Dim opinion = Application.OpenForms.OfType(Of nedReportForm)().Single()
        Press(opinion, "Apnoe")
        Dim questionnaire = Application.OpenForms.OfType(Of RTFDocument)().Single()
        Dim text = PlainText(questionnaire.Rtf)
        Assert.Contains("ALVÁSI APNOE FELMÉRÉSE", text)
        Assert.Contains("Név: Minta Mária", text)
        questionnaire.Close()
        opinion.Close()
    End Sub

    <Fact>
    Public Sub GP09_JogsiKorl_ATypedRestrictionCodeIsStoredAndPrintedWithTheDoctor()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        card.Close()
        PickTemplate("JogsiKorl")
        Dialogs.Answer(DialogResult.OK)                               ' the patient search
        Click(gp.MainMenu, "Btn05")
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Last()
        ' Two restrictions: each code typed into the table's input row and Enter pressed, its validity into the third column.
        Dim korl = CType(doc.GetReportPanel().GetControl("ALKKORL"), telroZo.Common.nedForms.Controls.nedTableView).TableControl
        Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim typed = {"02", "2028.01.31", "05", "2030.12.31"}
        For i = 0 To 3
            GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(korl, {korl.Items(i \ 2), If(i Mod 2 = 0, 0, 2)})
            korl.EditBox.Text = typed(i)
            GetType(Control).GetMethod("OnKeyDown", nf).Invoke(korl.EditBox, {New KeyEventArgs(Keys.Enter)})
        Next
        SaveDocument(doc)
        Dim stored = App.DBConn.RunScalarQry($"SELECT ReportRecordID FROM Dokumentumok WHERE Root={card.ExtraID} AND ReportName='rtf_JogsiKorl'")
        Const korlText = "Korlátozások: 02 Hallókészülék vagy kommunikációs segédeszköz - 2028.01.31; 05 Korlátozott használat (egészségügyi okból) - 2030.12.31"
        Assert.Contains(korlText, PlainText(XElement.Parse(App.DBConn.GetDataXML($"ID={stored}")).@text))
        ' The long line is printed whole, broken within the margins (none of it runs off the page); pdftotext drops a " -" that ends a line.
        PrintedPdf(PrintOut(doc), korlText.Split({" - "}, StringSplitOptions.None).Append("Dr. Teszt Elek (12345)").ToArray())
        doc.Close()
    End Sub

End Class
