' Opens a document by ID, routing it to a report form, a karton view, an external fetch or a plain
' document load. It also refreshes a patient's active prescriptions from the latest examination
' sheet, fills report form fields with patient and physician data, and colours vital-sign inputs
' by thresholds. For reports, OpenDocument opens the form, CollectFormData builds one value per
' form field in the field list's order, and PopulateFormFields receives that array. UpdateRecept
' rewrites each changed prescription and then reloads the medication list once through
' UpdateAllGyogyszerList.
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls

Partial Public Class NucleusMD

    ''' <summary>
    ''' Returns True when the ACL check fails, so callers see the request as handled. Otherwise the
    ''' result comes from OpenKarton or GetDocument, or is True for the report and GeteHrDoc paths.
    ''' </summary>
    Friend Function OpenDocument(caller As Control, ID As Long, Optional NewParentID As Long = 0) As Boolean
        Dim ACLOK As Boolean = False
        Dim bRet As Boolean = False

        ' ---- init ACL role information 
        If Not NucleusApp.CheckACL(0, ID, 0, ACLOK) Then Return True

        ' Kartonelem-e vagy rendszerdokumentum
        Dim res = NucleusApp.DBConn.RunScalarQry($"SELECT ReportRecordID FROM Dokumentumok WHERE ID={ID}")
        ' A non-null ReportRecordID selects between report and karton. A positive value opens a
        ' report; zero or negative opens the karton for the negated document ID, e.g. document 57
        ' with ReportRecordID 0 calls OpenKarton(-57).
        If Not IsDBNull(res) Then
            'Rendszerdokumentum-e vagy Nyomtatható kartonelem
            Dim repid As Long = Convert.ToInt64(res)

            ' -- "Normal" report  ID
            If repid > 0 Then
                'Nyomtatható kartonelem
                Dim rep As nedReportForm = Nothing
                ' Only a result of type nedReportForm gets its fields populated. Any other result
                ' is left as opened.
                Dim xr = NucleusApp.OpenReport(ID, NewParentID, NucleusApp.GlobalOptions.AutoSave)
                If TypeOf xr Is nedReportForm Then
                    rep = xr
                End If
                If rep IsNot Nothing Then
                    ' CollectFormData returns Nothing when the report has no form fields, so
                    ' population is skipped in that case.
                    Dim RepData = CollectFormData(rep.GetReportPanel, rep.GetFormFields, rep.Title, rep.RecordID, rep.RootID, rep.ParentID)
                    If RepData IsNot Nothing Then
                        rep.PopulateFormFields(RepData)
                    End If
                End If
                ' Set to True even when OpenReport did not yield a report form.
                bRet = True
            Else
                'Rendszerdokumentum ID-ja
                bRet = OpenKarton((-1) * ID)
            End If
        Else
            ' The columns are read by index: 0 ArchiveFile, 1 EID, 2 EVS, 3 ID. An EETD row of
            ' type 'EG' with no archive file but an EID is fetched through GeteHrDoc. Every other
            ' case falls back to GetDocument.
            Dim arr = NucleusApp.DBConn.RunSqlToRow($"SELECT ArchiveFile,EID,EVS,ID FROM Dokumentumok D INNER JOIN EETD E ON E.ETY='EG' AND E.REF=D.ID AND D.ID={ID}")
            If arr IsNot Nothing AndAlso IsDBNull(arr(0)) AndAlso Not IsDBNull(arr(1)) Then
                GeteHrDoc(caller, CLng(arr(3)), CStr(arr(1)), CLng(arr(2)))
                Return True
            End If
            Return NucleusApp.GetDocument(ID, True)
        End If

        Return bRet
    End Function


    ''' <summary>
    ''' Rebuilds each active prescription of the form's patient (ExtraID), counts the ones whose
    ''' regenerated XML differs, and stores them. A prescription that was already printed or sent is
    ''' replaced by a new record rather than edited.
    ''' </summary>
    Private Sub UpdateRecept(nForm As nedForm, NaploSorszam As String)
        Dim TopModified As Long = NucleusApp.DBConn.RunScalarQry($"SELECT MAX(RecordID) FROM Kartonok WHERE Root={nForm.ExtraID} AND Type='VizsgalatiLap'")
        ' Runs only from the newest VizsgalatiLap, meaning the highest RecordID for this root.
        ' Older sheets are refused with a message.
        If nForm.RecID <> TopModified Then
            MsgBox("Ezt a funkciót csak a legutolsó vizsgálati lapról futtathatja!", MsgBoxStyle.Exclamation, "Recept adatok módosítása")
            Exit Sub
        End If
        Dim P As Person = Person.GetPerson(nForm.ExtraID, True)
        ' Only prescriptions with Type 'A', Status 0 and no ToID are refreshed.
        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT R.ID RID, D.ID DID, D.XML FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE R.Root = {nForm.ExtraID} AND Type='A' AND Status = 0 AND ToID IS null")
        Dim xml As String
        Dim ModifiedCount As Integer = 0
        If Not DT Is Nothing Then
            Dim recept As nedRecept
            Dim ReceptID As Long
            Dim KGYLejart As Boolean = False
            Dim KGYHozzaadva As Boolean = False
            ' With no certificate number, KGY is stripped without asking. With an expiry date that
            ' parses and lies before today, the user is asked whether to remove KGY. In every
            ' other case the user is asked whether to add it.
            If P.KozgyogyIg Is Nothing Then
                'Elnézés, kell a recepthez Közgyógyigazolvány szám?
                KGYLejart = True
            Else
                'Ha nincs kitöltve a KGYLEJ, akkor is ráérdemes legyen kérdezni, hogy beírsz-e kézi KGY-t...
                Dim ErvDate As Date
                If Date.TryParse(P.KozgyogyErv, ErvDate) AndAlso ErvDate < Today Then
                    If MsgBox("A beteg közgyógyigazolványa lejárt. Akarja módosítani a recept jogcímeket, ahol szükséges?", MsgBoxStyle.YesNo, "Kérdés") = vbYes Then
                        KGYLejart = True
                    End If
                Else
                    If MsgBox("A betegnek van érvényes közgyógyigazolványa. Akarja módosítani a recept jogcímeket, ahol lehetséges?", MsgBoxStyle.YesNo, "Kérdés") = vbYes Then
                        KGYHozzaadva = True
                    End If
                End If
            End If
            For Each row As DataRow In DT.Rows
                ' DID, the Data record holding the XML, is the ID used for all later updates, not
                ' the Receptek row ID.
                ReceptID = CLng(row("DID"))
                recept = New nedRecept(0, 0, 0, Nothing, CStr(row("XML")), Today.ToString("yyyyMMdd"), NaploSorszam, NucleusApp.PuphaDBDate)
                ' Snapshot of the XML before any change. It is compared at the save step to decide
                ' whether this prescription counts as modified.
                xml = recept.CreateXML
                recept.SetHeader(P, "1")
                If KGYLejart AndAlso recept.IsKGYSet Then
                    recept.RemoveKGY()
                ElseIf KGYHozzaadva Then
                    ' KGY is added only to the ALT, 002 and 003 entitlement codes, and only when
                    ' the drug allows it.
                    If recept.JOGCIM = "ALT" OrElse recept.JOGCIM = "002" OrElse recept.JOGCIM = "003" Then
                        If Gyogyszer.IsKgyIrhato(NucleusApp.DBConn.DBClient, recept.TTT) Then
                            recept.AddKGY()
                        End If
                    End If
                End If
                ' Name and Latin text are refreshed only for a non-empty code that is not the
                ' magistral code.
                If recept.TTT <> "" AndAlso recept.TTT <> nedRecept.MagisztralisTTT Then
                    recept.UpdateName(NucleusApp.DBConn.DBClient)
                    recept.UpdateLatinStr()
                End If
                recept.LoadGyogyszer(NucleusApp.DBConn.DBClient)
                recept.CalcEllatottsag()
                recept.DataXML = recept.CreateXML
                ' A prescription without a drug name is never saved or counted, even if its XML
                ' changed.
                If Not String.IsNullOrEmpty(recept.GYOGYSZER_NEV) AndAlso recept.DataXML <> xml Then
                    ModifiedCount += 1
                    ' If it was not printed or sent, the record is overwritten in place and its
                    ' therapy start is reset. Otherwise a new record is added, the old
                    ' prescription is deleted and its therapy ended, and the new one is
                    ' registered.
                    If Not Gyogyszereles.HasPrintedOrSent(ReceptID) Then
                        NucleusApp.DBConn.RunSqlUpdtRecord(ReceptID, "Recept", 1, recept.CreateKey(), nForm.ExtraID, nForm.RecID, recept.DataXML)
                        Gyogyszereles.SetTherapyStart(ReceptID, nForm.RecID, recept.ELLATOTT_NAPOK)
                    Else
                        Dim NewFelID As Long = NucleusApp.DBConn.RunSqlAddRecord("Recept", 1, recept.CreateKey(), nForm.ExtraID, nForm.RecID, recept.DataXML)
                        ' A new record ID of 0 or less skips the swap, but the prescription is
                        ' still included in ModifiedCount.
                        If NewFelID > 0 Then
                            Gyogyszereles.TorolGyogyszFelir(ReceptID, nForm.ExtraID, nForm.RecID)
                            Gyogyszereles.UjAllGyogyszer(NewFelID, nForm.ExtraID, nForm.RecID, recept.ELLATOTT_NAPOK, Nothing)
                            Gyogyszereles.SetTherapyEnd(ReceptID, nForm.RecID)
                        End If
                    End If
                End If
            Next
            ' Reloaded once after the loop, so the list reflects all rewrites together.
            UpdateAllGyogyszerList(nForm.Content, nForm.RecID)
            DT.Clear()
            DT.Dispose()
        End If
        ' Shown even when the query returned no table, in which case the count is 0.
        MsgBox(ModifiedCount & " recept tartalma frissítésre került!", MsgBoxStyle.Information, "Recept adatok módosítása")
    End Sub


    Private Sub UpdateAllGyogyszerList(VK As VizsgalatiLap, RefID As Long)
        VK.LoadAllGyogyszerLista(Nothing, RefID)
    End Sub

#Region "----------------------- Form field population -----------------------"
    ''' <summary>
    ''' "Keywords" for populating specific formfields or formfield groups
    ''' </summary>
    ''' <param name="ReportPanel"></param>
    ''' <param name="FormFields"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CollectFormData(ByVal ReportPanel As nedFormPanel,
                                    ByVal FormFields As List(Of String),
                                    ByVal Title As String,
                                    ByVal RecordID As Long,
                                    ByVal RootID As Long,
                                    ByVal ParentID As Long) As String()
        ' An empty field list returns Nothing rather than an empty array.
        If FormFields.Count > 0 Then
            Dim RepData(FormFields.Count - 1) As String
            Dim P As Person = Nothing

            ' Replaces the freshly sized array. P starts as Nothing and is read only by the LAKCIM
            ' cases, which rely on this call having set it.
            RepData = NucleusApp.CollectFormData(ReportPanel, FormFields, Title, RecordID, RootID, ParentID, P)

            Dim StartString As String
            For i As Integer = 0 To FormFields.Count - 1
                ' A field spec is a key optionally followed by a comma and further text. Only the
                ' key selects the case.
                StartString = Split(FormFields(i), ",")(0)
                Select Case StartString
                    Case "LAKCIM_L1"
                        If P.Lakcim.Length > 3 Then
                            RepData(i) = Split(P.Lakcim, vbCrLf)(0)
                        Else
                            RepData(i) = ""
                        End If
                    Case "LAKCIM_L2"
                        If P.Lakcim.Length > 3 AndAlso P.Lakcim.Contains(vbCrLf) Then
                            RepData(i) = Split(P.Lakcim, vbCrLf)(1)
                        Else
                            RepData(i) = ""
                        End If
                    Case "DIAG1"
                        RepData(i) = GetAktualisFirstDiag(ParentID)
                    Case "ORV_NEVE"
                        ' Physician fields are written only for UserLevel 1. For other levels the
                        ' value from the app-level collection stays, except TITULUS, which is
                        ' blanked.
                        If NucleusApp.LoggedInUser.UserLevel = 1 Then
                            RepData(i) = OrvosAdatok.Nev
                        End If
                    Case "ORV_PECSET_NEV"
                        If NucleusApp.LoggedInUser.UserLevel = 1 Then
                            RepData(i) = OrvosAdatok.PecsetSzam & ", " & OrvosAdatok.Nev
                        End If
                    Case "ORV_BELYEG", "ORV_OMSZ", "VIZSG_ORV"
                        If NucleusApp.LoggedInUser.UserLevel = 1 Then
                            RepData(i) = OrvosAdatok.PecsetSzam
                        End If
                    Case "TITULUS"
                        If NucleusApp.LoggedInUser.UserLevel = 1 Then
                            RepData(i) = OrvosAdatok.Titulus
                        Else
                            RepData(i) = ""
                        End If
                    Case "ORV_SZAKV"
                        If NucleusApp.LoggedInUser.UserLevel = 1 Then
                            RepData(i) = OrvosAdatok.Szakvizsgak
                        End If
                    Case "GYOGYSZERELES"
                        RepData(i) = GyszerLists.CreateGyogyszerelesListRTF(CreateGyogyszerelesList(RootID))
                    Case Else
                        ' Appending "" turns a Nothing entry into an empty string.
                        RepData(i) = RepData(i) & ""
                End Select

                ' A spec with a comma gets a fixed width of spec length + 3. For example
                ' "DIAG1,20" (8 characters) is padded with spaces or cut to 11 characters.
                If StartString.Length < FormFields(i).Length Then
                    RepData(i) = (RepData(i) & New String(" ", (FormFields(i).Length + 3))).Substring(0, FormFields(i).Length + 3)
                End If
            Next

            Return RepData
        Else
            Return Nothing
        End If
    End Function

#End Region

    Friend Sub LazChanged(Ctl As Control)
        Ctl.BackColor = Color.White
        ' At most the first 4 characters are checked. The second check runs after the first, so
        ' above 38 red replaces yellow.
        If IsNumeric(Mid(Ctl.Text, 1, 4)) Then
            ' CLng rounds, and uses banker's rounding at .5. So "37.6" becomes 38 and turns
            ' yellow, "38.6" becomes 39 and turns red, and "38.5" becomes 38 and stays yellow.
            If CLng(Mid(Ctl.Text, 1, 4)) > 37 Then Ctl.BackColor = Color.Yellow
            If CLng(Mid(Ctl.Text, 1, 4)) > 38 Then Ctl.BackColor = Color.Red
        End If
    End Sub
    Friend Sub VernyomasChanged(Ctl As Control)
        Ctl.BackColor = Color.White
        ' Expects "SSS/DDD" text; up to 3 characters are read after the separator, and text
        ' without both numeric parts stays white. Yellow when systolic >
        ' 140 or diastolic > 90; the separator character is not checked.
        If IsNumeric(Mid(Ctl.Text, 1, 3)) And IsNumeric(Mid(Ctl.Text, 5, 3)) Then
            ' Both parts are converted because Or does not short-circuit. "150/85" turns yellow.
            ' "95/60" stays white, because its first three characters "95/" are not numeric.
            If CLng(Mid(Ctl.Text, 1, 3)) > 140 Or CLng(Mid(Ctl.Text, 5, 3)) > 90 Then Ctl.BackColor = Color.Yellow
        End If
    End Sub
    Friend Sub PulzusChanged(Ctl As Control)
        Ctl.BackColor = Color.White
        ' Red outside 60–90, with both limits themselves white. For example "55" and "120" turn
        ' red while "72" stays white. Only the first three characters are read.
        If IsNumeric(Mid(Ctl.Text, 1, 3)) Then
            If CLng(Mid(Ctl.Text, 1, 3)) < 60 Or CLng(Mid(Ctl.Text, 1, 3)) > 90 Then Ctl.BackColor = Color.Red
        End If
    End Sub

End Class
