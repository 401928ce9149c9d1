' Adds printing, charting and correction actions to the shared NucleusGP class. Each action reads
' values from an open nedForm's panels or from database tables. The print routines either build an
' RTF document in code and render it into a report element, or fill the cells of an embedded RTF
' template. The chart routine turns stored XML attribute values into numeric series for a popup
' chart. The correction menus map a 1-based dialog choice to database updates, some of which
' change a record's card type or archive it inside a transaction.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusGP

    ''' <summary>
    ''' Builds the document in memory and renders it only at the end into the report's "Szöveg"
    ''' RichTextBox. If NewReport returns Nothing, nothing is built; if that element is missing, the
    ''' built document is dropped.
    ''' </summary>
    Private Sub PrintErendeles(ByVal tForm As nedForm)
        Dim oReport As nedReportForm = NewReport(tForm, "ERendeles", 1, False, "E-Rendelés dokumentum")
        If oReport Is Nothing Then Exit Sub
        Dim oDoc = New RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
        Dim p As RtfParagraph
        Dim oFont As RtfWriter.FontDescriptor
        Dim rText As RichTextBox
        rText = oReport.GetReportElement("Szöveg")
        oReport.HideSaveButton(True)
        p = oDoc.addParagraph
        oFont = oDoc.createFont("Times New Roman")
        ' Each label is bold Times New Roman at 11 points, and the value after it is appended with
        ' a plain AddText call.
        p.AddText("E-Rendelés naplósorszám: " & vbTab, oFont, 11, FontStyleFlag.Bold)
        p.AddText(tForm.GetControlValue("ERENDELES", "NAPLOSORSZAM") & vbCrLf)
        p.AddText("A találkozó ideje: " & vbTab & vbTab, oFont, 11, RtfWriter.FontStyleFlag.Bold)
        ' For a saved form (RecID > 0), the meeting time is taken as the last 16 characters of the
        ' form caption. An unsaved form gets an empty line instead.
        If tForm.RecID > 0 Then
            p.AddText(Microsoft.VisualBasic.Right$(tForm.Text, 16) & vbCrLf)
        Else
            p.AddText(vbCrLf)
        End If
        p = oDoc.addParagraph
        p.AddText("Az E-Rendelés témája:", oFont, 11, FontStyleFlag.Bold)
        p.AddText(tForm.GetControlValue("ERENDELES", "TEMA"))
        ' An empty paragraph works as a spacer between the topic and the notes.
        oDoc.addParagraph()
        p = oDoc.addParagraph
        p.AddText("Feljegyzések:" & vbCrLf, oFont, 11, FontStyleFlag.Bold)
        p.AddText(tForm.GetControlValue("ERENDELES", "EREND_FELJEGYZ"))
        p.AddText(vbCrLf)
        If rText IsNot Nothing Then rText.Rtf = oDoc.render
    End Sub

    ''' <summary>
    ''' Fills the cells of the "Nucleus.VLAP2.rtf" template embedded in the running assembly. The
    ''' patient is looked up by tForm.ExtraID, which is also used as the document's RootID.
    ''' </summary>
    Private Sub PrintNoverNaplo(tForm As nedForm)
        Dim fScal As Single = NucleusApp.GUI.DPIScale
        Dim bSlim As Boolean = False
        Dim oRepDoc As New Common.RTFDocument(fScal, bSlim, False, AddressOf CallBack)
        Dim oBeteg As Common.DataModel.Person = Common.DataModel.Person.GetPerson(tForm.ExtraID, True)
        Dim P As nedFormPanel = tForm.FindPanel("NOVERNAPLO")
        ' The activity description opens the body text; blood pressure and pulse lines are
        ' appended further down.
        Dim sText As String = P.GetControlValue("NOV_TEV_LEIRAS") & vbCrLf

        ' A document that failed to load is disposed and never registered with FormMgr.
        If Not oRepDoc.Loaded Then
            oRepDoc.Dispose()
            Exit Sub
        End If
        ' The order of steps is: register, set logo and root, show, then load the template. The
        ' cells can only be filled after LoadTemplate.
        NucleusApp.FormMgr.Add(oRepDoc)
        oRepDoc.LogoFile = NucleusApp.AppConfig.Logo
        oRepDoc.RootID = tForm.ExtraID
        oRepDoc.Show()
        oRepDoc.HideSaveButton = True
        oRepDoc.HideMenu = True
        oRepDoc.LoadTemplate(New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Nucleus.VLAP2.rtf")), False)
        oRepDoc.ShowLogo()
        ' The three numbers address a cell in the loaded template, so changing the template's
        ' layout means changing these coordinates.
        oRepDoc.AddCellText(1, 1, 1, "Ápolási ellátási lap")
        oRepDoc.AddCellText(2, 1, 2, oBeteg.Nev)
        oRepDoc.AddCellText(2, 1, 4, NucleusApp.SzolgaltatoAdatok.Azonosito)
        oRepDoc.AddCellText(2, 2, 2, oBeteg.SzulIdo)
        oRepDoc.AddCellText(2, 2, 3, "")
        oRepDoc.AddCellText(2, 3, 2, oBeteg.AnyjaNeve)
        ' The null-conditional operator passes Nothing for a missing address instead of throwing.
        ' Line breaks are turned into spaces so the address fits on one line.
        oRepDoc.AddCellText(3, 1, 2, (oBeteg.AllLakcim)?.Replace(vbCrLf, " "))
        oRepDoc.AddCellText(4, 1, 2, Common.DataModel.Base.TAJ.ToTaj11(oBeteg.TAJ))
        ' Uses the same last-16-characters rule as PrintErendeles.
        oRepDoc.AddCellText(6, 1, 2, Microsoft.VisualBasic.Right$(tForm.Text, 16))
        oRepDoc.AddCellText(6, 2, 1, "Az ápolás helye:")
        oRepDoc.AddCellText(6, 2, 2, P.GetControlValue("ELL_HELY"))
        oRepDoc.AddCellText(6, 3, 1, "Az ápolás oka:")
        oRepDoc.AddCellText(6, 3, 2, P.GetControlValue("ELL_OK"))
        ' Each list row is written as "{1} - {0}", so the second column comes before the first,
        ' and rows are joined by CRLF.
        oRepDoc.AddCellText(7, 3, 1, P.GetListViewContentFormatted("APDIAG", "{1} - {0}", vbCrLf))
        ' A vital sign line is added only when its input is non-empty. With both filled, the text
        ' reads: description, blank line, "Vérnyomás: …", line break, "Pulzus: …".
        If Not CType(P.GetControl("VERNYOMAS", False), Controls.nedTextInput).IsEmpty Then sText &= vbCrLf & "Vérnyomás: " & P.GetControlValue("VERNYOMAS")
        If Not CType(P.GetControl("PULZUS", False), Controls.nedTextInput).IsEmpty Then sText &= vbCrLf & "Pulzus: " & P.GetControlValue("PULZUS")
        oRepDoc.AddCellText(7, 6, 1, sText)
        oRepDoc.AddCellText(7, 9, 1, NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd"))
        ' An empty Asszisztens gives the blank signature caption; otherwise the name is printed
        ' with the role under it.
        If Asszisztens = "" Then
            oRepDoc.AddCellText(8, 1, 3, "Az ápoló aláírása")
        Else
            oRepDoc.AddCellText(8, 1, 3, Asszisztens & vbCrLf & "ápoló")
        End If
    End Sub

    ''' <summary>
    ''' Only a saved form (RecID &gt; 0) can be printed. The RegiTPNy option chooses between
    ''' TPNyomtatas and Common.TPIgazolas, and both are shown modally and disposed by Using.
    ''' </summary>
    Private Sub PrintTPNaplo(tForm As nedForm)
        If tForm.RecID > 0 Then
            If NucleusApp.GlobalOptions.RegiTPNy Then
                Using oTP As New TPNyomtatas(tForm)
                    oTP.ShowDialog()
                End Using
            Else
                Using oTP As New Common.TPIgazolas(tForm)
                    oTP.ShowDialog()
                End Using
            End If
        Else
            NucleusApplication.ShowWarrning("Táppénzes papírok nyomtatása", "A táppénzes lapot a nyomtatás előtt el kell menteni!", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Root selects the patient's records, and the panel's XML name selects the data source.
    ''' Target.Name is used both as the XML attribute to read and as the key that picks the series
    ''' title, unit and suffix length.
    ''' </summary>
    Private Sub ShowChart(ByVal Root As Int64, ByVal tPanel As nedFormPanel, ByVal Target As Control)
        Dim RecType As String = tPanel.RecordType
        Dim RecID As Int64 = tPanel.RecordID
        Dim oChart As nedChart
        Dim TargetName As String = Target.Name
        Dim sSQL As String
        Dim oData As DataTable, bAlapStat As Boolean = False

        ' Alapstat panels read XMLSD rows of type ST ordered by RCR. Other panels union
        ' examination-sheet Data rows with Nővérnapló records, ordered by DateOpen.
        If tPanel.PanelXMLName.StartsWith("Alapstat") Then
            bAlapStat = True
            sSQL = "SELECT XML FROM XMLSD WHERE PID=" & Root.ToString & " AND XTY='ST' ORDER BY RCR"
        Else
            sSQL = "SELECT D1.XML, K.DateOpen FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.Root AND D1.RecordType='Vizsgalat' WHERE K.ROOT=" & Root & " AND K.Type = 'VizsgalatiLap' UNION SELECT D.XML, K.DateOpen FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID WHERE K.ROOT=" & Root & "AND K.Type = 'Nővérnapló' ORDER BY K.DateOpen"
        End If
        ' No chart is shown when the query returns Nothing. Labels and Data are sized to the row
        ' count. Column 0 of Data holds the value; column 1 is used only for VERNYOMAS.
        oData = NucleusApp.DBConn.RunSqlToTable(sSQL)
        If Not oData Is Nothing Then
            Dim Labels(oData.Rows.Count - 1) As String
            Dim Data(oData.Rows.Count - 1, 1) As Double, sValues As String
            Dim sSeries As String, sUnit As String

            ' An unknown target name still produces a chart, just with an empty title and unit.
            Select Case Target.Name
                Case "VEROX"
                    sSeries = "Véroxigén-szaturáció"
                    sUnit = "%"
                Case "VERCUK"
                    sSeries = "Vércukorszint"
                    sUnit = "mmol/l"
                Case "THOSSZ"
                    sSeries = "Testhossz változása"
                    sUnit = "cm"
                Case "TSULY"
                    sSeries = "Testsúly változása"
                    sUnit = "g"
                Case "MAGASSAG"
                    sSeries = "Magasság változása"
                    sUnit = "cm"
                Case "TESTSULY"
                    sSeries = "Testsúly változása"
                    sUnit = "kg"
                Case "BMI"
                    sSeries = "Testtömegindex változása"
                    sUnit = "BMI"
                Case "PULZUS"
                    sSeries = "Nyugalmi pulzusszám alakulása"
                    sUnit = " / min"
                Case "VERNYOMAS"
                    sSeries = "Nyugalmi vérnyomás alakulása"
                    sUnit = "Hgmm"
                Case Else
                    sSeries = ""
                    sUnit = ""
            End Select
            For i As Integer = 0 To oData.Rows.Count - 1
                If bAlapStat Then
                    ' Labels come from the ALAPSTATUS_IDO attribute for Alapstat panels and from
                    ' DateOpen otherwise.
                    Labels(i) = Common.XmlFunctions.GetXMLAttribute(oData.Rows(i).Item("XML"), "ALAPSTATUS_IDO")
                Else
                    Labels(i) = oData.Rows(i).Item("DateOpen")
                End If
                ' Only 8-character labels are reformatted with dots. For example, "12345678"
                ' becomes "1234.56.78"; labels of any other length are kept as they are.
                If Len(Labels(i)) = 8 Then
                    Labels(i) = Labels(i).Substring(0, 4) & "." & Labels(i).Substring(4, 2) & "." & Labels(i).Substring(6, 2)
                End If
                ' A row with no value keeps the default 0 in Data but still gets a label on the
                ' axis.
                sValues = Common.XmlFunctions.GetXMLAttribute(oData.Rows(i).Item("XML"), TargetName)
                If Not String.IsNullOrEmpty(sValues) Then
                    ' Stored values end in a unit suffix that is cut off by a fixed length: 2
                    ' characters for TSULY; 3 for MAGASSAG, TESTSULY and THOSSZ; 4 for PULZUS and
                    ' VERNYOMAS; and 6 for VERCUK. VEROX and BMI are used unchanged. For example,
                    ' a 7-character PULZUS value keeps its first 3 characters.
                    Select Case Target.Name
                        Case "TSULY"
                            sValues = sValues.Substring(0, sValues.Length - 2)
                        Case "MAGASSAG", "TESTSULY", "THOSSZ"
                            sValues = sValues.Substring(0, sValues.Length - 3)
                        Case "PULZUS", "VERNYOMAS"
                            sValues = sValues.Substring(0, sValues.Length - 4)
                        Case "VERCUK"
                            sValues = sValues.Substring(0, sValues.Length - 6)
                    End Select
                    If Target.Name = "VERNYOMAS" Then
                        ' Blood pressure needs at least 7 characters, with digits at positions 0–2
                        ' and 4–6; the character at index 3 is skipped. For example, "120/080"
                        ' gives Data(i,0)=80 and Data(i,1)=120. A second part over 300 zeroes both
                        ' columns, while a first part over 300 zeroes only column 1.
                        If sValues.Length > 6 AndAlso IsNumeric(sValues.Substring(0, 3)) AndAlso IsNumeric(sValues.Substring(4, 3)) Then
                            Data(i, 0) = CDbl(sValues.Substring(4, 3))
                            If Data(i, 0) > 300 Then
                                Data(i, 0) = 0
                                Data(i, 1) = 0
                            Else
                                Data(i, 1) = CDbl(sValues.Substring(0, 3))
                                If Data(i, 1) > 300 Then
                                    Data(i, 1) = 0
                                End If
                            End If
                        Else
                            Data(i, 0) = 0
                            Data(i, 1) = 0
                        End If
                    Else
                        ' Any non-numeric value that remains after the cut is plotted as 0.
                        If IsNumeric(sValues) Then
                            Data(i, 0) = CDbl(sValues)
                        Else
                            Data(i, 0) = 0
                        End If
                    End If
                End If
            Next
            ' Blood pressure uses ChartMode.Tapasztalati and every other target uses Normalis. The
            ' popup is anchored to the Target control.
            If Target.Name = "VERNYOMAS" Then
                oChart = New nedChart(ChartMode.Tapasztalati, sSeries, sUnit, Labels, Data)
            Else
                oChart = New nedChart(ChartMode.Normalis, sSeries, sUnit, Labels, Data)
            End If

            NucleusApplication.ShowPopup(oChart, Target)
        End If
    End Sub

    ''' <summary>
    ''' Refuses when CalcEletkor in years gives under 14. After confirmation, it archives this Data
    ''' row and every Data row of the same root whose record type has bit 4 set in its Resources
    ''' Status, then changes the card type of the form.
    ''' </summary>
    Private Sub GyerekToFelnot(oForm As nedForm)
        Dim RecID As Int64, RootID As Int64, RecID2 As Int64, ArchID As Int64
        Dim oData As DataTable, bHiba As Boolean = False, sTkFormID As String
        Dim P As nedFormPanel, sBirthdate As String

        RecID = oForm.RecID
        P = oForm.FindPanel("SZEMADAT")
        sBirthdate = P.GetControlValue("SZUL_IDO")
        If Common.DataModel.Person.CalcEletkor(sBirthdate, Common.DataModel.DateIntervals.Year) < 14 Then
            MsgBox("14 éven aluli gyermek törzskartonját nem lehet felnőt kartonra cserélni!", MsgBoxStyle.Critical, "Gyermek -> felnőt törzskarton")
            Exit Sub
        End If
        If MsgBox("Biztos, hogy meg kívánja újítani ezt a törzslapot felnőt törzskartonként?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            oData = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & RecID)
            If Not oData Is Nothing Then
                ' The transaction starts only after the row is read. The main row is archived with
                ' parent 0, and the returned archive ID becomes the Parent of the bulk-copied
                ' rows, which are stamped with today's date as Archived.
                NucleusApp.DBConn.BeginTransaction()
                RootID = oData.Rows(0).Item("Root")
                RecID2 = oData.Rows(0).Item("ID")
                ArchID = NucleusApp.DBConn.RunSqlAddArchiveRecord(oData.Rows(0).Item("RecordType"), oData.Rows(0).Item("Version"), oData.Rows(0).Item("RecordKey"), oData.Rows(0).Item("Root"), 0, oData.Rows(0).Item("XML"))
                oData.Clear()
                oData.Dispose()
                ' If ArchID is not positive or the bulk insert fails, bHiba is set and the
                ' transaction is rolled back, so both archive inserts are undone together.
                If ArchID > 0 Then
                    RecID2 = ArchID
                    If Not NucleusApp.DBConn.RunSqlCmd("INSERT INTO ArchiveData (RecordType,Version,RecordKey,Root,Parent,[XML],LargeXML,Archived) (SELECT RecordType,Version,RecordKey,Root," & RecID2 & ",[XML],LargeXML, '" & Date.Today.ToString("yyyy.MM.dd") & "' FROM Data WHERE Root=" & RootID & " AND RecordType in (SELECT ResourceName FROM Resources WHERE Status & 4 = 4))") Then
                        bHiba = True
                    End If
                Else
                    bHiba = True
                End If
            Else
                MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
                Exit Sub
            End If
            If bHiba Then
                NucleusApp.DBConn.RollbackTransaction()
                MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
            Else
                NucleusApp.DBConn.CommitTransaction()
                ' The new type is Törzskarton_FI when NEM is exactly "1 - Férfi" and
                ' Törzskarton_NO for any other value.
                If Common.DataModel.Person.CalcEletkor(sBirthdate, Common.DataModel.DateIntervals.Year) < 14 Then
                    sTkFormID = "Törzskarton_GY"
                Else
                    If P.GetControlValue("NEM") = "1 - Férfi" Then
                        sTkFormID = "Törzskarton_FI"
                    Else
                        sTkFormID = "Törzskarton_NO"
                    End If
                End If
                P = oForm.FindPanel("TORZSKARTON")
                Dim sDesc As String = String.Format("Arhív törzskarton ({0})", P.GetControlValue("TORZSKART_KITOLT"))
                P.SetControlValue("TORZSKART_KITOLT", Date.Today.ToString("yyyy.MM.dd"))
                Dim sLejar As String = NucleusApplication.CalcTorzskartErv(P.GetControlValue("TORZSKART_KITOLT"), sBirthdate)
                P.SetControlValue("TORZSKART_LEJAR", sLejar)
                ' The panel is saved before the Kartonok type changes, and these later steps run
                ' after the commit, outside the transaction.
                P.SavePanel()
                NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE Kartonok SET Type='{0}' WHERE RecordID={1}", sTkFormID, oForm.RecID))
                ' The archive document row points to the archived main record through
                ' FormDataRecID = RecID2. Single quotes in the description are doubled for the SQL
                ' literal.
                NucleusApp.DBConn.RunSqlCmdID(String.Format("INSERT INTO Dokumentumok (Root,Parent,ReportName,ReportVersion,DocType,Description,ReportRecordID,FormDataRecID,ArchiveFile,Status,Created,LastUpdated) VALUES({0},0,'Törzskarton_GY',0,'Arhív karton','{1}',0,{2},null,0,GetDate(),GetDate())", RootID, sDesc.Replace("'", "''"), RecID2))
                ' The form is closed first, the Iskola and CsalKorny rows of the root are deleted,
                ' and then the card is reopened by RecID so it loads with its new type.
                NucleusApp.FormMgr.CloseForm(oForm)
                NucleusApp.DBConn.RunSqlCmd(String.Format("DELETE FROM [Data] WHERE Root={0} AND RecordType in ('Iskola','CsalKorny')", RootID))
                OpenKarton(RecID)
                MsgBox("A törzslap régi verziója sikeresen arhíválásra került, és a gyermek törzskarton felnőt kartonra lett konvertálva.", MsgBoxStyle.Information, "Gyermek -> felnőt törzskarton")
            End If
        End If
    End Sub

    ''' <summary>
    ''' ValasztasDlg returns the 1-based position of the chosen entry, so sMenu(0) maps to Case 1.
    ''' Any other value does nothing.
    ''' </summary>
    Friend Sub UserKorrekciok()
        Dim sMenu As String()
        Dim Valasz As Integer, RootID As Int64
        Dim oValasztas As New Common.ValasztasDlg

        ReDim sMenu(3)
        sMenu(0) = "Téves kijelentés visszavonása (még nem lejelentett)"
        sMenu(1) = "Gyógyszer ellátottság számláló kézi beálítása"
        sMenu(2) = "Új bejelentkezési dátum beállítása"
        sMenu(3) = "Zárolások törlése"
        Valasz = oValasztas.ShowDialog("Korrekciós lehetőségek", NucleusApp.GUI.DPIScale, sMenu)
        oValasztas.Dispose()
        Select Case Valasz
            Case 1
                RootID = NucleusApp.AppForms.BetegKereso.ShowDlg(True)
                If RootID > 0 Then
                    ' The test "Status And 14 = 10" needs bits 2 and 8 set and bit 4 clear. For
                    ' example, Status 11 gives 11 And 14 = 10 and passes, while 14 fails.
                    ' Subtracting 10 then clears those bits, so 11 becomes 1.
                    If (CInt(NucleusApp.DBConn.RunScalarQry($"SELECT Status FROM Kartonok WHERE Type LIKE 'Törzskart%' AND ROOT={RootID}")) And 14) = 10 Then
                        If MsgBox("Biztos, hogy visszavonja a kiléptetést?", MsgBoxStyle.YesNo, "Kilépés visszavonása") = MsgBoxResult.Yes Then
                            NucleusApp.DBConn.RunSqlCmd($"Update Kartonok SET Status=Status-10,DateClose=null WHERE Type LIKE 'Törzskart%' AND ROOT={RootID}")
                            OpenTorzsKartonByRoot(RootID)
                        End If
                    Else
                        MsgBox("A kiválasztott személy nem kilépett, vagy a kilépés már lejelentésre került!", MsgBoxStyle.Exclamation, "Kilépés visszavonása")
                        Exit Sub
                    End If
                End If
            Case 2
                RootID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If RootID > 0 Then
                    ' The combo lists the patient's Gyogyszereles rows joined to GYOGYSZ, and it
                    ' stays empty if the query returns Nothing. The update runs only when
                    ' ELLAT_DATUM parses as a date, and it matches the selected OEP_TTT with
                    ' quotes doubled.
                    Using Selector As New Common.PanelDialog("Gyógyszerellátottság beállítása", "Gyellatottsag", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                        Dim P As nedFormPanel = Selector.GetDialogPanel
                        Dim oData As DataTable

                        oData = NucleusApp.DBConn.RunSqlToTable($"SELECT T.OEP_TTT,G.OEP_NEV FROM Gyogyszereles T INNER JOIN GYOGYSZ G ON T.OEP_TTT=G.OEP_TTT WHERE Root={RootID}")
                        If oData IsNot Nothing Then
                            P.AddComboSource(P.GetControl("GYSZER", False), oData, "")
                            oData.Clear()
                            oData.Dispose()
                        End If
                        Selector.TopMost = True
                        Selector.Cursor = Cursors.Arrow
                        If Selector.ShowDialog() = DialogResult.OK Then
                            If IsDate(P.GetControlValue("ELLAT_DATUM")) Then
                                NucleusApp.DBConn.RunSqlCmd($"UPDATE Gyogyszereles SET ELLATVA='{P.GetControlValue("ELLAT_DATUM")}' WHERE ROOT={RootID} AND OEP_TTT='{P.GetComboValue("GYSZER")?.Replace("'", "''")}'")
                            End If
                        End If
                    End Using
                End If
            Case 3
                RootID = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If RootID > 0 Then
                    ' Only a card whose Status is exactly 1 can be given a new date.
                    If NucleusApp.DBConn.RunScalarQry($"SELECT Status FROM Kartonok WHERE Type LIKE 'Törzskart%' AND ROOT={RootID}") = 1 Then
                        Using Selector As New Common.PanelDialog("Új bejelentkezési dátum megadása", "UjBejeldat", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                            If Selector.ShowDialog = DialogResult.OK Then
                                Dim P As nedFormPanel = Selector.GetDialogPanel, sNewDate As String
                                sNewDate = P.GetControlValue("DATUM")
                                ' DateOpen stores the date with its dots removed, so "yyyy.MM.dd"
                                ' becomes "yyyyMMdd". The status is reset to 0, while the root's
                                ' Data XML keeps BEJELENT_IDO in its dotted form.
                                NucleusApp.DBConn.RunSqlCmd($"Update Kartonok SET Status=0,DateOpen='{sNewDate.Replace(".", "").Replace("'", "''")}' WHERE Type LIKE 'Törzskart%' AND ROOT={RootID}")
                                Dim oXML As New Common.DataModel.DataXml(NucleusApp.DBConn.GetDataXML(RootID))
                                oXML("BEJELENT_IDO") = sNewDate
                                Common.DataModel.Data.Update(RootID, oXML.XML)
                                OpenTorzsKartonByRoot(RootID)
                            End If
                        End Using
                    Else
                        MsgBox("A kiválasztott karton nem aktív, vagy ambuláns karton lett kiválasztva!", MsgBoxStyle.Exclamation, "Új bejelentkezési dátum")
                        Exit Sub
                    End If
                End If
            Case 4 ' Reset A zárolások törlése
                ' Writes "0" to the Lck1 config entry.
                NucleusApp.DBConn.SetConfig("Lck1", "0")
        End Select
    End Sub


    ''' <summary>
    ''' Choice n of the ten entries runs the n-th routine in menu order. A cancelled dialog or any
    ''' other value falls through the Select without action.
    ''' </summary>
    Friend Sub AdminKorrekciok()
        Dim sMenu(9) As String
        Dim Valasz As Integer

        Dim oValasztas As New Common.ValasztasDlg
        sMenu(0) = "Törzskartonok összevonása"
        sMenu(1) = "Lezárt törzskartonok korrigálása konvertálás után"
        sMenu(2) = "TAJ szám bekötések javítása"
        sMenu(3) = "Receptek importálása külső táblából"
        sMenu(4) = "Dokumentumok importálása külső táblából"
        sMenu(5) = "Oltások importálása külső táblából"
        sMenu(6) = "Laboreredmények importálása külső táblából"
        sMenu(7) = "Beutalók importálása külső táblából"
        sMenu(8) = "Gondozások lista tisztítása"
        sMenu(9) = "PraxiDoc rendelések utókonverzió"

        Valasz = oValasztas.ShowDialog("Korrekciós lehetőségek", NucleusApp.GUI.DPIScale, sMenu)
        oValasztas.Dispose()
        Select Case Valasz
            Case 1
                MergeKart()
            Case 2
                CorrKilepettKart()
            Case 3
                CorrTAJAssign()
            Case 4
                ImportRecept()
            Case 5
                ImportDocs()
            Case 6
                ImportOltasok()
            Case 7
                ImportLabor()
            Case 8
                ImportBEU()
            Case 9
                GondListKorr()
            Case 10
                PraxiDocUtoKonv()
        End Select
    End Sub

End Class
