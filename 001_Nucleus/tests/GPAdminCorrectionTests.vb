''' <summary>
''' GP job 37 behind the licence gate: the corrections of the settings dialog's maintenance page, a
''' user's (a wrong deregistration taken back, a drug's supply date, a new registration date) and,
''' after the administrator's password, the data corrections (the patients' TAJ rows joined again).
''' </summary>
Public Class GPAdminCorrectionTests

    <Fact>
    Public Sub GP37_UserCorrection_TakesBackAWrongDeregistration()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        ' The root is kept because the card is closed next, and it later picks out both the
        ' Kartonok row and the card that reappears.
        Dim root = card.ExtraID
        card.Close()
        ' Let go by the card export (moved to another practice) and not yet reported.
        gp.FolderBrowserDialog.SelectedPath = App.AppDataFolder
        ' These answers follow the order in which the export asks: the patient search, then the
        ' folder, then whether to deregister.
        Dialogs.Answer(DialogResult.OK)     ' the patient search: the patient
        Dialogs.Answer(DialogResult.OK)     ' the folder
        Dialogs.Answer(DialogResult.Yes)    ' deregister the patient
        ' The TKEXP menu item runs the card export with the answers queued above, which leaves the
        ' card deregistered but not yet reported.
        Click(gp.MainMenu, "TKEXP")
        ' The chooser answer is queued before "Korrekciók" is pressed because that button opens
        ' the list of corrections, and the queued answer then presses the caption of the one to
        ' run.
        InSettings(gp.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(k) PressCaption(k, "Téves kijelentés visszavonása (még nem lejelentett)"))
                                    Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
                                    Dialogs.Answer(DialogResult.Yes)      ' take it back?
                                    PressCaption(f, "Korrekciók")
                                End Sub)
        ' ISNULL turns a missing close date into an empty string, so an undone deregistration
        ' reads as status "0" with an empty close date.
        Assert.Equal({"0", ""}, App.DBConn.RunSqlToRow($"SELECT Status, ISNULL(DateClose,'') FROM Kartonok WHERE Root={root}").Select(Function(v) CStr(v)))
        ' Taking the deregistration back opens the card again, so exactly one open form carries
        ' this root.
        Dim reopened = Application.OpenForms.OfType(Of nedForm)().Single(Function(c) c.ExtraID = root)
        reopened.Close()
    End Sub

    <Fact>
    Public Sub GP37_UserCorrection_SetsTheDrugSupplyDate()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' Without the shipped drug database, code 200000011 would not resolve to the ALGOPYRIN
        ' name that the prescription and the correction dialog show.
        TakeOverUpdates("Nucleus.GP.update.xml")                      ' the drug database the update site ships
        Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
        Dim sheet = SheetFor(gp, "Btn03")
        sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "0")
        Press(sheet, "BtnSave")
        ' Thirty supplied days give the drug a supply date that the correction then overrides.
        Prescribe(sheet, "UjAkutGyszer", ("TTT", "200000011"), ("GYOGYSZER_NEV", "ALGOPYRIN 500 MG TABLETTA"), ("MENNYISEG", "1 doboz"), ("DOZIS", "3x1"), ("ELLATOTT_NAPOK", "30"))
        sheet.Close()
        card.Close()
        ' The offered items are captured inside the dialog callback, because the dialog is gone by
        ' the time InSettings returns.
        Dim offered As String() = Nothing
        InSettings(gp.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(k) PressCaption(k, "Gyógyszer ellátottság számláló kézi beálítása"))
                                    Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
                                    Dialogs.Answer(Sub(d)
                                                       Dim p = d.Controls.OfType(Of nedFormPanel)().Single()
                                                       ' The GYSZER combo lists the patient's prescribed
                                                       ' drugs, so it is expected to hold just the one drug
                                                       ' prescribed above.
                                                       offered = CType(p.GetControl("GYSZER"), ComboBox).Items.Cast(Of Object)().Select(Function(i) i.ToString()).ToArray()
                                                       p.SetComboValue("GYSZER", "200000011")
                                                       p.SetControlValue("ELLAT_DATUM", "2030.01.31")
                                                       PressCaption(d, "OK")
                                                   End Sub)
                                    PressCaption(f, "Korrekciók")
                                End Sub)
        Assert.Equal({"ALGOPYRIN 500 MG TABLETTA"}, offered)
        ' ELLATVA keeps the date exactly as typed, dots included.
        Assert.Equal("2030.01.31", CStr(App.DBConn.RunScalarQry($"SELECT ELLATVA FROM Gyogyszereles WHERE Root={card.ExtraID} AND OEP_TTT='200000011'")))
    End Sub

    <Fact>
    Public Sub GP37_UserCorrection_GivesANewRegistrationDate()
        Dialogs.Reset()
        Dim gp = BeginGP()
        Dim root = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").ExtraID
        ' Single is enough here because the new card is the only open nedForm.
        Application.OpenForms.OfType(Of nedForm)().Single().Close()
        ' The month's report of registrations has reported the card (its status 1).
        App.SzolgaltatoAdatok.Azonosito = "012345678"
        MonthsReport(gp.MainMenu, IO.Path.Combine(App.AppDataFolder, "Jelentesek"), "BKJEL", "BKEV", "BKHO")
        ' The month's report leaves an RTF document open, and the last one is closed.
        Application.OpenForms.OfType(Of RTFDocument)().Last().Close()
        InSettings(gp.MainMenu, Sub(f)
                                    Dialogs.Answer(Sub(k) PressCaption(k, "Új bejelentkezési dátum beállítása"))
                                    Dialogs.Answer(DialogResult.OK)       ' the patient search: the patient
                                    Dialogs.Answer(Sub(d)
                                                       d.Controls.Find("DATUM", True).Single().Text = "2024.02.01"
                                                       PressCaption(d, "OK")
                                                   End Sub)
                                    PressCaption(f, "Korrekciók")
                                End Sub)
        ' The new date is stored without separators, so "2024.02.01" becomes "20240201", and the
        ' status falls back from the reported 1 to 0.
        Assert.Equal({"0", "20240201"}, App.DBConn.RunSqlToRow($"SELECT Status, DateOpen FROM Kartonok WHERE Root={root}").Select(Function(v) CStr(v)))
        Dim reopened = Application.OpenForms.OfType(Of nedForm)().Single(Function(c) c.ExtraID = root)
        ' The reopened card shows the same date with dots in its BEJELENT_IDO field.
        Assert.Equal("2024.02.01", reopened.GetControlValue("REGISZTER", "BEJELENT_IDO"))
        reopened.Close()
    End Sub

    <Fact>
    Public Sub GP37_AdminCorrection_JoinsTheTAJRowsAgain()
        Dialogs.Reset()
        Dim gp = BeginGP()
        ' The stored hash is built from "rendszergazda" with UnicodeEncoding, the same text typed
        ' at login below.
        App.DBConn.SetConfig("AdminPWD", NucleusApplication.Security.GenerateHash("rendszergazda", New Text.UnicodeEncoding))
        NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110").Close()
        ' A reported card whose TAJ row was lost in a conversion.
        App.DBConn.RunSqlCmd("UPDATE Kartonok SET Status=1")
        ' Deleting every TAJ row after setting every card reported leaves a reported card with no
        ' TAJ row to match it.
        App.DBConn.RunSqlCmd("DELETE FROM TAJ")
        Dim locked = True
        InSettings(gp.MainMenu, Sub(f)
                                    f.Controls.Find("AdminPWD", True).Single().Text = "rendszergazda"
                                    PressCaption(f, "Belépés")
                                    ' The administrator's button is read right after login, so a
                                    ' wrong hash would leave it disabled and fail the assertion.
                                    locked = Not f.Controls.Find("B_KorrAdmin", True).Single().Enabled
                                    Dialogs.Answer(Sub(k) PressCaption(k, "TAJ szám bekötések javítása"))
                                    Dialogs.Answer(DialogResult.Yes)      ' run it?
                                    PressCaption(f, "Adatkorrekciók")
                                End Sub)
        Assert.False(locked)
        ' With only one card, the bare Root query is unambiguous, and the rejoined TAJ row must
        ' point at that root.
        Assert.Equal(CLng(App.DBConn.RunScalarQry("SELECT Root FROM Kartonok")), CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'")))
        Assert.Contains("Korrekció: A TAJ összerendelések javítása befejeződött.", Dialogs.Messages)
    End Sub

End Class
