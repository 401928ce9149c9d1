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
        Dialogs.Answer(Sub(f)
                           Dim tree = f.Controls.OfType(Of TreeView)().Single()
                           tree.SelectedNode = tree.Nodes.Cast(Of TreeNode)().SelectMany(Function(n) n.Nodes.Cast(Of TreeNode)()).First(Function(n) n.Text = "Gépjárművezetői alkalmassági vélemény")
                           ButtonOf(f, "Kiválaszt").PerformClick()
                       End Sub)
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
        ' The restriction's code typed into the table's input row and Enter pressed.
        Dim korl = CType(doc.GetReportPanel().GetControl("ALKKORL"), telroZo.Common.nedForms.Controls.nedTableView).TableControl
        Dim nf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(korl, {korl.Items(0), 0})
        korl.EditBox.Text = "01"
        GetType(Control).GetMethod("OnKeyDown", nf).Invoke(korl.EditBox, {New KeyEventArgs(Keys.Enter)})
        ' Its validity typed into the third column.
        GetType(nedListView).GetMethod("BeginEdit", nf).Invoke(korl, {korl.Items(0), 2})
        korl.EditBox.Text = "2030.06.30"
        GetType(Control).GetMethod("OnKeyDown", nf).Invoke(korl.EditBox, {New KeyEventArgs(Keys.Enter)})
        SaveDocument(doc)
        Dim stored = App.DBConn.RunScalarQry($"SELECT ReportRecordID FROM Dokumentumok WHERE Root={card.ExtraID} AND ReportName='rtf_JogsiKorl'")
        Assert.Contains("Korlátozások: 01 Látásjavítás és/vagy szemvédelem - 2030.06.30", PlainText(XElement.Parse(App.DBConn.GetDataXML($"ID={stored}")).@text))
        PrintedPdf(PrintOut(doc), "Korlátozások: 01 Látásjavítás és/vagy szemvédelem - 2030.06.30", "Dr. Teszt Elek (12345)")
        doc.Close()
    End Sub

End Class
