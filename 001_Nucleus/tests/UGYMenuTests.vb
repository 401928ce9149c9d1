Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports Xunit
Imports Sheets = NucleusGP.Tests.UGYSheetTests

''' <summary>
''' The on-call jobs of the main menu (UGY 11-25) behind the licence gate, each from its menu item.
''' </summary>
Public Class UGYMenuTests

    <Fact>
    Public Sub UGY15_CallLog_CallsAreLoggedAndListedAndAnEmptyOneIsRefused()
        Dim ugy = Sheets.Begin()
        Click(ugy.MainMenu, "Btn04")
        Dim log = Application.OpenForms.OfType(Of CallLog)().Single()
        Dim p = log.Controls.OfType(Of nedFormPanel)().Single()
        Sheets.Press(log, "_SAVE")
        Assert.Equal({"Hívásnapló: Nincs minden kötelező adat kitöltve. Kérem pótolja, majd próbálja újra!"}, Dialogs.Messages)
        For Each c In {("Minta Mária", "Magas láz"), ("Kovács Béla", "Mellkasi fájdalom")}
            p.SetControlValue("HIVO", c.Item1)
            p.SetControlValue("TELEFON", "+36 1 234 5678")
            p.SetControlValue("PANASZ", c.Item2)
            Sheets.Press(log, "_SAVE")
        Next
        Dim calls = log.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text)
        Assert.Equal({"Kovács Béla (+36 1 234 5678): Mellkasi fájdalom", "Minta Mária (+36 1 234 5678): Magas láz"}, calls)
        Assert.Equal("", p.GetControlValue("HIVO"))
        log.Close()
    End Sub

    <Fact>
    Public Sub UGY19_DorStatement_OpensWithTheDoctorFilledIn()
        Dim ugy = Sheets.Begin()
        Click(ugy.MainMenu, "TDBtn2")
        Dim doc = Application.OpenForms.OfType(Of RTFDocument)().Single()
        Dim text = doc.Controls.Find("RTB", True).OfType(Of RichTextBox)().Single().Text
        Assert.Contains("Alulírott Dr. Teszt Elek (pecsétszám: 12345) nyilatkozom", text)
        Assert.Equal("DÖR rendelkezések felülbírálása nyilatkozat", doc.Title)
    End Sub

End Class
