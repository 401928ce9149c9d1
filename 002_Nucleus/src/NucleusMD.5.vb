' Holds form-filling and maintenance routines of the main application class. BeutGyorsTolt turns a
' dialog's choices and the patient's records into an RTF referral letter, and SetLicPricing and
' FillFindRisc fill report panels from settings or exam data. AdminKorrekciok dispatches to the
' bulk tasks, among them the bulk ambulatory-sheet submission and the prescription import.
' KartonMegujitas archives a master record and its flagged related records in one transaction,
' then reopens the form for editing. All database work goes through NucleusApp.DBConn, with SQL
' built as strings.
Imports System.Windows.Forms
Imports System.Drawing
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.nedRecept.Receptek
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports System.IO
Imports System.Xml
Imports System.Reflection

Partial Public Class NucleusMD

#Region "Recept/Munkaalkalmassági beutaló"

    ''' <summary>
    ''' Returns the rendered RTF letter, or an empty string when the dialog is cancelled. Along the
    ''' way, fields from the dialog are pushed into ReportPanel. Each numbered section is written
    ''' only when its checkbox (P1, P3…P11) is ticked on the dialog panel. RecID keys exam-sheet
    ''' data, while RootID keys patient-level lists.
    ''' </summary>
    Private Function BeutGyorsTolt(ByVal RootID As Long, ByVal RecID As Long, ByVal ReportPanel As nedFormPanel) As String
        Dim eVar As String = "Beutaló írása"
        Dim PanelName As String = "BeutWizz"
        Dim md_panel As telroZo.Common.nedForms.nedFormPanel

        ' The dialog is built from the "BeutWizz" panel definition, with the application's card
        ' and DPI scaling passed through.
        Dim Dlg As PanelDialog = New PanelDialog(eVar, PanelName, -1, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)

        If Dlg.ShowDialog = DialogResult.OK Then
            ' elsôként feldolgozzuk a paneldialógust, elôkészítve a sablon használatát
            md_panel = Dlg.GetDialogPanel
            Dim S As String = ""

            S = md_panel.GetControlValue("TOV_OK")
            ' Only non-empty dialog values overwrite the report panel, so a blank field leaves
            ' what the report already holds.
            If S <> "" Then ReportPanel.SetControlValue("TOV_OK", S)

            S = md_panel.GetControlValue("BNO")
            If S <> "" Then ReportPanel.SetControlValue("BNO", S)

            S = md_panel.GetComboValue("TOV_IR")
            If S <> "" Then ReportPanel.SetControlValue("KGY_KOD", S)

            Dim RTF As New telroZo.Common.nedReports.RtfWriter.RtfDocument

            Dim RTFPar As telroZo.Common.nedReports.RtfWriter.RtfParagraph

            Dim MDFont As telroZo.Common.nedReports.RtfWriter.FontDescriptor
            MDFont = RTF.createFont("Courier New")
            ' 1. rész - Címzett intézmény
            If md_panel.CBStat("P1") Then
                RTFPar = RTF.addParagraph()
                ' itt az intézmény legyen prioritásban !
                S = md_panel.GetControlValue("P1P")
                ' When the addressee field still holds its placeholder text, the TOV_IR control's
                ' value is used as the greeting name.
                If S = "-- Intézet neve --" Then
                    S = md_panel.GetControlValue("TOV_IR")
                End If
                RTFPar.AddText("Tisztelt " & S & "," & vbCrLf, MDFont, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
            End If

            ' This paragraph is added unconditionally, so there is always a break between the
            ' greeting and the first content section.
            RTFPar = RTF.addParagraph()

            ' 3. rész - Jelenlegi panaszok
            If md_panel.CBStat("P3") Then
                RTFPar = RTF.addParagraph()
                RTFPar.AddText("Jelen panaszok:" & vbCrLf, MDFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
                RTFPar.AddText(VizsgalatiLap.GetPanaszok(RecID, False) & vbCrLf)
            End If

            ' 4. rész - Status (objektív vizsgálatok eredménye)
            If md_panel.CBStat("P4") Then
                RTFPar = RTF.addParagraph()
                RTFPar.AddText("Status:" & vbCrLf, MDFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
                RTFPar.AddText(VizsgalatiLap.GetVizsgalatokFormatted(RecID, False) & vbCrLf)
            End If

            ' 5. rész - Diagnozis(ok) (VL szerinti aktuális)
            If md_panel.CBStat("P5") Then
                RTFPar = RTF.addParagraph()
                RTFPar.AddText("Diagnózis(ok):" & vbCrLf, MDFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
                RTFPar.AddText(NucleusApp.FormatDiagList(VizsgalatiLap.GetAktualisDiagList(RecID), False) & vbCrLf)
            End If
            ' 6. rész - Kórelôzmények szövegei
            If md_panel.CBStat("P6") Then
                RTFPar = RTF.addParagraph()
                RTFPar.AddText("Kórelőzmények:" & vbCrLf, MDFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
                RTFPar.AddText(GetKorelozmenyStr(RootID, False) & vbCrLf)
            End If

            ' 7. rész - krónikus lista (ismert + TB gyógyszere adatok)
            If md_panel.CBStat("P7") Then
                RTFPar = RTF.addParagraph()
                RTFPar.AddText("A paciens ismert krónikus megbetegedései:" & vbCrLf, MDFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
                RTFPar.AddText(FormatKronbetegsList(GetKronbetegsList(RootID), False) & vbCrLf)
            End If

            ' 8. rész - gyógyszereklista (összes)
            If md_panel.CBStat("P8") Then
                RTFPar = RTF.addParagraph()
                RTFPar.AddText("A paciens állandóan szedett gyógyszerei:", MDFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
                ' The medication list is written straight into the document by GyszerLists rather
                ' than through RTFPar. The following addParagraph makes later sections start after
                ' that list.
                GyszerLists.CreateAllGyListRTF(RTF, telroZo.Nucleus.NucleusApplication.CreateAllGyogyszerList(RootID, False))
                RTFPar = RTF.addParagraph()
            End If
            ' 9. rész - allergia lista
            If md_panel.CBStat("P9") Then
                RTFPar = RTF.addParagraph()
                RTFPar.AddText("A paciens ismert allergiái:" & vbCrLf, MDFont, 10, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
                RTFPar.AddText(FormatAllergiakList(GetAllergiakList(RootID), False) & vbCrLf)
            End If

            ' 10. rész - szöveg 
            If md_panel.CBStat("P10") Then
                RTFPar = RTF.addParagraph()
                ' Section 10 is the place-and-date line: the provider's settlement, then today's
                ' date as yyyy.MM.dd.
                RTFPar.AddText(NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd") & vbCrLf, MDFont, 11, telroZo.Common.nedReports.RtfWriter.FontStyleFlag.fsBold)
            End If

            ' 11. rész - aláírás adatok
            If md_panel.CBStat("P11") Then
                RTFPar = RTF.addParagraph()

                ' The signature is pushed right by four tabs. When the logged-in user has
                ' UserLevel 2, that user's own doctor name and stamp number are used; otherwise
                ' OrvosAdatok supplies them.
                RTFPar.AddText(vbTab & vbTab & vbTab & vbTab & IIf(NucleusApp.LoggedInUser.UserLevel = 2,
                                                     NucleusApp.LoggedInUser.OrvosInfo.Nev & " (" & NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam,
                                                    OrvosAdatok.Nev & " (" & OrvosAdatok.PecsetSzam) & ")")
            End If

            Return RTF.render
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Fills a licence-offer panel. The version text and every price depend on whether the database
    ''' connection is single-user. Any period other than "Féléves" or "Negyedéves", including an
    ''' empty one, falls through to the yearly terms with one invoice. Each gross figure is the net
    ''' one times 1.27; for example 19 500 gives 24 765, and 45 700 gives 58 039.
    ''' </summary>
    Private Sub SetLicPricing(ByVal panel As nedFormPanel, ByVal period As String)
        panel.SetControlValue("SWNAME", "MD Magánorvosi")
        panel.SetControlValue("VERSN", IIf(NucleusApp.DBConn.SingleUser, "1 felhasználós", "hálózatos"))

        panel.SetControlValue("TEVEKENYS", "magánorvosi")

        Select Case period
            Case "Féléves"
                panel.SetControlValue("SZLADB", "2")
                panel.SetControlValue("SZAMLAZAS", "január és július hónapjának")
                panel.SetControlValue("NETTOAR", IIf(NucleusApp.DBConn.SingleUser, "19 500", "24 400") & " Ft / félév")
                panel.SetControlValue("BRUTTOAR", IIf(NucleusApp.DBConn.SingleUser, "24 765", "30 988") & " Ft / félév")
            Case "Negyedéves"
                panel.SetControlValue("SZLADB", "4")
                panel.SetControlValue("SZAMLAZAS", "január, április, július és október hónapjának")
                panel.SetControlValue("NETTOAR", IIf(NucleusApp.DBConn.SingleUser, "10 500", "13 200") & " Ft / negyedlév")
                panel.SetControlValue("BRUTTOAR", IIf(NucleusApp.DBConn.SingleUser, "13 335", "16 764") & " Ft / negyedlév")
            Case Else
                panel.SetControlValue("SZLADB", "1")
                panel.SetControlValue("SZAMLAZAS", "január hónapjának")
                panel.SetControlValue("NETTOAR", IIf(NucleusApp.DBConn.SingleUser, "36 500", "45 700") & " Ft / év")
                panel.SetControlValue("BRUTTOAR", IIf(NucleusApp.DBConn.SingleUser, "46 355", "58 039") & " Ft / év")
        End Select

        ' The effective date is a fixed literal, unlike DATUM below, which always takes today's
        ' date.
        panel.SetControlValue("HATALYBALEP", "2021.01.01.")

        ' a dátumot maximum mai dátumra állíthatjuk
        panel.SetControlValue("DATUM", Date.Today.ToString("yyyy.MM.dd"))
    End Sub

    ''' <summary>
    ''' Scores three questionnaire items from the exam sheet: age into PT1, BMI into PT2 and waist
    ''' circumference into PT3. Missing BMI or waist data is marked internally with -1. Such items
    ''' are left blank in the report and trigger a warning, though the age score is still written.
    ''' </summary>
    Private Sub FillFindRisc(ByVal nReport As nedReportForm, ByVal vizsglap As nedForm)

        Dim pers As Person = DirectCast(vizsglap.Content, VizsgalatiLap).PersonalData

        'A vizsgálat lap alapján inicializálja a kérdőívet
        ' Vizsgálandó paraméterek: BMI, derékkörfogat 
        Dim findRiscPanel As Object = vizsglap.FindPanel("VIZSGALATOK")

        ' VIZSGALATOK is preferred; ANAMNEZIS is the fallback panel when the exam sheet has no
        ' VIZSGALATOK panel. The panel is late-bound through Object.
        If findRiscPanel Is Nothing Then
            findRiscPanel = vizsglap.FindPanel("ANAMNEZIS")
        End If

        Dim sBMI As String = findRiscPanel.GetControlValue("BMI")
        Dim sderek As String = findRiscPanel.GetControlValue("DEREKKORF")

        Dim BMI As Double
        Dim deker As Double
        Dim eletkor As Integer = pers.Eletkor(DateIntervals.dFull)

        If IsNumeric(sBMI) Then
            BMI = Convert.ToDouble(sBMI)
        Else
            BMI = 0
        End If

        ' Only the waist text as cut by StringExt.Truncate to length 3 is tested and converted.
        ' Anything non-numeric becomes 0, which the code below treats as missing.
        If IsNumeric(StringExt.Truncate(sderek, 3)) Then
            deker = Convert.ToDouble(StringExt.Truncate(sderek, 3))
        Else
            deker = 0
        End If

        Dim agePoint As Integer
        Dim BMIPoint As Integer
        Dim dekeresPoint As Integer

        ' The age bands are 65+ → 4, 55–64 → 3 and 45–54 → 2; younger patients score 0. For
        ' example, age 54 passes the >44 test and scores 2.
        If eletkor > 64 Then
            agePoint = 4
        ElseIf eletkor > 54 Then
            agePoint = 3
        ElseIf eletkor > 44 Then
            agePoint = 2
        Else
            agePoint = 0
        End If


        ' A BMI over 30 scores 3, 25 up to and including 30 scores 1, and a positive value under
        ' 25 scores 0. For example, exactly 30.0 fails the >30 test and scores 1. Zero, which
        ' comes from a missing or non-numeric value, becomes -1.
        If BMI > 0 Then
            If BMI > 30 Then
                BMIPoint = 3
            ElseIf BMI >= 25 Then
                BMIPoint = 1
            Else
                BMIPoint = 0
            End If
        Else
            BMIPoint = -1
        End If

        If deker > 0 Then
            Dim lowLimit, hiLimit As Integer

            ' Nem "1" selects the male limits of 94/102; every other value uses 80/88. For
            ' example, a waist of 85 for a woman is at least 80 but not over 88, so it scores 3.
            If pers.Nem = "1" Then ' férfi
                lowLimit = 94
                hiLimit = 102
            Else
                lowLimit = 80
                hiLimit = 88
            End If

            If deker > hiLimit Then
                dekeresPoint = 4
            ElseIf deker >= lowLimit Then
                dekeresPoint = 3
            Else
                dekeresPoint = 0
            End If
        Else
            dekeresPoint = -1
        End If

        nReport.GetReportElement("PT1").Text = agePoint.ToString

        If BMIPoint > -1 Then
            nReport.GetReportElement("PT2").Text = BMIPoint.ToString
        Else
            nReport.GetReportElement("PT2").Text = ""
        End If

        If dekeresPoint > -1 Then
            nReport.GetReportElement("PT3").Text = dekeresPoint.ToString
        Else
            nReport.GetReportElement("PT3").Text = ""
        End If

        ' The message only warns: the scores already written stay in the report, and the user is
        ' told to close without saving.
        If dekeresPoint = -1 Or BMIPoint = -1 Then
            MsgBox("A kérdőív kitöltése előtt a vizsgálati lapon rögzítse, a BMI és derékkörfogat adatokat." & vbCrLf &
                   "Ezt a példányt mentés nélkül zárja be, és a hiányzó adatok megadása után nyissa újra!", MsgBoxStyle.Exclamation, "Figyelem")
        End If
    End Sub
#End Region

#Region "Karbantartások"
    ''' <summary>
    ''' Shows a choice dialog and runs one bulk task. Results 1 to 3 match the three listed options
    ''' in order, and any other result does nothing. The dialog is disposed before the chosen task
    ''' runs.
    ''' </summary>
    Friend Sub AdminKorrekciok()
        Dim valdlg As ValasztasDlg = New ValasztasDlg()

        Dim valasztas As Integer = valdlg.ShowDialog("Korrekciós lehetőségek", NucleusApp.GUI.DPIScale, New String() {"Törzskartonok összevonása", "Receptek importálása külső táblából", "Tömeges ESSZT amulánslap beküldés"})

        valdlg.Dispose()

        Select Case valasztas
            Case 1
                MergeKart()
            Case 2
                ImportRecept()
            Case 3
                SendToEESZT()
        End Select
    End Sub

    ''' <summary>
    ''' After a yes/no confirmation, each record ID listed in the _SendToEESZT table is opened as a
    ''' karton form. An ambulatory sheet is printed from the embedded VLAP1.rtf template and turned
    ''' into a PDF. IDs that do not parse as Long, kartons that fail to open, and forms that cannot
    ''' be found are skipped silently.
    ''' </summary>
    Private Sub SendToEESZT()
        Dim IDS As List(Of String)
        Dim recID As Long

        If MsgBox("Biztos, hogy futattja az ambulánslapok automatizált, tömeges beküldését?", MsgBoxStyle.YesNo, "Kérdés") = vbNo Then
            Exit Sub
        End If

        IDS = NucleusApp.DBConn.RunSqlToList("SELECT RecordID FROM _SendToEESZT")

        Application.UseWaitCursor = True

        For Each recS As String In IDS
            If Long.TryParse(recS, recID) Then
                If OpenKarton(recID) Then
                    Dim oForm As Object = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, recID)
                    If oForm IsNot Nothing Then
                        ' ExtraID is read for this record straight from Kartonok and handed to
                        ' PrintAmbLap with the form.
                        Dim ExtraID As Object = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE RecordID={0}", recID))

                        Dim reportObj As Object = NucleusApp.PrintAmbLap(oForm, ExtraID, New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP1.rtf")), IsEESZTOK, EESZTForcedUse, AddressOf CallBack)

                        ' The karton form is closed right after the report object is built.
                        ' CreatePDF then works from the report object alone, and the report is
                        ' closed last.
                        oForm.Close()
                        reportObj.CreatePDF(True)

                        reportObj.Close()

                    End If
                End If
            End If
        Next

        Application.UseWaitCursor = False
    End Sub

    ''' <summary>
    ''' Rows of __Recept_Import are processed in date order. Each row becomes a "Recept" data record
    ''' (version 1) plus a Receptek row with type 'T' and status 3, whose Printed column holds the
    ''' row date. Rows whose record insert returns no positive ID get no Receptek row and no further
    ''' processing.
    ''' </summary>
    Private Sub ImportRecept()
        ' receptek importálása RecImport táblából

        Dim tbl As DataTable
        Dim RecID As Long
        Dim mDate As DateTime
        Dim megj As String
        Dim kiv As String
        Dim ell As String
        Dim nap As String
        Dim kiv_date As DateTime
        Dim ell_date As DateTime
        Dim Kiad As Integer
        Dim pos1 As Integer
        Dim nRec As nedRecept

        If MsgBox("Biztos, hogy futattja a receptek importálását?", MsgBoxStyle.YesNo, "Kérdés") = vbNo Then
            Exit Sub
        End If

        tbl = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Recept_Import ORDER BY datum")

        Cursor.Current = Cursors.WaitCursor

        If tbl IsNot Nothing Then
            For Each rw As DataRow In tbl.Rows
                mDate = CDate(rw("datum"))

                ' The row date is passed as yyyyMMdd, while the header birth date and the Printed
                ' column use yyyy.MM.dd.
                nRec = New nedRecept(CLng(rw("Root")), rw, mDate.ToString("yyyyMMdd"), "", NucleusApp.PuphaDBDate)
                nRec.SetHeader(rw("név"), rw("lakcim"), rw("taj"), DirectCast(rw("szul_ido"), Date).ToString("yyyy.MM.dd"))
                nRec.DataXML = nRec.CreateXML

                RecID = NucleusApp.DBConn.RunSqlAddRecord("Recept", 1, nRec.CreateKey(), nRec.RecordRoot, 0, nRec.DataXML)

                If RecID > 0 Then
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, Printed, FromID) Values (" & RecID & "," & nRec.RecordRoot & "," & nRec.RecordParent & ",'T',3,'" & mDate.ToString("yyyy.MM.dd") & "', 0)")

                    ' 2020.04.09.
                    '1 kartonos tétel
                    ' 2021.02.25. (--: Kiváltható, --: Ellátva)
                    ' 2021.02.27. (--: Kiváltható, --: Ellátva: 2021.04.09.)
                    ' 2021.02.26. (--: Kiváltható, --: Ellátva: 1 napon belül kiválts)
                    ' 2021.02.26. (--: Kiváltható, --: Ellátva: nem hozta)
                    ' 2020.12.09. (--: Kiváltható, --: Ellátva: --)
                    '2020.07.03.(--: Kiváltható, --: Ellátva: 2020.07.09)
                    Kiad = 0

                    megj = rw("megj")
                    kiv = "--"
                    ' For the redeemable date, the code finds the first colon after "Kiváltható".
                    ' When more than 12 characters follow that colon, the 10 characters starting
                    ' two after it are taken. Otherwise kiv stays "--".
                    pos1 = megj.IndexOf("Kiváltható")
                    If pos1 > -1 Then
                        pos1 = megj.IndexOf(":", pos1)
                        If pos1 > -1 AndAlso megj.Length > pos1 + 12 Then kiv = megj.Substring(pos1 + 2, 10)
                    End If

                    ell = "--"
                    nap = "--"

                    pos1 = megj.IndexOf("Ellátva")
                    If pos1 > -1 Then
                        pos1 = megj.IndexOf(":", pos1)
                        ' When at least 12 characters follow the colon, the 10 after the colon and
                        ' one space are read as a date, e.g. "Ellátva: 2021.04.09." gives
                        ' "2021.04.09". A day count is taken only when 6 to 11 characters follow.
                        ' It is the first word of the next five characters, e.g. "Ellátva: 3 nap"
                        ' gives "3".
                        If pos1 > -1 AndAlso megj.Length > pos1 + 12 Then
                            ell = megj.Substring(pos1 + 2, 10)
                        ElseIf pos1 > -1 AndAlso megj.Length > pos1 + 6 Then
                            nap = megj.Substring(pos1 + 2, 5).Split(" "c)(0)
                        End If
                    End If

                    ' A parsable Ellátva date sets Kiad to 1. Otherwise, when both the redeemable
                    ' date and the day count parse, the supplied date is derived: for example, kiv
                    ' 2021.02.26 with nap "3" gives ell_date 2021.03.01, and Kiad holds 3. When
                    ' neither holds, Kiad is 0.
                    If Date.TryParse(ell, ell_date) Then
                        Kiad = 1
                    ElseIf Date.TryParse(kiv, kiv_date) AndAlso Int32.TryParse(nap, Kiad) Then
                        ell_date = kiv_date.AddDays(Kiad)
                    Else
                        Kiad = 0
                    End If

                    ' For magisterial prescriptions, the ingredient list is upserted into Lists
                    ' under the name 'Magisztrális'. The key is the first 25 characters of
                    ' MAGISZT_NEV, used identically in the lookup, insert and update so they
                    ' match. Because rows arrive ordered by date, the latest row with a given key
                    ' leaves its MAGISTR as the stored value.
                    If nRec.RCPT_TYPE = "M" Then
                        ' magisztrális recept alapanyagai
                        If NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Lists WHERE Name='Magisztrális' AND Code='" & Left(nRec.MAGISZT_NEV, 25).Replace("'", "''") & "'") Is Nothing Then
                            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Lists(Name, ListType, Code, Value) Values('Magisztrális','CodedItem','" & Left(nRec.MAGISZT_NEV, 25).Replace("'", "''") & "','" & nRec.MAGISTR.Replace("'", "''") & "')")
                        Else
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Lists SET Value='" & nRec.MAGISTR.Replace("'", "''") & "' WHERE Name='Magisztrális' AND Code='" & Left(nRec.MAGISZT_NEV, 25).Replace("'", "''") & "'")
                        End If
                    End If
                End If
            Next

            tbl.Clear()
            tbl.Dispose()
        End If

        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Archives a karton's master data record and related records, then reopens the form for edits.
    ''' source "SzemAdMod" asks for a reason for changing personal data; any other source asks for
    ''' archiving. A dialog result of 0 or below does nothing.
    ''' </summary>
    Private Sub KartonMegujitas(ByVal source As String, ByVal oForm As nedForm)
        Dim recID As Object = oForm.RecID

        Dim tbl As DataTable
        Dim RootID As Long
        Dim RecRoot As Long
        Dim RecArch As Long
        Dim Failed As Boolean = False
        Dim vDlg As New ValasztasDlg
        Dim VDlgMod As Integer

        If source = "SzemAdMod" Then
            VDlgMod = vDlg.ShowDialog("Törzsadat módosítás oka", NucleusApp.GUI.DPIScale, New String() {"", "Névváltozás", "Hibás személyi adatok korrigálása"})
        Else
            VDlgMod = vDlg.ShowDialog("Törzskarton megújításának oka", NucleusApp.GUI.DPIScale, New String() {"Karton arhíválása"})
        End If
        vDlg.Dispose()

        If VDlgMod > 0 Then
            ' Rows(0) below requires the Data query to return a row for the form's RecID.
            tbl = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & recID)

            If tbl IsNot Nothing Then
                NucleusApp.DBConn.BeginTransaction()

                RootID = CLng(tbl.Rows(0)("Root"))
                RecRoot = CLng(tbl.Rows(0)("ID"))

                '1. TorzslapXML archiválása
                RecArch = NucleusApp.DBConn.RunSqlAddArchiveRecord(tbl.Rows(0)("RecordType"), tbl.Rows(0)("Version"), tbl.Rows(0)("RecordKey"), tbl.Rows(0)("Root"), 0, tbl.Rows(0)("XML"))

                tbl.Clear()
                tbl.Dispose()


                If RecArch > 0 Then
                    '2. Kapcsolódó GY, Vizsg, VL adatok archiválása
                    If Not NucleusApp.DBConn.RunSqlCmd("INSERT INTO ArchiveData (RecordType,Version,RecordKey,Root,Parent,[XML],LargeXML,Archived) (SELECT RecordType,Version,RecordKey,Root," & RecArch &
                                      ",[XML],LargeXML, '" & Date.Today.ToString("yyyy.MM.dd") & "' FROM Data" &
                                    " WHERE Root=" & RootID & " AND RecordType in (SELECT ResourceName FROM Resources WHERE Status & 4 = 4))") Then
                        Failed = True
                    End If
                Else
                    Failed = True
                End If
            Else
                MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
                Exit Sub
            End If

            If Failed Then
                NucleusApp.DBConn.RollbackTransaction()

                MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
                Exit Sub
            End If
            ' Only the two archive inserts are inside the transaction. The panel edits, the
            ' Kartonok type change and the document row below run after the commit.
            NucleusApp.DBConn.CommitTransaction()

            ' a dokumentum típusát is átírjuk \ GY-NO-FI\
            Dim typename As String


            Dim ambPanel As nedFormPanel = oForm.FindPanel("SZEMADAT")
            Dim szulDB As String
            Dim eletkor As Integer

            szulDB = ambPanel.GetControlValue("SZUL_IDO")
            ' The record type is chosen from age and sex: 14 or younger gives the _GY type;
            ' otherwise the panel's NEM display text "1 - Férfi" gives _FI, and anything else
            ' gives _NO.
            eletkor = Person.CalcEletkor(szulDB, DateIntervals.dFull)
            If eletkor <= 14 Then
                typename = "Törzskarton_GY"
            Else
                If ambPanel.GetControlValue("NEM") = "1 - Férfi" Then
                    typename = "Törzskarton_FI"
                Else
                    typename = "Törzskarton_NO"
                End If
            End If

            ambPanel = oForm.FindPanel("SZEMADAT")
            ' Result 1 unlocks only the family and given name inputs. Any other positive result
            ' unlocks the whole SZEMADAT panel and marks its Tag with "!".
            If VDlgMod = 1 Then
                TryCast(ambPanel.GetControl("CSALADI_NEV", False), nedTextInput).ReadOnly = False
                TryCast(ambPanel.GetControl("KERESZTNEV", False), nedTextInput).ReadOnly = False
            Else
                ambPanel.LockControls(False, -1)
                ambPanel.Tag = "!"
            End If

            ambPanel = oForm.FindPanel("TORZSKARTON")

            ' The archive description captures the old fill-in date before TORZSKART_KITOLT is
            ' overwritten with today. The expiry is then recalculated from the new date and the
            ' birth date.
            Dim arDesc As String = "Arhív törzskarton (" & ambPanel.GetControlValue("TORZSKART_KITOLT") & ")"

            ambPanel.SetControlValue("TORZSKART_KITOLT", Date.Today.ToString("yyyy.MM.dd"))
            Dim arDate As String = NucleusApp.CalcTorzskartErv(ambPanel.GetControlValue("TORZSKART_KITOLT"), szulDB)

            ambPanel.SetControlValue("TORZSKART_LEJAR", arDate)

            ambPanel.SavePanel()

            NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Type='" & typename & "' WHERE RecordID=" & recID)

            Dim docID As Long
            ' The archive document row links the patient root to the archived master record
            ' through FormDataRecID = RecArch, with created and updated dates both set to today.
            ' Its returned ID then receives the access entries through AddDocACL.
            docID = NucleusApp.DBConn.RunSqlCmdID("INSERT INTO Dokumentumok (Root, Parent, ReportName, ReportVersion, DocType, Description, ReportRecordID, FormDataRecID, ArchiveFile, Status, Created, LastUpdated) VALUES(" & RootID & ",0, '" & typename & "', 0, 'Arhív karton', '" & arDesc.Replace("'", "''") & "',0," & RecArch & ", null, 0,'" & Date.Today.ToString("yyyy.MM.dd") & "','" & Date.Today.ToString("yyyy.MM.dd") & "')")

            NucleusApp.AddDocACL(docID)

            MsgBox("A törzslap régi verziója sikeresen arhíválásra került, az új törzslapon a módosítások az új dátummal rögzíthetőek!",
                    MsgBoxStyle.Information, "Karton arhíválás")
        End If

    End Sub

#End Region

End Class
