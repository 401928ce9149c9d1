''' <summary>
''' MD's card jobs behind the licence gate: the master card, the new patient, the exam sheet and
''' the other cards of a visit, each opened from the main menu for a patient chosen in the search.
''' </summary>
Public Class MDCareCardTests

    ''' <summary>
    ''' The master card must show the personal data and registry number, and page through the status
    ''' history newest first.
    ''' </summary>
    <Fact>
    Public Sub MD01_OpenMasterCard_ShowsThePatientsDataAndStatuses()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' Patient returns the new patient's root, which the status rows below are attached to.
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            ' The statuses recorded at two earlier visits.
            For Each rec In {("2026.01.10 09:00", "Ép"), ("2026.02.20 10:30", "Száraz")}
                App.DBConn.DBClient.RunParametricSql("INSERT INTO XMLSD (PID, XTY, [REF], [KEY], [XML], RCR, RCH) VALUES (@PID, 'ST', 0, @KEY, @XML, @Now, @Now)",
                                                     "@PID", root, "@KEY", rec.Item1, "@XML", $"<Record STATUS_BOR=""{rec.Item2}"" />", "@Now", Date.Now)
            Next
            Dim card = CardFor(md, "Btn02", "Torzskarton")
            Assert.Equal("Minta", card.GetControlValue("SZEMADAT", "CSALADI_NEV"))
            Assert.Equal("111 111 110", card.GetControlValue("SZEMADAT", "TAJSZAM"))
            ' The first patient in an empty database gets registry number 00001, zero-padded to
            ' five digits.
            Assert.Equal("00001", card.GetControlValue("REGISZTER", "REGISZTERSZAM"))
            ' The card shows the latest status; its buttons page to the earlier one and back.
            Dim st = Function() card.GetControlValue("ALAPSTATUSZ", "ALAPSTATUS_IDO") & " " & card.GetControlValue("ALAPSTATUSZ", "STATUS_BOR")
            Assert.Equal("2026.02.20 10:30 Száraz", st())
            Press(card, "_PREV")
            Assert.Equal("2026.01.10 09:00 Ép", st())
            Press(card, "_NEXT")
            Assert.Equal("2026.02.20 10:30 Száraz", st())
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD09_RegisterNewPatient_StoresThePatientAndOpensTheMasterCard()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            ' A search before the patient is registered.
            Dialogs.Answer(DialogResult.Cancel)
            Click(md.MainMenu, "Btn02")
            Click(md.MainMenu, "Btn04")
            Dim card = MDCarePatients.Card("UjSajatBeteg")
            ' This TAJ passes the check-digit test that rejects 111 111 111 in the next test.
            For Each v In {("CSALADI_NEV", "Kovács"), ("KERESZTNEV", "Anna"), ("SZUL_IDO", "1980.05.06"), ("NEM", "2 - Nő"), ("TAJSZAM", "111 111 110")}
                card.FindPanel("SZEMADAT").SetControlValue(v.Item1, v.Item2)
            Next
            card.FindPanel("LAKCIM").SetControlValue("HELYSEG", "Szeged")
            Press(card, "BtnSave")

            ' The new root is found through the TAJ table by the spaced TAJ.
            Dim root = CLng(App.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='111 111 110'"))
            Assert.Equal("00001", App.DBConn.GetRecordKey(root))
            ' The SzemAdatok key is "family given (birth)". The master card's Kartonok row is
            ' typed Törzskarton_NO.
            Assert.Equal("Kovács Anna (1980.05.06)", App.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={root} AND RecordType='SzemAdatok'"))
            Assert.Equal("Törzskarton_NO", App.DBConn.RunScalarQry($"SELECT Type FROM Kartonok WHERE Root={root}"))
            Dim master = MDCarePatients.Card("Torzskarton")
            Assert.Equal("Kovács", master.GetControlValue("SZEMADAT", "CSALADI_NEV"))
            Assert.Equal("Szeged", master.GetControlValue("LAKCIM", "HELYSEG"))
            Press(master, "BtnPrint")
            ' The printed registration must show the registry number, today's date in yyyy.MM.dd
            ' form, and the name in that order.
            PrintedPdf(PrintOut(Application.OpenForms.OfType(Of RTFDocument)().Last()), $"Regiszterszám: 00001 Bejelentkezés: {Today:yyyy.MM.dd} Név: Kovács Anna")
            ' The next search finds the new patient at once.
            master.Close()
            ' Choose answers the next search with the new patient, so the reopened master card
            ' must belong to the same root without any restart.
            Choose("Kovács")
            Click(md.MainMenu, "Btn02")
            Assert.Equal(root, MDCarePatients.Card("Torzskarton").ExtraID)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD09_RegisterNewPatient_RefusesATAJAlreadyRegistered()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Click(md.MainMenu, "Btn04")
            Dim card = MDCarePatients.Card("UjSajatBeteg")
            card.FindPanel("SZEMADAT").SetControlValue("CSALADI_NEV", "Kovács")
            ' A wrong check digit is refused as the field is left.
            Dim taj = card.FindPanel("SZEMADAT").GetControl("TAJSZAM")
            ' Setting Text does not leave the field, so OnValidated is invoked by reflection to
            ' run the check-digit test and raise its message.
            taj.Text = "111 111 111"
            GetType(Control).GetMethod("OnValidated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(taj, {EventArgs.Empty})
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A megadott TAJ szám (111 111 111) hibás!"))
            ' A valid TAJ that is already registered is refused at save. The count of one
            ' SzemAdatok proves nothing was written.
            card.FindPanel("SZEMADAT").SetControlValue("TAJSZAM", "111 111 110")
            Press(card, "BtnSave")
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("A megadott TAJ szám aktívan szerepel az adatbázisban!"))
            Assert.Equal(1L, CLng(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM Data WHERE RecordType='SzemAdatok'")))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD02_NewExamSheet_SavesTheVisitForThePatient()
        Dialogs.Reset()
        Dim md = BeginMD("ProgramOptions=MECT")
        Try
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Dim sheet = CardFor(md, "Btn0301", "VizsgalatiLap")
            Assert.Equal("00001", sheet.GetControlValue("BETEGFORGNAPLO", "REGISZTERSZAM"))
            sheet.FindPanel("PANASZ").SetControlValue("PANASZOK", "Fejfájás")
            ' ELL_TIP is set as "1" and stored as _ELL_TIP="1", but the field then displays "Első
            ' vizsgálat".
            sheet.FindPanel("BETEGFORGNAPLO").SetControlValue("ELL_TIP", "1")
            Press(sheet, "BtnSave")

            ' The sheet's RecID must equal the Kartonok RecordID. GetDataXML is read both by child
            ' record type and by an ID filter.
            Dim id = CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='VizsgalatiLap'"))
            Assert.Equal(id, sheet.RecID)
            Assert.Contains("_PANASZOK=""Fejfájás""", App.DBConn.GetDataXML(id, "Panasz"))
            Assert.Contains("_ELL_TIP=""1""", App.DBConn.GetDataXML($"ID={id}"))
            Assert.Equal("Első vizsgálat", sheet.GetControlValue("BETEGFORGNAPLO", "ELL_TIP"))
            ' Here only a non-empty log number is required, unlike the exact numbers checked for
            ' the CT/MR case and the screening.
            Assert.NotEqual("", sheet.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD03_ImagingExam_SavesTheCTMRCaseWithItsExam()
        Dialogs.Reset()
        Dim md = BeginMD("ProgramOptions=MECT")
        Try
            Dim root As Long
            ' NewCard opens the card for a new patient and hands that patient's root back through
            ' root.
            Dim card = NewCard(md, "Btn0302", "CTMR", root)
            Assert.Equal("00001", card.GetControlValue("ELLATASNAPLO", "REGISZTERSZAM"))
            For Each v In {("VIZSGALAT", "Koponya CT"), ("VIZSGDAT", "2026.03.02"), ("VIZSGTIME", "10:15"), ("LELET", "Kóros eltérés nem látható"), ("CTMRLELET", "Dr. Kép Elek")}
                card.FindPanel("VIZSGADATOK").SetControlValue(v.Item1, v.Item2)
            Next
            Press(card, "BtnSave")
            Assert.Equal(card.RecID, CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='CTMR'")))
            ' The first saved CT/MR case is numbered 001000001.
            Assert.Equal("001000001", card.GetControlValue("ELLATASNAPLO", "NAPLOSORSZAM"))
            Assert.Contains("VIZSGALAT=""Koponya CT""", App.DBConn.GetDataXML(card.RecID, "CTMRVizsg"))
            Press(card, "BtnPrint")
            PrintedPdf(PrintOut(Application.OpenForms.OfType(Of RTFDocument)().Last()), "Vizsgálat: Koponya CT", "2026.03.02 10:15", "Lelet Kóros eltérés nem látható", "orvos: Dr. Kép Elek")
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD04_OneDayCare_SavesTheCareLog()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim card = NewCard(md, "Btn0303", "ELLATAS1", root)
            card.FindPanel("ELLATASNAPLO").SetControlValue("ELLATAS", "Infúziós kezelés")
            ' Diagnosis rows go straight into the ListView as blank, name, code; the printed chart
            ' shows them as "Hypertonia I10".
            CType(card.FindPanel("DIAGNOZIS").GetControl("DIAGNOZIS"), ListView).Items.Add(New ListViewItem({"", "Hypertonia", "I10"}))
            Press(card, "BtnSave")
            Assert.Equal(card.RecID, CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='ELLATAS1'")))
            Assert.Contains("ELLATAS=""Infúziós kezelés""", App.DBConn.GetDataXML($"ID={card.RecID}"))
            Dialogs.Answer(Sub(f) Press(f, "OPT1"))                  ' the chart (Kórlap)
            Press(card, "BtnPrint")
            PrintedPdf(PrintOut(Application.OpenForms.OfType(Of RTFDocument)().Last()), "Hypertonia I10", "Infúziós kezelés", "Orvos: 12345 - Dr. Teszt Elek")
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD05_ComplexScreening_SavesTheScreeningWithItsSummaryAndCTFinding()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim card = NewCard(md, "Btn0304", "SZURES1", root)
            ' Height, weight and waist typed in give the BMI and the body fat (a woman of 76).
            For Each v In {("MAGASSAG", "170"), ("TESTSULY", "72"), ("DEREKKORF", "90")}
                card.FindPanel("ANAMNEZIS").SetControlValue(v.Item1, v.Item2)
            Next
            Assert.Equal({24.9.ToString(), 36.1.ToString()}, {card.GetControlValue("ANAMNEZIS", "BMI"), card.GetControlValue("ANAMNEZIS", "TESTZS")})
            card.FindPanel("SZURNAPLO").SetControlValue("SZURDAT", "2026.03.02")
            card.FindPanel("SZURNAPLO").SetControlValue("SZURTIME", "09:30")
            card.FindPanel("SUMMARY").SetControlValue("SUMMARY", "Eltérés nem látható")
            card.FindPanel("SUMMARY").SetControlValue("VELEMENYEZO", "Dr. Tóth Éva")
            card.FindPanel("CT").SetControlValue("CTLELET", "Mellkasban kóros eltérés nincs")
            ' The screening's diagnosis lists take code first, then name, and print as "code -
            ' name".
            CType(card.FindPanel("CT").GetControl("CTDIAG"), ListView).Items.Add(New ListViewItem({"J189", "Pneumonia"}))
            card.FindPanel("CT").SetControlValue("LELETEZO", "Dr. Kiss Ádám")
            ' The screening's other findings, which its summary prints beside the CT finding.
            card.FindPanel("EKG").SetControlValue("EKG", "Sinus ritmus")
            CType(card.FindPanel("EKG").GetControl("EKGDIAG"), ListView).Items.Add(New ListViewItem({"I10", "Hypertonia"}))
            card.FindPanel("EKG").SetControlValue("LELETEZO", "Dr. Szív Béla")
            card.FindPanel("SPIRO").SetControlValue("SPIROLELET", "Normális légzésfunkció")
            card.FindPanel("SPIRO").SetControlValue("VIZSGALO", "Nagy Ilona")
            card.FindPanel("UH").SetControlValue("UHLELET", "Hasi UH negatív")
            card.FindPanel("RTG").SetControlValue("RTGLELET", "Mellkas RTG negatív")
            card.FindPanel("AUDIOMETR").SetControlValue("AUDIOMET", "Enyhe halláscsökkenés")
            CType(card.FindPanel("AUDIOMETR").GetControl("AUDDIAG"), ListView).Items.Add(New ListViewItem({"H919", "Hallásvesztés"}))
            CType(card.FindPanel("SUMMARY").GetControl("SUMMDIAG"), ListView).Items.Add(New ListViewItem({"Z0000", "Általános orvosi vizsgálat"}))
            Press(card, "BtnSave")
            Assert.Equal(card.RecID, CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='SZURES1'")))
            ' The first saved screening is numbered 002000001.
            Assert.Equal("002000001", card.GetControlValue("SZURNAPLO", "SZURESSORSZAM"))
            Assert.Contains("Eltérés nem látható", App.DBConn.GetDataXML(card.RecID, "SUMMARY"))
            Assert.Contains("Dr. Kiss Ádám", App.DBConn.GetDataXML(card.RecID, "CTLelet"))
            ' The saved screening reopens from the master card's list with its body fat.
            card.Close()
            ' The master card's visit table is the route back to the saved screening. Single means
            ' it lists only this visit.
            Dim visits = CType(CardFor(md, "Btn02", "Torzskarton").FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK"), telroZo.Common.nedForms.Controls.nedTableView).TableControl
            Turn(visits)
            visits.Items.Cast(Of ListViewItem)().Single().Selected = True
            ' The double-click is raised by invoking OnMouseDoubleClick on the selected row rather
            ' than by real mouse input.
            Run(visits, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 2, 2, 0))
            card = MDCarePatients.Card("SZURES1")
            ' The reopened card must have reloaded the body fat, not recomputed an empty value.
            Assert.Equal(36.1.ToString(), card.GetControlValue("ANAMNEZIS", "TESTZS"))
            Dialogs.Answer(Sub(f) Press(f, "OPT2"))                  ' the summary, not the CT finding alone
            Press(card, "BtnPrint")
            PrintedPdf(PrintOut(Application.OpenForms.OfType(Of RTFDocument)().Last()), "Minta Mária", "2026.03.02 09:30", "Sorszám:", "002000001", $"BMI: {24.9}",
                       "Összegzés: Eltérés nem látható", "Z0000 - Általános orvosi vizsgálat", "orvos: Dr. Tóth Éva", "EKG vizsgálat:", "Sinus ritmus", "I10 - Hypertonia", "Leletezte: Dr. Szív Béla",
                       "Légzésfunkció vizsgálat:", "Normális légzésfunkció", "Vizsgálatot végezte: Nagy Ilona", "Audiometria vizsgálat:", "Enyhe halláscsökkenés", "H919 - Hallásvesztés")
            Dialogs.Answer(Sub(f) Press(f, "OPT1"))                  ' the CT finding alone
            Press(card, "BtnPrint")
            PrintedPdf(PrintOut(Application.OpenForms.OfType(Of RTFDocument)().Last()), "CT vizsgálat lelet", "Mellkasban kóros eltérés nincs", "J189 - Pneumonia", "Leletezte: Dr. Kiss Ádám")
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD06_CytologyCase_SavesTheCaseAndItsFinding()
        Dialogs.Reset()
        ' Szakmakod is set before BeginMD, so the front end starts with it already in place.
        App.SzolgaltatoAdatok.Szakmakod = "5402"
        Dim md = BeginMD("ProgramOptions=MECT")
        Try
            Dim root As Long
            Dim card = NewCard(md, "Btn0320", "PATO1", root)
            card.FindPanel("VIZSGADATOK").SetControlValue("KENETSZ", "K-17")
            ' The finding is a TXControl, so its text is typed into the first child control. It is
            ' saved under the cytores.tx record.
            CType(card.FindPanel("CYTLELET").GetControl("LELET"), telroZo.Nucleus.Common.TXControl).Controls(0).Text = "Negativ kenet"
            Press(card, "BtnSave")
            Assert.Equal(card.RecID, CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='PATO1'")))
            Assert.Contains("KENETSZ=""K-17""", App.DBConn.GetDataXML(card.RecID, "CytVizsg"))
            Assert.Contains("Negativ kenet", App.DBConn.GetDataXML(card.RecID, "cytores.tx"))
            Press(card, "BtnPrint")
            ' PrintedPdf returns the printed text. The finding must appear as plain text rather
            ' than as RTF source, which would start with rtf1.
            Assert.DoesNotContain("rtf1", PrintedPdf(PrintOut(Application.OpenForms.OfType(Of RTFDocument)().Last()), "Név: Minta Mária", "Kenetszám: K-17", "Negativ kenet"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD07_PhysiotherapyCase_SavesTheTreatments()
        Dialogs.Reset()
        ' The physiotherapy case likewise needs its Szakmakod in place before BeginMD.
        App.SzolgaltatoAdatok.Szakmakod = "5700"
        Dim md = BeginMD("ProgramOptions=MECT")
        Try
            Dim root As Long
            Dim card = NewCard(md, "Btn0321", "FIZIO1", root)
            card.FindPanel("VIZSGALATOK").SetControlValue("TERAP", "Gyógy Tornász")
            card.FindPanel("KEZELESEK").SetControlValue("KEZELESSZAM", "10")
            card.FindPanel("KEZELESEK").SetControlValue("KEZELESEK", "Gerinctorna")
            Press(card, "BtnSave")
            Assert.Equal(card.RecID, CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='FIZIO1'")))
            Assert.Contains("KEZELESSZAM=""10""", App.DBConn.GetDataXML(card.RecID, "Kezelesek"))
            Press(card, "BtnPrint")
            ' Therapist and treatment count must print on one line, with the treatment text after
            ' them.
            PrintedPdf(PrintOut(Application.OpenForms.OfType(Of RTFDocument)().Last()), "Terapeuta: Gyógy Tornász Kezelések száma: 10", "Gerinctorna")
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    <Fact>
    Public Sub MD08_NurseLogEntry_FromTheMasterCardIsSaved()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root As Long
            Dim master = NewCard(md, "Btn02", "Torzskarton", root)
            ' _UJNOVER on the visits panel opens the nurse log card, titled with the patient's
            ' name and birth date.
            Press(master.FindPanel("MEGJELENESEK"), "_UJNOVER")
            Dim card = MDCarePatients.Card("Novernaplo")
            Assert.Equal("Minta Mária (1950.01.01)", card.Text)
            card.FindPanel("NOVERNAPLO").SetControlValue("NOV_TEV_LEIRAS", "Vérnyomásmérés")
            Press(card, "BtnSave")
            ' The Kartonok type is the accented Nővérnapló, although the card is reached as
            ' Novernaplo.
            Assert.Equal(card.RecID, CLng(App.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE Root={root} AND Type='Nővérnapló'")))
            ' The log number is today's date as yyMMdd followed by N01.
            Assert.Equal(Today.ToString("yyMMdd") & "N01", card.GetControlValue("NOVERNAPLO", "NAPLOSORSZAM"))
            Assert.Contains("Vérnyomásmérés", App.DBConn.GetDataXML($"ID={card.RecID}"))
            ' The master card lists the entry among the visits.
            Dim row = CType(master.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK"), telroZo.Common.nedForms.Controls.nedTableView).TableControl.Items.Cast(Of ListViewItem)().Single()
            Assert.Equal({"Nővérnapló", Today.ToString("yyMMdd") & "N01"}, {row.SubItems(1).Text, row.SubItems(2).Text})
            Press(card, "BtnPrint")
            ' This print is checked through the document box's text rather than a PDF.
            Assert.Contains("Ápolási ellátási lap", Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text)
            Assert.Contains("Vérnyomásmérés", Box(Application.OpenForms.OfType(Of RTFDocument)().Last()).Text)
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
