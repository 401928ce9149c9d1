' These helpers fill report text and score fields, and they archive and reopen patient records.
' Medication rows go into numbered placeholders of an RTF report, and age, BMI and waist size
' become point values. Clicks on answer boxes keep one answer per question and total the points. A
' master card is archived with its flagged related records in one database transaction before its
' dates and type are renewed. Other routines open stored documents by how they were saved, merge
' vaccination data into an RTF template and save or load lab templates through a popup list.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Partial Public Class NucleusGP

#Region "Declarations"

#End Region

#Region "User functions"

    ''' <summary>
    ''' Fills placeholders in the RTF of the TEXT element from the root's medication list. For
    ''' report "GyTamIg", placeholders &lt;#0&gt; to &lt;#23&gt; each receive "name / column 4". Any
    ''' other report uses pairs &lt;#1&gt; to &lt;#44&gt;, where the odd slot gets the name and the
    ''' even slot gets column 4, so 22 rows fit.
    ''' </summary>
    Private Sub FillGyTamIg(nReport As nedReportForm)
        Dim RTB As RichTextBox = nReport.GetReportElement("TEXT")
        Dim dtGyogyszer As DataTable = NucleusApplication.CreateAllGyogyszerList(nReport.RootID, False)
        Dim s As String
        Dim sJelleg As String
        Dim rText As String = RTB.Rtf

        ' When no list comes back, the RTF is written back unchanged and the placeholders stay
        ' visible.
        If dtGyogyszer IsNot Nothing Then
            If nReport.ReportName = "GyTamIg" Then
                ' Only the first 24 rows are used. Slots beyond the row count are set to empty so
                ' no marker text remains in the printed report.
                For i As Integer = 0 To 23
                    If i < dtGyogyszer.Rows.Count Then
                        ' The name is cut to 50 characters. Column 4 must hold a String, because
                        ' DirectCast of a DBNull value throws.
                        s = Left(CStr(dtGyogyszer.Rows(i)(1)), 50) & " / " & DirectCast(dtGyogyszer.Rows(i)(4), String)
                    Else
                        s = ""
                    End If
                    ' The closing ">" is part of the search text, so replacing "<#1>" leaves
                    ' "<#10>" to "<#19>" untouched.
                    rText = rText.Replace("<#" & i.ToString & ">", s)
                Next
            Else
                Dim iRow As Integer = 0
                Dim iMezo As Integer = 1
                ' iMezo starts at 1 and grows by 2 per pass, so the loop runs 22 times. For
                ' example, row 0 fills <#1> and <#2>, and row 21 fills <#43> and <#44>.
                Do
                    If iRow < dtGyogyszer.Rows.Count Then
                        ' In this layout the name is cut to 60 characters instead of 50.
                        s = Left(CStr(dtGyogyszer.Rows(iRow)(1)), 60)
                        sJelleg = DirectCast(dtGyogyszer.Rows(iRow)(4), String)
                    Else
                        s = ""
                        sJelleg = ""
                    End If
                    iRow += 1
                    rText = rText.Replace("<#" & iMezo.ToString & ">", s)
                    iMezo += 1
                    rText = rText.Replace("<#" & iMezo.ToString & ">", sJelleg)
                    iMezo += 1
                Loop While iMezo <= 44
            End If
        End If


        ' The RTF is assigned once, after all replacements, so the control re-parses it a single
        ' time.
        RTB.Rtf = rText
        If dtGyogyszer IsNot Nothing Then
            dtGyogyszer.Clear()
            dtGyogyszer.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Computes point values PT1 to PT3 from age, BMI and waist size. BMI and waist come from the
    ''' VIZSGALATOK panel of the form, and age comes from the person's data. Age points: over 64
    ''' gives 4, 55–64 gives 3, 45–54 gives 2 and anything younger gives 0. For example, age 50
    ''' gives 2.
    ''' </summary>
    Private Sub FillFindRisc(nReport As nedReportForm, nForm As nedForm)
        Dim pData As Person = DirectCast(nForm.Content, telroZo.Nucleus.Common.DataModel.Kartonok.VizsgalatiLap).PersonalData
        Dim sBMI As String = nForm.GetControlValue("VIZSGALATOK", "BMI")
        Dim sDerek As String = nForm.GetControlValue("VIZSGALATOK", "DEREKKORF")

        Dim dBMI As Double
        Dim dDerek As Double
        Dim iEletkor As Integer = pData.Eletkor(DateIntervals.Year)
        Dim iLimit1 As Integer
        Dim iLimit2 As Integer
        Dim iAge As Integer
        ' A non-numeric or empty value becomes 0, and 0 is treated below as missing.
        If IsNumeric(sBMI) Then dBMI = Convert.ToDouble(sBMI) Else dBMI = 0
        ' Only the truncated waist text is tested and converted, so any trailing text after it
        ' does not stop the parse.
        If IsNumeric(sDerek.Truncate(3)) Then dDerek = Convert.ToDouble(sDerek.Truncate(3)) Else dDerek = 0
        If iEletkor > 64 Then
            iAge = 4
        ElseIf iEletkor > 54 Then
            iAge = 3
        ElseIf iEletkor > 44 Then
            iAge = 2
        Else
            iAge = 0
        End If

        Dim iBMI As Integer
        ' -1 marks a missing BMI. Above 30 gives 3, 25 to 30 inclusive gives 1 and lower gives 0.
        ' For example, 27.4 gives 1 and exactly 30 also gives 1.
        If dBMI > 0 Then
            If dBMI > 30 Then
                iBMI = 3
            ElseIf dBMI >= 25 Then
                iBMI = 1
            Else
                iBMI = 0
            End If
        Else
            iBMI = -1
        End If
        Dim iMerete As Integer

        ' The waist limits depend on Nem: "1" uses 94/102 and any other value uses 80/88. For
        ' example, Nem "1" with 98 gives 3 and with 103 gives 4, while another Nem with 85 gives
        ' 3.
        If dDerek > 0 Then
            If pData.Nem = "1" Then
                iLimit1 = 94
                iLimit2 = 102
            Else
                iLimit1 = 80
                iLimit2 = 88
            End If
            If dDerek > iLimit2 Then
                iMerete = 4
            ElseIf dDerek >= iLimit1 Then
                iMerete = 3
            Else
                iMerete = 0
            End If
        Else
            iMerete = -1
        End If
        ' PT1 is always written. PT2 and PT3 are left blank when their input is missing, so the
        ' total computed in ProcessFindRiscClick stays blank.
        nReport.GetReportElement("PT1").Text = iAge.ToString
        If iBMI > -1 Then nReport.GetReportElement("PT2").Text = iBMI.ToString Else nReport.GetReportElement("PT2").Text = ""
        If iMerete > -1 Then nReport.GetReportElement("PT3").Text = iMerete.ToString Else nReport.GetReportElement("PT3").Text = ""
        ' The warning appears when either measurement is missing, but any points already computed
        ' stay in the fields.
        If iMerete = -1 Or iBMI = -1 Then MsgBox("A kérdőív kitöltése előtt a vizsgálati lapon rögzítse, a BMI és derékkörfogat adatokat." & vbCrLf _
                & "Ezt a példányt mentés nélkül zárja be, és a hiányzó adatok megadása után nyissa újra!", vbExclamation, "Figyelem")


    End Sub


    ''' <summary>
    ''' The control name is read as "P&lt;question&gt;-&lt;value&gt;". For example, "P4-2" gives
    ''' question "4" and value "2". The name must be at least four characters long, or Substring
    ''' throws.
    ''' </summary>
    Private Sub ProcessFindRiscClick(nReport As nedReportForm, TB As Control)
        Dim s As String = TB.Name.Substring(1, 1)
        Dim v As String = TB.Name.Substring(3, 1)
        Dim TB2 As TextBox
        Dim iOss As Integer
        ' Emptying a box clears that question's point field, which also blanks the total below.
        If TB.Text = "" Then
            nReport.GetReportElement("PT" & s).Text = ""
        Else
            ' Boxes P<s>-0 to P<s>-5 other than the chosen one are cleared, so each question keeps
            ' one answer. Names that do not exist return Nothing and are skipped.
            For i = 0 To 5
                If v <> CStr(i) Then
                    TB2 = nReport.GetReportElement("P" & s & "-" & i)
                    If TB2 IsNot Nothing Then TB2.Text = ""
                End If
            Next i
            nReport.GetReportElement("PT" & s).Text = v
        End If

        ' Sums PT1 to PT8. If any field is blank, the sum becomes -1 and PTOSSZ is shown empty
        ' instead of a partial total. CInt needs each filled field to hold an integer.
        iOss = 0
        For i = 1 To 8
            If nReport.GetReportElement("PT" & i).Text <> "" Then
                iOss += CInt(nReport.GetReportElement("PT" & i).Text)
            Else
                iOss = -1
                Exit For
            End If
        Next i
        If iOss > -1 Then nReport.GetReportElement("PTOSSZ").Text = iOss.ToString Else nReport.GetReportElement("PTOSSZ").Text = ""
    End Sub

    ''' <summary>
    ''' Sets the next exam date from today by age band. Under 40 adds 10 years, 40–59 adds 5, 60–69
    ''' adds 3 and 70 or older adds 2. For example, age 45 gives today plus 5 years, shown as
    ''' yyyy.MM.dd.
    ''' </summary>
    Private Sub SetHajosErvDate(tReport As nedReportForm)
        Dim TB As TextBox = tReport.GetReportElement("KOV_VIZSG")
        Dim iEletkor As Integer = Person.CalcEletkor(Person.GetDOB(tReport.RootID), DateIntervals.Year)
        Dim dNextVizsg As Date = Today

        If iEletkor < 40 Then
            dNextVizsg = dNextVizsg.AddYears(10)
        ElseIf iEletkor < 60 Then
            dNextVizsg = dNextVizsg.AddYears(5)
        ElseIf iEletkor < 70 Then
            dNextVizsg = dNextVizsg.AddYears(3)
        Else
            dNextVizsg = dNextVizsg.AddYears(2)
        End If

        TB.Text = dNextVizsg.ToString("yyyy.MM.dd")
    End Sub


    ''' <summary>
    ''' Asks why the card is being renewed, then either regenerates register numbers or archives the
    ''' current record and renews the card.
    ''' </summary>
    Private Sub KartonMegujitas(oPanel As nedFormPanel, oForm As nedForm)
        Dim RecId As Long = oForm.RecID
        Dim dtData As DataTable
        Dim RootId As Long
        Dim ArchiveId As Long
        Dim ArchiveParentId As Long
        Dim nonDiagnosis As Boolean = False
        Dim iValue As Integer

        Dim dlClose As New ValasztasDlg
        ' The version-2 list lacks the first entry ("Karton lejár"). Adding 1 makes its choices
        ' land on the same values, 2 to 4, as in the four-entry list.
        If oPanel.PanelXMLVersion = 2 Then
            iValue = dlClose.ShowDialog("Törzsadat módosítás oka", NucleusApp.GUI.DPIScale, "Névváltozás", "Hibás személyi adatok korrigálása", "Törzsszám (regiszterszám) módosítás") + 1
        Else
            iValue = dlClose.ShowDialog("Törzskarton megújításának oka", NucleusApp.GUI.DPIScale, "Karton lejár", "Névváltozás", "Hibás személyi adatok korrigálása", "Törzsszám módosítás")
        End If
        dlClose.Dispose()
        ' Value 4 only regenerates the REGISZTER numbers after confirmation, with no archiving. A
        ' value of 0 or less does nothing.
        If iValue = 4 Then
            If NucleusApplication.ShowYesNoQuestion("Törzsszám módosítás", "A funkció a knvertálás után hiányzó, vagy duplikációval átvett törzsszámok javítására szolgál." &
                                                    "<br/><br/>Biztos, hogy cserélni akarja a beteg regiszterszámát?", oForm) Then
                NucleusApp.GenerateSerieNums(oForm.FindPanel("REGISZTER"))
            End If
        ElseIf iValue > 0 Then
            ' Rows(0) below assumes the record exists. If the query returns Nothing, the method
            ' exits before any transaction starts.
            dtData = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & RecId)
            If dtData IsNot Nothing Then
                ' One transaction covers archiving the main record and copying the related
                ' records, so either failure rolls back both.
                NucleusApp.DBConn.BeginTransaction()
                RootId = dtData.Rows(0)("Root")
                ArchiveId = dtData.Rows(0)("ID")
                ' Archives the main record with parent 0. The returned ID becomes the parent of
                ' the copies below, and a value of 0 or less counts as failure.
                ArchiveParentId = NucleusApp.DBConn.RunSqlAddArchiveRecord(CStr(dtData.Rows(0)("RecordType")), CInt(dtData.Rows(0)("Version")), CStr(dtData.Rows(0)("RecordKey")), CLng(dtData.Rows(0)("Root")),
                                                                       0, CStr(dtData.Rows(0)("XML")))
                dtData.Clear()
                dtData.Dispose()

                If ArchiveParentId > 0 Then
                    ' Copies every Data row of the same Root whose RecordType is a resource with
                    ' status bit 4 set. Each copy is stamped with today's date and linked to the
                    ' new archive record.
                    If NucleusApp.DBConn.RunSqlCmd("INSERT INTO ArchiveData (RecordType,Version,RecordKey,Root,Parent,[XML],LargeXML,Archived) " &
                                               "(SELECT RecordType,Version,RecordKey,Root," & ArchiveParentId & ",[XML],LargeXML, '" & Today.ToString("yyyy.MM.dd") & "' FROM Data WHERE Root=" & RootId & " AND RecordType in " &
                                                "(SELECT ResourceName FROM Resources WHERE Status & 4 = 4))") = False Then nonDiagnosis = True
                Else
                    nonDiagnosis = True
                End If
            Else
                MsgBox("A törzslap arhíválása során hiba történt!", vbCritical, "Törzslap arhíválási hiba")
                Exit Sub
            End If
            If nonDiagnosis Then
                NucleusApp.DBConn.RollbackTransaction()
                MsgBox("A törzslap arhíválása során hiba történt!", vbCritical, "Törzslap arhíválási hiba")
            Else
                NucleusApp.DBConn.CommitTransaction()
                Dim oTypePanel As nedFormPanel = oForm.FindPanel("SZEMADAT")
                Dim sType2 As String
                Dim sDOB As String
                sDOB = oTypePanel.GetControlValue("SZUL_IDO")
                ' The card type is chosen in this order: age 14 or under gives _GY, NEM "1 -
                ' Férfi" gives _FI and anything else gives _NO.
                If Person.CalcEletkor(sDOB, DateIntervals.Year) <= 14 Then
                    sType2 = "Törzskarton_GY"
                ElseIf oTypePanel.GetControlValue("NEM") = "1 - Férfi" Then
                    sType2 = "Törzskarton_FI"
                Else
                    sType2 = "Törzskarton_NO"
                End If
                ' Value 2 (name change) unlocks only the family and given name fields. Value 3
                ' unlocks the whole SZEMADAT panel and sets Tag "!". Both stamp DateMod, while
                ' value 1 changes no personal fields.
                If iValue > 1 Then
                    oTypePanel = oForm.FindPanel("SZEMADAT")
                    If iValue = 2 Then
                        TryCast(oTypePanel.GetControl("CSALADI_NEV", False), nedTextInput).ReadOnly = False
                        TryCast(oTypePanel.GetControl("KERESZTNEV", False), nedTextInput).ReadOnly = False
                    Else
                        oTypePanel.LockControls(False, -1)
                        oTypePanel.Tag = "!"
                    End If
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET DateMod='" & Today.ToString("yyyyMMdd") & "' WHERE RecordID=" & RecId)

                End If
                oTypePanel = oForm.FindPanel("TORZSKARTON")
                ' The description records the old fill date, so it must be read before the next
                ' line overwrites it.
                Dim sReportC As String = "Arhív törzskarton (" & oTypePanel.GetControlValue("TORZSKART_KITOLT") & ")"
                oTypePanel.SetControlValue("TORZSKART_KITOLT", Today.ToString("yyyy.MM.dd"))
                ' The new expiry date is derived from the new fill date and the date of birth,
                ' then saved with the panel.
                Dim toVal As String = NucleusApplication.CalcTorzskartErv(oTypePanel.GetControlValue("TORZSKART_KITOLT"), sDOB)
                oTypePanel.SetControlValue("TORZSKART_LEJAR", toVal)
                oTypePanel.SavePanel()
                NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Type='" & sType2 & "' WHERE RecordID=" & RecId)
                ' Registers the archived card as a document. ReportRecordID is 0 and FormDataRecID
                ' points at the archive record, and single quotes in the description are doubled
                ' for SQL.
                NucleusApp.DBConn.RunSqlCmdID("INSERT INTO Dokumentumok (Root, Parent, ReportName, ReportVersion, DocType, Description, ReportRecordID, FormDataRecID, ArchiveFile, Status, Created, LastUpdated) " _
                                          & "VALUES(" & RootId & ",0, '" & sType2 & "', 0, 'Arhív karton', '" & sReportC.Replace("'", "''") & "',0," & ArchiveParentId & ", null, 0,'" & Today.ToString("yyyy.MM.dd") & "','" & Today.ToString("yyyy.MM.dd") & "')")


                MsgBox("A törzslap régi verziója sikeresen arhíválásra került, az új törzslapon a módosítások az új dátummal rögzíthetőek!", vbOKOnly + vbInformation, "Karton arhíválás")
            End If

        End If


    End Sub


    ''' <summary>
    ''' Opens a document according to its ReportRecordID. A positive value opens a report and fills
    ''' its form fields. Zero or less opens the card through OpenKarton with the negated ID. DBNull
    ''' tries an EETD-linked record first and then falls back to GetDocument.
    ''' </summary>
    Friend Function OpenDocument(caller As Control, ID As Long, NewParentID As Long) As Boolean
        Dim recId As Object
        recId = NucleusApp.DBConn.RunScalarQry("SELECT ReportRecordID FROM Dokumentumok WHERE ID=" & ID)
        If Not IsDBNull(recId) Then
            If CLng(recId) > 0 Then
                Dim sReport As nedReportForm = Nothing
                Dim myObject As Object = NucleusApp.OpenReport(ID, NewParentID, NucleusApp.GlobalOptions.AutoSave)
                If TypeOf myObject Is nedReportForm Then sReport = DirectCast(myObject, nedReportForm)

                If sReport IsNot Nothing Then
                    ' Form fields are populated only when CollectFormData returns data. Otherwise
                    ' the report opens with its stored values.
                    Dim repData As String() = CollectFormData(sReport.GetReportPanel, sReport.GetFormFields(), sReport.Title, sReport.RecordID, sReport.RootID, sReport.ParentID)
                    If repData IsNot Nothing Then sReport.PopulateFormFields(repData)
                End If
                ' Returns True even when OpenReport did not yield a nedReportForm.
                Return True
            Else
                Return OpenKarton((-1 * ID))
            End If
        Else
            ' The columns are read by position: 0 is ArchiveFile, 1 is EID, 2 is EVS and 3 is ID.
            Dim sr As Object() = NucleusApp.DBConn.RunSqlToRow($"SELECT ArchiveFile,EID,EVS,ID FROM Dokumentumok D INNER JOIN EETD E ON E.ETY='EG' AND E.REF=D.ID AND D.ID={ID}")
            If sr IsNot Nothing Then
                ' Only records with no archive file but with an EID are fetched through GeteHrDoc.
                ' Everything else goes to GetDocument.
                If IsDBNull(sr(0)) AndAlso Not IsDBNull(sr(1)) Then
                    GeteHrDoc(caller, CLng(sr(3)), CStr(sr(1)), CLng(sr(2)))
                    Return True
                End If
            End If

            Return NucleusApplication.GetDocument(ID, True, Nothing)

        End If
    End Function

    ''' <summary>
    ''' Builds a DataSet for the OltErt.rtf merge. Table "doc" holds one row of patient and provider
    ''' fields, and OLTP1 and OLTP2 each hold vaccine name and number rows. The document opens fully
    ''' protected.
    ''' </summary>
    Friend Sub PrintOltErt(oPanel As nedFormPanel)
        Dim Rdoc As New RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf CallBack)
        Dim rDS As New DataSet
        Dim oForm As nedForm = oPanel.FindForm
        Dim oPerson As Person = Person.GetPerson(oForm.ExtraID, True)
        Dim oLV As nedTableView = oPanel.GetControl("OLTASOK", False)
        ' The vaccination date printed is the form record's LastUpdated value.
        Dim dVizsg As Date = CDate(NucleusApp.DBConn.RunScalarQry("SELECT LastUpdated FROM Data WHERE ID=" & oForm.RecID.ToString))

        Dim dt As New DataTable("doc")
        dt.Columns.Add("BETEG_NEVE", GetType(String))
        dt.Columns.Add("ANYJA_NEVE", GetType(String))
        dt.Columns.Add("SZUL_IDO", GetType(String))
        dt.Columns.Add("LAKCIM", GetType(String))
        dt.Columns.Add("OLT_IDO", GetType(String))
        dt.Columns.Add("ORV_NEVE", GetType(String))
        dt.Columns.Add("INT_CIME", GetType(String))
        dt.Columns.Add("INT_TELEFON", GetType(String))
        dt.Columns.Add("KELTEZES", GetType(String))
        ' The null-conditional call passes Nothing when there is no address. Otherwise line breaks
        ' are flattened so the address fits on one line.
        dt.Rows.Add(oPerson.Nev, oPerson.AnyjaNeve, oPerson.SzulIdo, oPerson.AllLakcim?.Replace(vbCrLf, " "), dVizsg.ToString("yyyy.MM.dd"),
                    OrvosAdatok.Nev, NucleusApp.SzolgaltatoAdatok.Irszam & " " & NucleusApp.SzolgaltatoAdatok.Telepules & ", " & NucleusApp.SzolgaltatoAdatok.Cimsor,
                    NucleusApp.SzolgaltatoAdatok.Telefon, NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Today.ToString("yyyy.MM.dd"))

        rDS.Tables.Add(dt)

        dt = New DataTable("OLTP1")
        dt.Columns.Add("C1", GetType(String))
        dt.Columns.Add("C2", GetType(String))
        rDS.Tables.Add(dt)

        dt = New DataTable("OLTP2")
        dt.Columns.Add("C1", GetType(String))
        dt.Columns.Add("C2", GetType(String))
        rDS.Tables.Add(dt)

        ' Table indexes 1 and 2 follow the Add order above. Rows marked for deletion are left out
        ' of both tables.
        For Each OLTRec As OltasRec In oLV.Rows
            If Not OLTRec.MarkedForDelete Then
                rDS.Tables(1).Rows.Add(OLTRec.OltoanyagNev, OLTRec.OltoaSzam)
                rDS.Tables(2).Rows.Add(OLTRec.OltoanyagNev, OLTRec.OltoaSzam)
            End If
        Next

        Rdoc.ShowMergeDocument("OltErt.rtf", Nothing, Nothing, rDS, RTFDocument.Protection.Full)
    End Sub

    ''' <summary>
    ''' Shows the vaccination sheet dialog for the patient of the exam sheet. The panel Tag keeps
    ''' the sheet so that code reached through CallBack can access it.
    ''' </summary>
    Friend Sub Oltasok(vl As Kartonok.VizsgalatiLap)
        Dim pData As Person = vl.PersonalData
        Dim s As String = String.Format("Oltási lap - {0} ({1})", pData.Nev, pData.SzulIdo)
        Dim oPanel As nedFormPanel
        Dim dlc As New PanelDialog(s, "Oltasilap", 0, AddressOf CallBack, False, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        oPanel = dlc.GetDialogPanel
        Dim oList As nedListView = oPanel.GetControl("_OLTASOK", False)
        oPanel.Tag = vl
        Cursor.Current = Cursors.WaitCursor
        ' The list is built from the person and the state of the _BEADNDO checkbox. The wait
        ' cursor covers only this fill.
        oPanel.PopulateListview("_OLTASOK", NucleusApp.CreateOltasiLap(vl.PersonalData, oPanel.CBStat("_BEADNDO")))
        Cursor.Current = Cursors.Arrow
        dlc.ShowDialog()
        dlc.Dispose()
    End Sub

    ''' <summary>
    ''' Two fixed entries, a save command and a separator line, are placed before the saved template
    ''' names. The callback recognises them by their text.
    ''' </summary>
    Private Sub LaborSablonok(BTN As Button)
        Dim l As List(Of String)

        l = Sablonok.GetList("LaborSablon", False)
        l.Insert(0, "Kiválasztások mentése")
        l.Insert(1, "---------------------")
        NucleusApplication.ShowPopup(nedPopup.ListMode.Simple, l, BTN, nedPopup.SelectionAction.Any, AddressOf LaborSablonokF2PopupCallback)
        l.Clear()
    End Sub

    Private Sub LaborSablonokF2PopupCallback(sender As Object, e As telroZo.Common.nedEventArgs)
        ' Details is an object array. Index 0 is the button that opened the popup and index 2 is
        ' the chosen item text.
        Dim pBTN As Control = DirectCast(DirectCast(e.Details, Object())(0), Control)
        Dim sItemName As String = DirectCast(e.Details, Object())(2)
        Dim oReport As nedReportForm = DirectCast(pBTN.FindForm, nedReportForm)
        Dim s As String

        If sItemName = "Kiválasztások mentése" Then
            Dim tDlg As New TextBoxDlg With {.StartPosition = FormStartPosition.CenterScreen}
            s = tDlg.ShowDialog("Laborsablon neve", "Kérem adja meg, hogy később milyen néven akar hivatkozni" & vbCrLf & "erre a laborsablonra:", "CCCCCCCCCCCCCCCCCCCCCCCCC", "")
            If s <> "---------------------" Then
                ' Every "/>" in the XML gains a MEGJ attribute holding the escaped note text, so
                ' the note is saved with the template.
                Dim sXML As String = oReport.CreateXML(True).Replace("/>", " MEGJ=""" & System.Security.SecurityElement.Escape(oReport.GetReportElement("MEGJ").Text) & """ />")
                Sablonok.AddOrUpdateSablonItem(0, "LaborSablon", "CodedItem", s, sXML, False)
            End If
        ElseIf sItemName <> "" Then
            ' Any other non-empty choice loads the saved XML into the report. The popup is closed
            ' only in this branch.
            s = Sablonok.GetListItem("LaborSablon", sItemName, False)
            If Not String.IsNullOrEmpty(s) Then
                oReport.PopulateReport(s, True)
            End If
            DirectCast(sender, nedPopup).Close()
        End If

    End Sub
#End Region

End Class
