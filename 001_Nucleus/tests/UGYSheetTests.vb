Imports Nucleus
Imports telroZo.Common

''' <summary>
''' The on-call examination sheet and the work done on it (UGY jobs 1-9), behind the licence gate.
''' </summary>
Public Class UGYSheetTests

    ''' <summary>Closes the windows earlier tests left open (not the main windows) and begins the on-call front-end.</summary>
    Friend Shared Function Begin() As NucleusUGY
        ' The main windows are kept. ToList takes a snapshot first, because closing or disposing a
        ' window changes Application.OpenForms, and enumerating a collection while it changes
        ' throws.
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(w) Not TypeOf w Is NucleusMenubar AndAlso Not TypeOf w Is SplashScreen).ToList()
            ' Cards are dropped: closing would check their fields again. Other windows close, freeing their slots.
            If TypeOf f Is nedForm Then f.Dispose() Else f.Close()
        Next
        ' Reset runs after the loop, so anything the closes put into Dialogs is reset before
        ' BeginUGY starts the front-end. Every test's message assertions start from this point.
        Dialogs.Reset()
        ' Every test keeps the returned NucleusUGY and reaches the menu (MainMenu) and the event
        ' entry point (CallBack) through it.
        Return BeginUGY()
    End Function

    ''' <summary>A new examination sheet (Btn03) with the patient's data typed in.</summary>
    Friend Shared Function NewSheet(ugy As NucleusUGY, taj As String, family As String, given As String, born As String) As nedForm
        ' Btn03 opens a window titled "Új vizsgálat". Single throws if none or more than one such
        ' window is open. A saved sheet's title changes to the patient key (see UGY01), so saved
        ' sheets don't collide. An unsaved sheet left open would, which is why UGY01 disposes its
        ' refused sheet before the next call.
        Click(ugy.MainMenu, "Btn03")
        Dim f = Application.OpenForms.OfType(Of nedForm)().Single(Function(w) w.Text = "Új vizsgálat")
        ' All four patient fields sit on the SZEMADATOK panel. The birth date is typed in
        ' yyyy.MM.dd form, and the saved record key repeats it as it was typed.
        Dim p = f.FindPanel("SZEMADATOK")
        p.SetControlValue("TAJSZAM", taj)
        p.SetControlValue("CSALADI_NEV", family)
        p.SetControlValue("KERESZTNEV", given)
        p.SetControlValue("SZUL_IDO", born)
        Return f
    End Function

    ''' <summary>A saved examination sheet of a patient.</summary>
    Friend Shared Function SavedSheet(ugy As NucleusUGY, Optional taj As String = "111 111 110") As nedForm
        ' Only the TAJ number varies. The default "111 111 110" is the number UGY02 shows being
        ' accepted and matched once it has been saved.
        Dim f = NewSheet(ugy, taj, "Minta", "Mária", "1950.01.01")
        ' The sheet stays open after saving, so callers can use its RecID and press its buttons.
        Press(f, "BtnSave")
        Return f
    End Function

    <Fact>
    Public Sub UGY01_ExamSheet_NewSheetIsSavedAndOpensAgain()
        ' Begin runs first in every test, so each test starts with only the main windows open.
        Dim ugy = Begin()
        ' Saved with the family name empty, the sheet is refused and leaves no rows.
        Dim refused = NewSheet(ugy, "111 111 110", "", "Mária", "1950.01.01")
        Press(refused, "BtnSave")
        ' The check names the SZEMADATOK panel whose required field (CSALADI_NEV here) is empty.
        Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A(z) SZEMADATOK kötelező adatai nincsenek kitöltve"))
        ' Both counts are summed, so one scalar shows that neither the sheet table nor the TAJ
        ' table got a row. A nonzero sum would mean the refused save wrote something.
        Assert.Equal(0, CInt(App.DBConn.RunScalarQry("SELECT (SELECT COUNT(*) FROM Kartonok) + (SELECT COUNT(*) FROM TAJ)")))
        ' Disposed, not closed, for the same reason as in Begin. This also frees the "Új
        ' vizsgálat" title for the next NewSheet.
        refused.Dispose()
        Dim f = NewSheet(ugy, "111 111 110", "Minta", "Mária", "1950.01.01")
        f.FindPanel("PANASZOK").SetControlValue("PANASZOK", "Magas láz két napja")
        f.FindPanel("CIM").SetControlValue("HELYSEG", "Szeged")
        Press(f, "BtnSave")

        ' Only one sheet has been saved so far, so the scalar query is unambiguous.
        Dim sheet = CLng(App.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE Type='VizsgalatiLap'"))
        ' The TAJ table maps the number to the patient's Root record. That record's key is built
        ' as "family given (birth date)".
        Dim patient = CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'"))
        Assert.Equal("Minta Mária (1950.01.01)", App.DBConn.GetRecordKey(patient))
        ' The sheet points at its patient through ExtraID. The count on ExtraID later in this test
        ' relies on this link.
        Assert.Equal(patient, CLng(App.DBConn.RunScalarQry($"SELECT ExtraID FROM Kartonok WHERE RecordID={sheet}")))
        ' After saving, the title begins with the patient key and " : ".
        Assert.StartsWith("Minta Mária (1950.01.01) : ", f.Text)
        f.Close()

        ' The day's list (or a search) opens the saved sheet again with what was written on it.
        ugy.CallBack(Nothing, New nedEventArgs(EventTypes.EditValue, sheet))
        ' The first sheet was closed above, so the reopened one is the only nedForm.
        Dim again = Application.OpenForms.OfType(Of nedForm)().Single()
        ' TrimEnd lets the reloaded memo carry trailing blanks without failing the check.
        Assert.Equal("Magas láz két napja", again.GetControlValue("PANASZOK", "PANASZOK").TrimEnd())
        ' The log number equals the sheet's own record key. ORVKOD is filled with the doctor code
        ' 12345, the same code UGY05 finds printed after the doctor's name.
        Assert.Equal(App.DBConn.GetRecordKey(sheet), again.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"))
        Assert.Equal("12345", again.GetControlValue("BETEGFORGNAPLO", "ORVKOD"))

        ' "Új vizsgálat a betegnek" begins the patient's next sheet with the patient's data, and it is saved for the patient.
        Press(again, "_UJVIZSG")
        ' The new sheet is again titled "Új vizsgálat", so it can be told apart from the
        ' still-open saved one.
        Dim [next] = Application.OpenForms.OfType(Of nedForm)().Single(Function(w) w.Text = "Új vizsgálat")
        ' Four SZEMADATOK fields plus HELYSEG from the CIM panel are compared in order, against
        ' the values typed on the first sheet.
        Assert.Equal({"111 111 110", "Minta", "Mária", "1950.01.01", "Szeged"}, {"TAJSZAM", "CSALADI_NEV", "KERESZTNEV", "SZUL_IDO"}.Select(Function(c) [next].GetControlValue("SZEMADATOK", c)).Concat({[next].GetControlValue("CIM", "HELYSEG")}))
        Press([next], "BtnSave")
        ' Two sheets now share the patient: the first one and the one begun from it. The refused
        ' sheet never saved.
        Assert.Equal(2, CInt(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Kartonok WHERE ExtraID={patient}")))

        ' The patient's next visit, begun from the TAJ number, takes the patient over with the earlier visits.
        Dim visit = NewSheet(ugy, "111 111 110", "", "", "")
        Dim p = visit.FindPanel("SZEMADATOK")
        ' A TAJVALID event on TAJSZAM stands for leaving the field. The known number fills the
        ' patient's data into the same panel.
        ugy.CallBack(p, New oEventArgs("TAJVALID", p.GetControl("TAJSZAM"), "TAJSZAM"))
        Assert.Equal("Minta", p.GetControlValue("CSALADI_NEV"))
        Dim visits = 0
        ' The answer is registered before the Press that opens the history window. It counts the
        ' visit list rows and closes the window, so Press can return.
        Dialogs.Answer(Sub(w)
                           visits = w.Controls.Find("_MEGJELENESEK", True).OfType(Of ListView)().Single().Items.Count
                           w.Close()
                       End Sub)
        Press(visit, "_KORMEGJ")
        ' This sheet is unsaved, so it doesn't count. Only the two saved sheets are listed.
        Assert.Equal(2, visits)

        ' A sheet of a patient without a TAJ number, opened again and saved again, stays the patient's.
        visit.Dispose()
        ' An empty TAJ is still saved. Such a sheet is told apart by a negative ExtraID.
        Press(NewSheet(ugy, "", "Névtelen", "Nándor", "1970.03.03"), "BtnSave")
        ' ExtraID<0 selects the one sheet saved without a TAJ number.
        ugy.CallBack(Nothing, New nedEventArgs(EventTypes.EditValue, App.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE ExtraID<0")))
        ' Earlier sheets of this test are still open, so the reopened one is taken as the last
        ' window opened.
        Dim noTaj = Application.OpenForms.OfType(Of nedForm)().Last()
        Press(noTaj, "BtnSave")
        ' The sheet's ExtraID is the negative of its SZEMADATOK RecordID. Saving it a second time
        ' keeps that link.
        Assert.Equal(-noTaj.FindPanel("SZEMADATOK").RecordID, CLng(App.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE ExtraID<0")))
    End Sub

    <Fact>
    Public Sub UGY02_IdentifyPatient_SearchFillsTheNewSheetWithTheEarlierData()
        Dim ugy = Begin()
        ' Two different patients are saved, so the search has something to leave out.
        Dim first = NewSheet(ugy, "111 111 110", "Minta", "Mária", "1950.01.01")
        first.FindPanel("CIM").SetControlValue("HELYSEG", "Szeged")
        Press(first, "BtnSave")
        Press(NewSheet(ugy, "123 456 788", "Kovács", "Béla", "1960.02.02"), "BtnSave")

        ' A new sheet is opened directly, so only the search can fill it.
        Click(ugy.MainMenu, "Btn03")
        Dim f = Application.OpenForms.OfType(Of nedForm)().Single(Function(w) w.Text = "Új vizsgálat")
        Dim listed = 0
        ' The search window is answered by typing "minta 1950", counting the rows it lists and
        ' confirming with OK. The row listed is what fills the sheet.
        Dialogs.Answer(Sub(w)
                           w.Controls.OfType(Of TextBox)().Single().Text = "minta 1950"
                           listed = w.Controls.OfType(Of ListView)().Single().Items.Count
                           w.DialogResult = DialogResult.OK
                       End Sub)
        Press(f, "_BETEGKERESO")
        ' "minta 1950" matches the family name and birth year of Minta Mária only, so Kovács Béla
        ' is filtered out and one row is listed.
        Assert.Equal(1, listed)
        Assert.Equal("111 111 110", f.GetControlValue("SZEMADATOK", "TAJSZAM"))
        Assert.Equal("Mária", f.GetControlValue("SZEMADATOK", "KERESZTNEV"))
        ' The address comes over too, from the CIM panel of the earlier sheet.
        Assert.Equal("Szeged", f.GetControlValue("CIM", "HELYSEG"))
    End Sub

    <Fact>
    Public Sub UGY02_IdentifyPatient_KnownTajBringsThePatientAndBadTajIsRefused()
        Dim ugy = Begin()
        ' The saved sheet makes 111 111 110 a number that the database already knows.
        SavedSheet(ugy)
        Click(ugy.MainMenu, "Btn03")
        Dim f = Application.OpenForms.OfType(Of nedForm)().Single(Function(w) w.Text = "Új vizsgálat")
        Dim p = f.FindPanel("SZEMADATOK")
        ' Leaving the TAJ field checks it: a wrong check digit is refused.
        p.SetControlValue("TAJSZAM", "111 111 111")
        ugy.CallBack(p, New oEventArgs("TAJVALID", p.GetControl("TAJSZAM"), "TAJSZAM"))
        Assert.Equal("TAJ ellenőrzés: A megadott TAJ szám (111 111 111) hibás!", Dialogs.Messages.Last())
        ' A refused number fills nothing, so the family name stays empty.
        Assert.Equal("", p.GetControlValue("CSALADI_NEV"))
        ' A number the service has seen brings the patient's data.
        p.SetControlValue("TAJSZAM", "111 111 110")
        ugy.CallBack(p, New oEventArgs("TAJVALID", p.GetControl("TAJSZAM"), "TAJSZAM"))
        ' Only the start of the message is checked.
        Assert.StartsWith("TAJ szám találat: A megadott TAJ szám már létezik az adatbázisban!", Dialogs.Messages.Last())
        Assert.Equal("Minta", p.GetControlValue("CSALADI_NEV"))
        Assert.Equal("1950.01.01", p.GetControlValue("SZUL_IDO"))
    End Sub

    <Fact>
    Public Sub UGY03_DataEntryAids_VitalSignsAreCheckedAidsShownAndF1ListsTheReasonsOfCare()
        Dim ugy = Begin()
        Dim f = NewSheet(ugy, "111 111 110", "Minta", "Mária", "1950.01.01")
        Dim v = f.FindPanel("VIZSGALATOK")
        v.SetControlValue("MAGASSAG", "180")
        v.SetControlValue("TESTSULY", "81")
        ' BMI = 81 / 1.80² = 81 / 3.24 = 25.0. It is formatted with the current culture's decimal
        ' separator, so the expectation is built the same way.
        Assert.Equal((25.0).ToString("0.0"), v.GetControlValue("BMI"))
        v.SetControlValue("VERNYOMAS", "150/085")
        ' 150/085 is coloured yellow, a warning rather than the red the fever below gets.
        Assert.Equal(Drawing.Color.Yellow, v.GetControl("VERNYOMAS").BackColor)
        v.SetControlValue("PULZUS", "072")
        Assert.Equal(Drawing.Color.White, v.GetControl("PULZUS").BackColor)
        v.SetControlValue("LAZ", "36,6")                    ' the temperature, as the Hungarian locale writes it
        Assert.Equal(Drawing.Color.White, v.GetControl("LAZ").BackColor)
        v.SetControlValue("LAZ", "39,4")
        ' 36,6 stays white and 39,4 turns red. The comma form is parsed as the decimal number.
        Assert.Equal(Drawing.Color.Red, v.GetControl("LAZ").BackColor)
        ' Typed key by key, each partial value is checked too; the last one gives the colour.
        For Each typed In {"PULZUS|7", "PULZUS|72", "VERNYOMAS|1", "VERNYOMAS|120/80", "LAZ|3"}
            ' Each entry is split on "|" into the field name and the value typed.
            v.SetControlValue(typed.Split("|"c)(0), typed.Split("|"c)(1))
        Next
        Assert.Equal({Drawing.Color.White, Drawing.Color.White, Drawing.Color.White}, {"PULZUS", "VERNYOMAS", "LAZ"}.Select(Function(c) v.GetControl(c).BackColor))
        ' A double click on a medical aid shows its data from the drug database.
        App.DBConn.RunSqlCmd("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV) VALUES ('100000001', 'JÁRÓKERET ALUMÍNIUM')")
        Dim gyse = CType(f.FindPanel("GYSE").GetControl("GYSELIST"), Controls.nedTableView).TableControl
        Turn(gyse)
        ' The inserted row carries the code in its second column and is selected, so the double
        ' click acts on it.
        gyse.Items.Insert(0, New ListViewItem({"Járókeret", "100000001", "1"})).Selected = True
        ' OnMouseDoubleClick is protected, so reflection raises it. The arguments describe a
        ' two-click left button press.
        GetType(Control).GetMethod("OnMouseDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(gyse, {New MouseEventArgs(MouseButtons.Left, 2, 2, 2, 0)})
        ' The popup shows the OEP_NEV name looked up by the selected row's code.
        Assert.Contains("JÁRÓKERET ALUMÍNIUM", PopupControl().Controls(0).Text)
        PopupHost().Close()
        ' The post code brings its town from the shipped post code list.
        Dim cim = f.FindPanel("CIM")
        cim.SetControlValue("IR_SZAM", "6720")
        ' 6720 is looked up in the post code list, and its town fills HELYSEG.
        Assert.Equal("Szeged", cim.GetControlValue("HELYSEG"))

        ' F1 on the reason of care lists the reasons; the pick is the field's value.
        Dim p = f.FindPanel("BETEGFORGNAPLO")
        ' An F1Pressed event on ELL_OK opens the list of reasons as a popup.
        ugy.CallBack(p, New oEventArgs("F1Pressed", p.GetControl("ELL_OK"), "ELL_OK"))
        Dim popup = OpenPopup()
        Dim list = popup.Controls.OfType(Of ListView)().Single()
        Assert.Equal({"1 - Betegség", "2 - Baleset"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        list.Items(1).Selected = True
        Run(popup, "Pick")
        ' The list shows "code - name" captions, but the combo stores only the code: picking "2 -
        ' Baleset" gives "2".
        Assert.Equal("2", p.GetComboValue("ELL_OK"))

        ' F2 on a referral's institution code lists the institutions the update site ships; the pick fills the code and the name.
        TakeOverUpdates("Nucleus.UGY.update.xml")
        ' The sheet is saved before _UJIRAT, as every referral in these tests is written from a
        ' saved sheet.
        Press(f, "BtnSave")
        Dialogs.Answer(Sub(w) ChooseTemplate(w, "Beutalo"))
        Press(f, "_UJIRAT")
        Dim r = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single().GetReportPanel()
        ' An F2Pressed event on the referral panel's KGY_KOD field opens the institution finder.
        ugy.CallBack(r, New oEventArgs("F2Pressed", r.GetControl("KGY_KOD"), "KGY_KOD"))
        Dim finder = PopupControl()
        Dim found = finder.Controls.OfType(Of ListView)().Single()
        Assert.Contains("Semmelweis Egyetem", found.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text))
        found.Items(0).Selected = True
        Run(finder, "Pick")
        ' The pick writes the code into KGY_KOD and "institution, department" into KGY_NEV.
        Assert.Equal({"010000011", "Semmelweis Egyetem, Kardiológia"}, {r.GetControlValue("KGY_KOD"), r.GetControlValue("KGY_NEV")})
    End Sub

    <Fact>
    Public Sub UGY04_PatientHistory_EarlierVisitsAreListed()
        Dim ugy = Begin()
        ' Two visits are saved. Only the first sets ELL_OK to 2, so the history can show which
        ' visit a value belongs to.
        For Each pressure In {"150/085", "130/080"}
            Dim sheet = NewSheet(ugy, "111 111 110", "Minta", "Mária", "1950.01.01")
            If pressure = "150/085" Then sheet.FindPanel("BETEGFORGNAPLO").SetComboValue("ELL_OK", "2")
            sheet.FindPanel("VIZSGALATOK").SetControlValue("VERNYOMAS", pressure)
            Press(sheet, "BtnSave")
        Next
        Dim f = NewSheet(ugy, "111 111 110", "Minta", "Mária", "1950.01.01")
        ' visits keeps each history row as an array of its column texts, filled inside the dialog
        ' answer.
        Dim visits As String()() = Nothing, earlier As String = Nothing
        Dialogs.Answer(Sub(w)
                           Dim list = w.Controls.Find("_MEGJELENESEK", True).OfType(Of ListView)().Single()
                           visits = list.Items.Cast(Of ListViewItem)().
                               Select(Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(c) c.Text).ToArray()).ToArray()
                           ' F3 on a visit shows that earlier sheet.
                           list.Items(0).Selected = True
                           ' Item 0 is the newest visit, so the sheet shown for it holds 130/080.
                           ugy.CallBack(list.Parent, New oEventArgs("F3Pressed", list, "_MEGJELENESEK"))
                           earlier = PopupControl().Controls.OfType(Of RichTextBox)().Single().Text
                           w.Close()
                       End Sub)
        Press(f, "_KORMEGJ")
        Assert.Equal(2, visits.Length)
        ' The history's first column is the RecordID, listed newest first. The new unsaved sheet
        ' is not among them.
        Assert.Equal(App.DBConn.RunSqlToList("SELECT RecordID FROM Kartonok ORDER BY RecordID DESC"), visits.Select(Function(v) v(0)))
        ' visits(1) is the older visit, and its fourth column holds the reason of care as "code -
        ' name".
        Assert.Equal("2 - Baleset", visits(1)(3))
        Assert.Contains("130/080", earlier)

        ' F3 on a field of the new sheet shows the earlier sheets' values, on the blood pressure their chart.
        Dim p = f.FindPanel("BETEGFORGNAPLO")
        ugy.CallBack(p, New oEventArgs("F3Pressed", p.GetControl("ELL_OK"), "ELL_OK"))
        ' Only one text is shown, "2 - Baleset". Of the two earlier sheets, just the first set
        ' ELL_OK.
        Assert.Equal("2 - Baleset", PopupControl().Controls.OfType(Of TextBox)().Single().Text)
        p = f.FindPanel("VIZSGALATOK")
        ugy.CallBack(p, New oEventArgs("F3Pressed", p.GetControl("VERNYOMAS"), "VERNYOMAS"))
        ' The chart's private _data array is read by reflection. Each row is one visit and holds
        ' the values parsed from "150/085" and "130/080".
        Dim chart = CType(GetType(nedChart).GetField("_data", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(PopupControl()), Double(,))
        ' Column 1 holds the systolic value and column 0 the diastolic. Row 0 is the older visit,
        ' so the chart runs oldest first, unlike the history list.
        Assert.Equal({150.0, 85.0, 130.0, 80.0}, {chart(0, 1), chart(0, 0), chart(1, 1), chart(1, 0)})
        PopupHost().Close()

        ' Korábbi vizsgálati lapok shows the patient's earlier sheets whole, the newest first.
        Press(f, "_REGIVIZSG")
        ' The list holds the two saved sheets. The text box shows the newest, with 130/080.
        Assert.Equal(2, PopupControl().Controls.OfType(Of ListBox)().Single().Items.Count)
        Assert.Contains("130/080", PopupControl().Controls.OfType(Of RichTextBox)().Single().Text)
        PopupHost().Close()
    End Sub

    <Fact>
    Public Sub UGY05_AmbulanceSheet_PrintFormFillsTheSheetFromTheVisit()
        Dim ugy = Begin()
        Dim f = NewSheet(ugy, "111 111 110", "Minta", "Mária", "1950.01.01")
        f.FindPanel("PANASZOK").SetControlValue("PANASZOK", "Magas láz két napja")
        f.FindPanel("VIZSGALATOK").SetControlValue("VERNYOMAS", "150/085")
        f.FindPanel("TERAPIAK").SetControlValue("TERAPIAK", "Paracetamol, folyadékpótlás")
        Press(f, "BtnSave")
        ' Printing follows the save. The ParentID check below compares the printout's parent with
        ' the sheet's saved RecID.
        Press(f, "BtnPrint")
        Dim sheet = Application.OpenForms.OfType(Of RTFDocument)().Single()
        Dim text = Box(sheet).Text
        For Each expected In {"Ambuláns lap", "Minta Mária", "111 111 110", "E12345", "12345", f.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"),
                              "Magas láz két napja", "Vérnyomás: 150/085", "Paracetamol, folyadékpótlás", "Budapest, " & Today.ToString("yyyy.MM.dd"), "Dr. Teszt Elek (12345)"}
            Assert.Contains(expected, text)
        Next
        Assert.Equal(f.RecID, sheet.ParentID)
        ' The printed PDF must carry the same key texts as the on-screen document.
        PrintedPdf(PrintOut(sheet), "Ambuláns lap", "Minta Mária", "Magas láz két napja", "Vérnyomás: 150/085")
        ' Reopened from the patient's earlier visits and saved twice, the memos stay as they were.
        Dim id = f.RecID, lookup = NewSheet(ugy, "111 111 110", "Minta", "Mária", "1950.01.01")
        f.Dispose()
        ' Three rounds show that repeated reopening and saving keeps PANASZOK unchanged. Each
        ' round disposes the reopened sheet, so the next round finds exactly one window with that
        ' RecID.
        For i = 1 To 3
            Dialogs.Answer(Sub(w)
                               Dim list = w.Controls.Find("_MEGJELENESEK", True).OfType(Of ListView)().Single()
                               list.Items(0).Selected = True
                               ' MegjDblClicked stands for a double click on the selected visit
                               ' and opens that sheet.
                               ugy.CallBack(list.Parent, New oEventArgs("MegjDblClicked", list, "_MEGJELENESEK"))
                               w.Close()
                           End Sub)
            Press(lookup, "_KORMEGJ")
            f = Application.OpenForms.OfType(Of nedForm)().Single(Function(w) w.RecID = id)
            Assert.Equal("Magas láz két napja", f.GetControlValue("PANASZOK", "PANASZOK"))
            Press(f, "BtnSave")
            f.Dispose()
        Next
    End Sub

    ''' <summary>A drug of the drug database (test input).</summary>
    Friend Shared Sub Drug(ttt As String, name As String)
        ' The packaging and dose columns are fixed. Only the code and the name vary between drugs.
        App.DBConn.RunParametricSql("INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV, OEP_KSZ, ADAG_MENNY) VALUES (@T, @N, '20x', '20')", "@T", ttt, "@N", name)
    End Sub

    ''' <summary>Prescribes a drug on the sheet through its "new drug" button and the prescription window.</summary>
    Friend Shared Sub Prescribe(f As nedForm, ttt As String)
        Dialogs.Answer(Sub(w)
                           ' The prescription window's text boxes are found by name anywhere in
                           ' its control tree. Single throws if a name is missing or repeated.
                           Dim fld = Function(n As String) w.Controls.Find(n, True).OfType(Of TextBox)().Single()
                           fld("TTT").Text = ttt
                           ' After the code is typed, the window's TTTChanged handler is run with
                           ' the window as sender, so the code is taken up.
                           Run(w, "TTTChanged", w, EventArgs.Empty)
                           fld("MENNYISEG").Text = "1"
                           fld("DOZIS").Text = "1-0-1"
                           ' Clicked after the answer returns, so that the message it brings is answered too.
                           Dim save = w.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Mentés")
                           ' The button is captured while the window is answered. PerformClick is
                           ' then queued on the window's message loop.
                           w.BeginInvoke(New Action(AddressOf save.PerformClick))
                       End Sub)
        ' The answer above must be registered before this button opens the prescription window.
        Press(f, "_UJGYSZ")
    End Sub

    <Fact>
    Public Sub UGY06_Prescribing_TheDrugIsSavedOnTheSheet()
        Dim ugy = Begin()
        Drug("123456789", "Algopyrin 500 mg tabletta")
        Dim f = SavedSheet(ugy)
        Prescribe(f, "123456789")
        ' The prescription hangs on the sheet through Parent, and its Type is "T".
        Dim rcp = App.DBConn.RunSqlToRow($"SELECT RecordID, Type FROM Receptek WHERE Parent={f.RecID}")
        Assert.Equal("T", CStr(rcp(1)))
        ' The prescription's content is kept as XML under its RecordID, so the drug name and
        ' dosage are checked there.
        Dim xml = App.DBConn.GetDataXML("ID=" & CLng(rcp(0)))
        Assert.Contains("Algopyrin 500 mg tabletta", xml)
        Assert.Contains("1-0-1", xml)
        Assert.Contains("Gyógyszer felírás: A recept tartalma elmentésre került.", Dialogs.Messages)
        Dim table = CType(f.FindPanel("GYOGYSZERELES").GetControl("_AKT_GYOGYSZ"), telroZo.Common.nedForms.Controls.nedTableView)
        ' The sheet's current drug table shows the prescribed drug as its only row.
        Assert.Equal("Algopyrin 500 mg tabletta", table.TableControl.Items.Cast(Of ListViewItem)().Single().Text)
        ' A second drug, not printed yet, is deleted ("Recept törlése").
        Drug("223456789", "Rubophen 500 mg tabletta")
        Prescribe(f, "223456789")
        ' The second prescription is row 1. It is selected, and the deletion is confirmed with
        ' Yes.
        table.TableControl.Items(1).Selected = True
        Dialogs.Answer(DialogResult.Yes)
        Press(f, "_DELRCP")
        ' Only the first prescription's RecordID remains under the sheet.
        Assert.Equal({CStr(rcp(0))}, App.DBConn.RunSqlToList($"SELECT RecordID FROM Receptek WHERE Parent={f.RecID}"))
        Assert.Equal(1, table.TableControl.Items.Count)
        ' Printing issues it: it is printed today.
        Dim since = Date.Now
        Press(f, "_PRINTRCP")
        ' Printing stamps today's date on the prescription.
        Assert.Equal(Today, CDate(App.DBConn.RunScalarQry($"SELECT Printed FROM Receptek WHERE Parent={f.RecID}")).Date)
        PrintedPdf(since, "Név: Minta Mária TAJ: 111 111 110", "Algopyrin 500 mg tabletta", "S.: 1-0-1")

        ' The patient's next sheet lists the drugs of the earlier one (Korábbi gyógyszerfelírások).
        Dim [next] = SavedSheet(ugy)
        Dim earlier As String() = Nothing
        Dialogs.Answer(Sub(w)
                           ' The third column (SubItems(2)) of the earlier-prescriptions list
                           ' holds the drug name.
                           earlier = w.Controls.Find("_KOR_GYOGYSZEREK", True).OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(2).Text).ToArray()
                           w.Close()
                       End Sub)
        Dim nextTable = [next].FindPanel("GYOGYSZERELES").GetControl("_AKT_GYOGYSZ")
        Turn(nextTable)
        TableTool(nextTable, "Korábbi gyógyszerfelírások")
        ' The deleted Rubophen is not listed, only the printed Algopyrin.
        Assert.Equal({"Algopyrin 500 mg tabletta"}, earlier)
    End Sub

    ''' <summary>Chooses a template in the template list.</summary>
    Friend Shared Sub ChooseTemplate(w As Form, name As String)
        ' The template is matched by its item Tag, not its caption. Single throws if no item or
        ' more than one has that Tag.
        w.Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Single(Function(i) CStr(i.Tag) = name).Selected = True
        PressCaption(w, "Kiválaszt")
    End Sub

    <Fact>
    Public Sub UGY08_Documents_ReferralWrittenOnTheSheetIsStoredAndListed()
        Dim ugy = Begin()
        Dim f = SavedSheet(ugy)
        ' The template answer must be in place before _UJIRAT opens the template list.
        Dialogs.Answer(Sub(w) ChooseTemplate(w, "Beutalo"))
        Press(f, "_UJIRAT")
        Dim rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
        ' The referral text starts pre-filled with the patient's name, TAJ number and birth date.
        Assert.Contains("Beteg: Minta Mária (TAJ: 111 111 110, szül.: 1950.01.01)", rep.GetReportElement("SZOVEG").Text)
        Dim p = rep.GetReportPanel()
        p.SetControlValue("TOV_OK", "Kórházi felvétel")
        p.SetControlValue("KGY_NEV", "Szent János Kórház")
        p.SetControlValue("BNO", "J1890")
        ' A word wider than the printed line (lab results typed without spaces).
        Const lab = "Labor:WBC=14,2;RBC=4,1;HGB=128;HCT=0,38;PLT=412;CRP=86,4;PCT=0,9;Na=138;K=4,2;Kreatinin=96;GFR=74;Troponin=12"
        ' vbLf puts the long word on its own line. The print check later in this test expects it
        ' whole in the PDF.
        rep.GetReportElement("SZOVEG").Text &= vbLf & lab
        SaveDocument(rep)
        ' The document row links to the sheet through Parent. FormDataRecID points at the XML that
        ' holds the panel values.
        Dim doc = App.DBConn.RunSqlToRow($"SELECT ID, Description, FormDataRecID FROM Dokumentumok WHERE Parent={f.RecID}")
        Assert.Equal("Beutaló", CStr(App.DBConn.RunScalarQry($"SELECT DocType FROM Dokumentumok WHERE ID={doc(0)}")))
        ' The panel's KGY_NEV value is stored in the form data XML, not in the document row.
        Assert.Contains("Szent János Kórház", App.DBConn.GetDataXML("ID=" & CLng(doc(2))))

        ' The open sheet lists the referral saved from it.
        rep.Close()
        Dim list = CType(f.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK"), telroZo.Common.nedForms.Controls.nedTableView)
        ' The referral list's first column is the document ID. Columns 2 and 3 hold the reason for
        ' referral and the institution.
        Assert.Equal({CStr(doc(0))}, list.TableControl.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        Assert.Equal({"Kórházi felvétel", "Szent János Kórház"}, {list.TableControl.Items(0).SubItems(2).Text, list.TableControl.Items(0).SubItems(3).Text})

        ' Its buttons open it with what was typed into it (also on its print, the wide word broken inside the page) and, once the user agrees, delete it with its records.
        list.TableControl.Items(0).Selected = True
        Press(f, "_TOVKNYIT")
        rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
        Assert.Contains("Beteg: Minta Mária", rep.GetReportElement("SZOVEG").Text)
        ' The reopened referral shows its text and all three panel values that were typed.
        Assert.Equal({"Kórházi felvétel", "Szent János Kórház", "J1890"}, {"TOV_OK", "KGY_NEV", "BNO"}.Select(Function(n) rep.GetReportPanel().GetControlValue(n)))
        PrintedPdf(PrintOut(rep), "Kórházi felvétel", "Szent János Kórház", "J1890", lab)
        ' Yes is queued before the delete button, which asks for agreement.
        Dialogs.Answer(DialogResult.Yes)
        Press(f, "_TOVKTORL")
        Assert.Equal(0, CInt(App.DBConn.RunScalarQry($"SELECT COUNT(*) FROM Dokumentumok WHERE ID={doc(0)}")))
        ' Deleting removes the document row and also its form data row in Data.
        Assert.Null(App.DBConn.RunScalarQry($"SELECT ID FROM Data WHERE ID={doc(2)}"))
        Assert.Empty(list.TableControl.Items)
    End Sub

    <Fact>
    Public Sub UGY08_Documents_CertificateFromTheMenuForAPatient()
        Dim ugy = Begin()
        ' The sheet is closed, so the certificate is started from the main menu, not from the
        ' sheet.
        SavedSheet(ugy).Close()
        ' Two answers are registered, the template list first and then the patient search, in the
        ' order the Btn05 flow shows them. The search "minta" finds the one patient.
        Dialogs.Answer(Sub(w) ChooseTemplate(w, "OrvosiIgazolas"))
        Dialogs.Answer(Sub(w)
                           w.Controls.OfType(Of TextBox)().Single().Text = "minta"
                           w.DialogResult = DialogResult.OK
                       End Sub)
        Click(ugy.MainMenu, "Btn05")
        Dim rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
        ' The certificate text begins with the chosen patient's name, birth date and TAJ number.
        Assert.StartsWith("Igazolom, hogy Minta Mária (szül.: 1950.01.01, TAJ: 111 111 110)", rep.GetReportElement("SZOVEG").Text)
        SaveDocument(rep)
        rep.Close()
        ' It is stored under the patient's sheet, listed there, and opens and prints from it.
        ugy.CallBack(Nothing, New nedEventArgs(EventTypes.EditValue, App.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok")))
        Dim f = Application.OpenForms.OfType(Of nedForm)().Single()
        Dim table = CType(f.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), telroZo.Common.nedForms.Controls.nedTableView)
        ' Column 3 of the documents table holds the document type.
        Assert.Equal({"Orvosi igazolás"}, table.TableControl.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(3).Text))
        table.TableControl.Items(0).Selected = True
        Press(f, "_DOKOPEN")
        rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
        PrintedPdf(PrintOut(rep), "Igazolom, hogy Minta Mária")
        ' F2's "Korábbi dokumentumok bemásolása" copies the stored certificate (a report without a panel) back in.
        Dim text = rep.GetReportElement("SZOVEG")
        ' The text is cleared first, so StartsWith can only pass on the inserted copy.
        text.Text = ""
        ' The earlier document is offered as "today's date - type".
        F2Pick(text, "Korábbi dokumentumok bemásolása", Today.ToString("yyyy.MM.dd") & " - Orvosi igazolás")
        Assert.StartsWith("Igazolom, hogy Minta Mária", rep.GetReportElement("SZOVEG").Text)
    End Sub

    <Fact>
    Public Sub UGY09_Archive_FileIsArchivedAndSheetDocumentsOpenAndDelete()
        Dim ugy = Begin()
        Dim f = SavedSheet(ugy)
        ' A file dropped on the documents table goes into the patient's archive.
        Dim table = CType(f.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), telroZo.Common.nedForms.Controls.nedTableView)
        ' The file is written with a PDF header line. The archived copy must then exist under
        ' ArchiveFolder.
        Dim file = IO.Path.Combine(App.AppDataFolder, "lelet.pdf")
        IO.File.WriteAllText(file, "%PDF-1.4 lelet")
        Turn(table)
        Assert.True(table.AllowDrop)
        ' OnDragDrop is protected, so reflection raises it on the table's inner control, with a
        ' FileDrop of the one file.
        GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(table.TableControl, {New DragEventArgs(New DataObject(DataFormats.FileDrop, {file}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)})
        ' The archived document hangs on the sheet both as Root and as Parent.
        Dim archived = App.DBConn.RunSqlToRow($"SELECT Description, ArchiveFile, ID FROM Dokumentumok WHERE Root={f.RecID} AND Parent={f.RecID}")
        ' The description is the file name without its extension.
        Assert.Equal("lelet", CStr(archived(0)))
        Assert.True(IO.File.Exists(IO.Path.Combine(App.ArchiveFolder, CStr(archived(1)))))
        Assert.Equal({CStr(archived(2))}, table.TableControl.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text))
        ' So does a scanned one ("Szkennelés").
        Dialogs.Answer(Sub(d) PickFile(d, file))
        Dialogs.Answer(Sub(d) Press(d, "OPT3"))           ' its type: Lelet
        Dialogs.TypeIn("Röntgen lelet")
        Press(f, "_DOKSCAN")

        ' A certificate written on the sheet is listed with it, opens and is deleted.
        Dialogs.Answer(Sub(w) ChooseTemplate(w, "OrvosiIgazolas"))
        Press(f, "_UJIRAT")
        Dim rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
        SaveDocument(rep)
        rep.Close()
        ' The sheet is closed and then reopened by its only RecordID, so the table is built fresh
        ' from the database.
        f.Close()
        ugy.CallBack(Nothing, New nedEventArgs(EventTypes.EditValue, App.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok")))
        f = Application.OpenForms.OfType(Of nedForm)().Single()
        table = CType(f.FindPanel("DOKUMENTUMOK").GetControl("_DOKUMENTUMOK"), telroZo.Common.nedForms.Controls.nedTableView)
        ' Item 0 is the certificate, skipped here. The rest follow newest first, so the scan comes
        ' before the dropped file.
        Assert.Equal({"Röntgen lelet", "lelet"}, table.TableControl.Items.Cast(Of ListViewItem)().Skip(1).Select(Function(i) i.SubItems(3).Text))
        table.TableControl.Items(0).Selected = True
        Press(f, "_DOKOPEN")
        Assert.Contains("Igazolom, hogy Minta Mária", Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single().GetReportElement("SZOVEG").Text)
        ' No confirmation answer is queued for this delete.
        Press(f, "_DOKDELETE")
        ' Sorted by ID, the two archived files remain. The certificate, selected above, is the one
        ' deleted.
        Assert.Equal({"lelet", "Röntgen lelet"}, App.DBConn.RunSqlToList($"SELECT Description FROM Dokumentumok WHERE Parent={f.RecID} ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub UGY03_DataEntryAids_F2InAReportsTextCopiesAnEarlierReferralTheDateAndATemplate()
        Dim ugy = Begin()
        ' A referral text template made in the settings' "Dokumentumsablonok".
        MakeTemplate(ugy.MainMenu, "RTFSablonokB", "Kontroll", "Kontroll egy hét múlva. ")
        Dim f = SavedSheet(ugy)
        ' Each call queues the template answer, opens a new referral from the sheet, and returns
        ' the only report window.
        Dim referral = Function()
                           Dialogs.Answer(Sub(w) ChooseTemplate(w, "Beutalo"))
                           Press(f, "_UJIRAT")
                           Return Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
                       End Function
        Dim rep = referral()
        CType(rep.GetReportElement("SZOVEG"), RichTextBox).AppendText(" Mellkasi fájdalom.")
        Dim p = rep.GetReportPanel()
        p.SetControlValue("TOV_OK", "Kórházi felvétel")
        p.SetControlValue("KGY_NEV", "Szent János Kórház")
        p.SetControlValue("BNO", "I2090")
        ' The saved referral is what "Korábbi dokumentumok bemásolása" offers in the next
        ' referral.
        SaveDocument(rep)
        rep.Close()
        ' F2 in the next referral's text offers the inserts: the earlier referral is copied in, today's date goes at the caret.
        rep = referral()
        ' The cast gives access to the caret (Select) and TextLength.
        Dim text = CType(rep.GetReportElement("SZOVEG"), RichTextBox)
        Dim offered As String() = Nothing
        Dim pick = Sub(caption As String)
                       ' OnKeyDown is protected, so reflection sends F2 to the text. pick records
                       ' every caption offered and picks the one named.
                       GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(text, {New KeyEventArgs(Keys.F2)})
                       Dim items = OpenPopup().Controls.OfType(Of ListView).Single().Items.Cast(Of ListViewItem)()
                       offered = items.Select(Function(i) i.Text).ToArray()
                       items.Single(Function(i) i.Text = caption).Selected = True
                       Run(OpenPopup(), "Pick")
                   End Sub
        ' This pick opens a second popup that lists the earlier documents.
        pick("Korábbi dokumentumok bemásolása")
        Assert.Equal({"Mai dátum", "Szöveg sablonok ...", "Korábbi dokumentumok bemásolása", "Panaszok beillesztése a vizsgálati lapról",
                      "Vizsgálatok beillesztése a vizsgálati lapról", "Orvosi vélemény beillesztése a vizsgálati lapról", "Vizsgálati lap összefoglaló beillesztése",
                      "Kórelőzmények", "Krónikus betegségek listája", "Diagnózisok beillesztése a vizsgálati lapról", "Allergiák listája",
                      "Terápia beillesztése a vizsgálati lapról"}, offered)
        Dim earlier = OpenPopup().Controls.OfType(Of ListView).Single()
        ' Only the one earlier referral is offered, captioned "today's date - Beutaló,
        ' továbbküldés".
        Assert.Equal({Today.ToString("yyyy.MM.dd") & " - Beutaló, továbbküldés"}, earlier.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
        earlier.Items(0).Selected = True
        Run(OpenPopup(), "Pick")
        ' The caret is moved to the end, so the date goes after the copied text.
        text.Select(text.TextLength, 0)
        pick("Mai dátum")
        ' The date is inserted right after "Mellkasi fájdalom.", with no space between.
        Assert.EndsWith("Mellkasi fájdalom." & Today.ToString("yyyy.MM.dd"), text.Text.TrimEnd())
        ' The caret is moved to the start, so the template text becomes the first words.
        text.Select(0, 0)
        F2Pick(text, "Szöveg sablonok ...", "Kontroll")
        Assert.StartsWith("Kontroll egy hét múlva. ", text.Text)
        SaveDocument(rep)
        rep.Close()
        ' Opened again from the sheet's referral list, it shows what was inserted.
        Dim list = CType(f.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK"), telroZo.Common.nedForms.Controls.nedTableView)
        ' The sheet now lists two referrals, so this one is selected by its RecordID.
        list.TableControl.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = CStr(rep.RecordID)).Selected = True
        Press(f, "_TOVKNYIT")
        rep = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Single()
        ' Both inserts survived the save: the date at the end and, with it, the copied earlier
        ' referral.
        Assert.EndsWith("Mellkasi fájdalom." & Today.ToString("yyyy.MM.dd"), rep.GetReportElement("SZOVEG").Text.TrimEnd())
        Assert.Equal("Szent János Kórház", rep.GetReportPanel().GetControlValue("KGY_NEV"))
    End Sub

End Class
