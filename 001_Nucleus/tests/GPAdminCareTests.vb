Imports System.Windows.Forms
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports Xunit

''' <summary>
''' GP jobs 40, 42 and 44 behind the licence gate: the visit sheet's clinical work, vaccinations on
''' the master card, sick leave.
''' </summary>
Public Class GPAdminCareTests

    <Fact>
    Public Sub GP42_Vaccination_RecordedAndDeletedOnTheMasterCard()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dialogs.Answer(Sub(f)
                           With f.Controls.OfType(Of nedFormPanel)().Single()
                               .SetControlValue("DATUM", "2024.10.01")
                               .SetControlValue("Oltóanyag", "Influvac Tetra")
                               .SetControlValue("OLT_A_SZ", "X1234")
                           End With
                           GPAdminMenuTests.PressCaption(f, "OK")
                       End Sub)
        Press(card, "UjOltas")
        Assert.Contains("Influvac Tetra", CStr(App.DBConn.RunScalarQry($"SELECT XML FROM XMLSD WHERE PID={card.ExtraID} AND XTY='OL'")))
        Dim list = CType(card.FindPanel("VEDOOLTASOK").GetControl("_OLTASOK"), nedTableView)
        Assert.Equal(1, list.TableControl.Items.Count)
        Assert.Contains(list.TableControl.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)(), Function(s) s.Text = "Influvac Tetra")

        list.TableControl.Items(0).Selected = True
        Dialogs.Answer(DialogResult.Yes)      ' delete it?
        Press(card, "TorlOltas")
        Assert.Equal(0L, CLng(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM XMLSD WHERE PID={card.ExtraID} AND XTY='OL'")))
        Assert.Equal(0, list.TableControl.Items.Count)
        card.Close()
    End Sub

    <Fact>
    Public Sub GP40_VisitSheet_VitalSignsGiveTheBMIAndAreSaved()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
        Click(gp.MainMenu, "Btn03")
        Dim sheet = Application.OpenForms.OfType(Of nedForm)().Single(Function(f) f.RootPanel = "BETEGFORGNAPLO")
        sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
        Dim bmi = (72 / (1.7 * 1.7)).ToString("0.0")
        With sheet.FindPanel("VIZSGALATOK")
            .SetControlValue("MAGASSAG", "170")
            .SetControlValue("TESTSULY", "72")
            .SetControlValue("VERNYOMAS", "130/85")
            Assert.Equal(bmi, .GetControlValue("BMI"))
        End With
        Press(sheet, "BtnSave")
        Dim rec = CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Type='VizsgalatiLap' AND Root={card.ExtraID}"))
        Dim vitals = App.DBConn.GetDataXML($"Root={rec} AND RecordType='Vizsgalat'")
        Assert.Contains("VERNYOMAS=""130/85""", vitals)
        Assert.Contains($"BMI=""{bmi}""", vitals)
        sheet.Close()
        card.Close()
    End Sub

End Class
