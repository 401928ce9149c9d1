''' <summary>
''' GP job 37 behind the licence gate: the corrections of the settings dialog's maintenance page, a
''' user's (a wrong deregistration taken back) and, after the administrator's password, the data
''' corrections (the patients' TAJ rows joined again).
''' </summary>
Public Class GPAdminCorrectionTests

    <Fact>
    Public Sub GP37_UserCorrection_TakesBackAWrongDeregistration()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dim root = card.ExtraID
        card.Close()
        ' Let go by the card export (moved to another practice) and not yet reported.
        gp.FolderBrowserDialog.SelectedPath = App.AppDataFolder
        Dialogs.Answer(DialogResult.OK)     ' the patient search: the patient
        Dialogs.Answer(DialogResult.OK)     ' the folder
        Dialogs.Answer(DialogResult.Yes)    ' deregister the patient
        Click(gp.MainMenu, "TKEXP")
        InSettings(gp.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(k) PressCaption(k, "Téves kijelentés visszavonása (még nem lejelentett)"))
                                    Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
                                    Dialogs.Answer(DialogResult.Yes)      ' take it back?
                                    PressCaption(f, "Korrekciók")
                                End Sub)
        Assert.Equal({"0", ""}, App.DBConn.RunSqlToRow($"SELECT Status, ISNULL(DateClose,'') FROM Kartonok WHERE Root={root}").Select(Function(v) CStr(v)))
        Dim reopened = Application.OpenForms.OfType(Of nedForm)().Single(Function(c) c.ExtraID = root)
        reopened.Close()
    End Sub

    <Fact>
    Public Sub GP37_AdminCorrection_JoinsTheTAJRowsAgain()
        Dialogs.Reset()
        Dim gp = BeginGP()
        App.DBConn.SetConfig("AdminPWD", NucleusApplication.Security.GenerateHash("rendszergazda", New Text.UnicodeEncoding))
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        ' A reported card whose TAJ row was lost in a conversion.
        App.DBConn.RunSqlCmd("UPDATE Kartonok SET Status=1")
        App.DBConn.RunSqlCmd("DELETE FROM TAJ")
        Dim locked = True
        InSettings(gp.MainMenu, Sub(f)
                                    f.Controls.Find("AdminPWD", True).Single().Text = "rendszergazda"
                                    PressCaption(f, "Belépés")
                                    locked = Not f.Controls.Find("B_KorrAdmin", True).Single().Enabled
                                    Dialogs.Answer(Sub(k) PressCaption(k, "TAJ szám bekötések javítása"))
                                    Dialogs.Answer(DialogResult.Yes)      ' run it?
                                    PressCaption(f, "Adatkorrekciók")
                                End Sub)
        Assert.False(locked)
        Assert.Equal(CLng(App.DBConn.RunScalarQry("SELECT Root FROM Kartonok")), CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'")))
        Assert.Contains("Korrekció: A TAJ összerendelések javítása befejeződött.", Dialogs.Messages)
    End Sub

End Class
