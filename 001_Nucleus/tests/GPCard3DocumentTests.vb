Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common.ReportWindows

''' <summary>
''' GP job 9 behind the licence gate: the sleep apnoea questionnaire that the driving-licence
''' fitness opinion sends (Apnoe) for the patient.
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

End Class
