' Handles the main GP window's menu and callback actions. Singleton windows are kept in
' NucleusApp.AppForms and are raised again if open or created otherwise. Modal tools are created,
' shown and disposed on each click. Patient operations first pick a patient through
' BetegKereso.ShowDlg, then read or write the Data, Kartonok, TAJ, Receptek and Series tables with
' SQL built as text. Form callbacks receive a nedForm whose ExtraID is used as the patient root
' and whose RecID is the card record. Panel dialogs are built with PanelDialog and the shared
' CallBack, and their values are written only after the dialog returns OK.
Imports telroZo.Nucleus.Common
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms
Imports telroZo.Nucleus.Common.TAJ
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.ExternalConnections
Imports telroZo.Nucleus.Common.DBConnection
Imports telroZo.Nucleus.Common.XmlFunctions
Imports telroZo.Nucleus.TAJ
Imports telroZo.Nucleus
Imports telroZo.Common
Imports telroZo.Nucleus.Common.SignatureDevice

Partial Public Class NucleusGP

    ''' <summary>
    ''' If the window already exists it is restored from minimized and brought to the front.
    ''' Otherwise a new one is created and NucleusCommW_Closed is attached to FormClosed before
    ''' Show, so the closing is reported from the first display on.
    ''' </summary>
    Private Sub NucleusKomm_Click()
        If NucleusApp.AppForms.NucleusKomm IsNot Nothing Then
            NucleusApp.AppForms.NucleusKomm.WindowState = FormWindowState.Normal
            NucleusApp.AppForms.NucleusKomm.BringToFront()
        Else
            NucleusApp.AppForms.NucleusKomm = New NucleusComm()
            AddHandler NucleusApp.AppForms.NucleusKomm.FormClosed, AddressOf NucleusCommW_Closed
            NucleusApp.AppForms.NucleusKomm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Communication takes precedence over eMedWorks. With neither flag set, the click does
    ''' nothing. The eMedWorks dialog receives "Btn" as the caller name, the same way the menu
    ''' adapter below passes a button's Name.
    ''' </summary>
    Private Sub Commbutton_ButtonClick()
        If CommEnabled Then
            NucleusKomm_Click()
        ElseIf eMedWorkSEnabled Then
            OpenEmedWorksDialog("Btn")
        End If
    End Sub

    Private Sub NEWNNPL_Click(sender As Object, e As EventArgs)
        ' ShowDlg returns the chosen patient's ID. Only a positive ID counts as a selection, so a
        ' cancelled search adds nothing.
        Dim PID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If PID > 0 Then UjNoverBejegyzes(PID)
    End Sub

    Private Sub DCTRSEL_Click(sender As Object, e As EventArgs)
        SelectDoctor()
    End Sub

    Private Sub SYNC_Click(sender As Object, e As EventArgs)
        ' Modal tool pattern: the dialog blocks until closed and is disposed right after, so every
        ' click gets a fresh instance.
        Dim SYNC As New DataSync
        SYNC.ShowDialog()
        SYNC.Dispose()
    End Sub

    ''' <summary>
    ''' Event adapter for menu buttons that passes the clicked ButtonItem's Name to the string
    ''' overload. A sender of any other type makes CType throw InvalidCastException.
    ''' </summary>
    Private Sub OpenEmedWorksDialog(sender As Object, e As EventArgs)
        OpenEmedWorksDialog(CType(sender, ButtonItem).Name)
    End Sub

    Private Sub FertozoJelentesSent(sender As Object, e As nedEventArgs)
        ' The report's Id and Refer are queued for sending only while CovidFunctionsEnabled is
        ' set; otherwise the event is ignored.
        If CovidFunctionsEnabled Then EESZTQueueSZRSend(e.Id, e.Refer)
    End Sub

    Private Sub WebRendelConf_Click(sender As Object, e As EventArgs)
        Dim WebRendel As New WebRendelo
        ' The handler is attached only for the life of the modal dialog and detached before
        ' Dispose, so the disposed dialog keeps no reference back to this form.
        AddHandler WebRendel.SelectNewUser, AddressOf WebRendeloAddUser
        WebRendel.ShowDialog()
        RemoveHandler WebRendel.SelectNewUser, AddressOf WebRendeloAddUser
        WebRendel.Dispose()
    End Sub

    Private Sub WebRendeloAddUser(sender As Object, e As EventArgs)
        ' Raised by the WebRendelo dialog itself, so sender is the dialog that must receive the
        ' new user row.
        Dim WebRendel As WebRendelo = CType(sender, WebRendelo)
        Dim PID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If PID > 0 Then
            Dim RecID As Long
            ' The RecordKey of the patient's SzemAdatok record becomes the display name shown in
            ' the web user list.
            Dim NevString As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & PID.ToString & " AND RecordType='SzemAdatok'"))
            Dim NeptunID As String = NucleusApp.GetTAJ(PID)
            ' Spaces are removed so the login name is the bare TAJ, e.g. "123 456 789" becomes
            ' "123456789".
            NeptunID = NeptunID.Replace(" ", "")
            ' Each login gets its own random password, which the operator hands to the patient.
            Dim JelszoBajtok(5) As Byte
            ' Six random bytes give a 12-character hexadecimal password once BitConverter's
            ' hyphens are stripped, e.g. bytes 0A 1B 2C 3D 4E 5F give "0A1B2C3D4E5F".
            Security.Cryptography.RandomNumberGenerator.Create().GetBytes(JelszoBajtok)
            Dim Jelszo As String = BitConverter.ToString(JelszoBajtok).Replace("-", "")
            ' The ID returned for the new WebLogin record is passed to AddNewUser so the dialog's
            ' list entry refers to the stored row.
            RecID = NucleusApp.DBConn.RunSqlAddRecord("WebLogin", 0, NeptunID, PID, PID, Jelszo)
            MsgBox("A webes felhasználó (" & NeptunID & ") jelszava: " & Jelszo, MsgBoxStyle.Information, "Webes rendelő")
            WebRendel.AddNewUser(RecID, NevString, NeptunID)
        End If
    End Sub

    Private Sub FONIX_Click(sender As Object, e As EventArgs)
        Dim LI As New LeletImport()
        LI.ShowDialog()
        LI.Dispose()
    End Sub

    ''' <summary>
    ''' The export needs a patient and a target folder. The doctor's stamp number and name are sent
    ''' joined by "|".
    ''' </summary>
    Private Sub TKEXP_Click(sender As Object, e As EventArgs)
        Dim PID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
        If PID > 0 Then
            FolderBrowserDialog.RootFolder = Environment.SpecialFolder.MyComputer
            FolderBrowserDialog.Description = "Válassza ki az exportált fájl célkönyvtárát:"
            If FolderBrowserDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                If NucleusApplication.ExportTKToFile(PID, FolderBrowserDialog.SelectedPath, OrvosAdatok.PecsetSzam & "|" & OrvosAdatok.Nev) Then
                    ' On a successful export the operator may check the patient out of the
                    ' practice, which edits the Data XML and closes the patient's cards.
                    If MsgBox("Az exportálás sikeres volt. Kilépteti a pacienst a praxisból?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                        Dim xml As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM DATA WHERE ID=" & PID.ToString))
                        ' A patient already carrying KIJELENT_IDO is left untouched so the
                        ' attributes are not written twice. String.Replace inserts the checkout
                        ' date (yyyy.MM.dd), the reason text and the code flag before each "/>" in
                        ' the XML text.
                        If Not xml.Contains("KIJELENT_IDO") Then
                            xml = xml.Replace("/>", "KIJELENT_IDO=""" & Today.ToString("yyyy.MM.dd") & """ KIJELENT_JC=""Átjelentkezés másik szolgálathoz"" _KIJELENT_JC=""1"" />")
                            telroZo.Nucleus.Common.DataModel.Data.Update(PID, xml)
                            ' The cards get a yyyyMMdd close date, and Status is combined with 10
                            ' by bitwise OR so existing bits stay set, e.g. 0 becomes 10 and 1
                            ' becomes 11.
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET DateClose ='" & Today.ToString("yyyyMMdd") & "', Status = Status | 10 WHERE Type Like 'Törzskarton%' AND ROOT=" & PID.ToString)
                        End If
                    End If
                Else
                    MsgBox("Az exportálás nem sikerült!", MsgBoxStyle.Exclamation, "Törzskarton export")
                End If
            End If
        End If
    End Sub

    Private Sub TKIMP_Click(sender As Object, e As EventArgs)
        ' The shared dialog is switched to multiselect only for this import and reset at the end.
        OpenFileDialog.Multiselect = True
        OpenFileDialog.Filter = "Nucleus export|*.exp"
        If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            For Each f As String In OpenFileDialog.FileNames
                ' Each file's name without extension is taken as the TAJ, e.g. "123456789.exp"
                ' gives "123456789". The TAJ table is then checked for an existing owner.
                Dim NeptunID As String = Path.GetFileNameWithoutExtension(f)
                Dim TKID = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" + NeptunID.Replace("'", "''") + "'")
                If TKID IsNot Nothing Then
                    ' When the TAJ already belongs to someone, the file is imported only if that
                    ' record is "Ambuláns" and the operator answers Yes. In that case the TAJ row
                    ' is deleted first so the import can claim it. Because of AndAlso, any other
                    ' existing owner skips the file without a question.
                    If NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & TKID.ToString).ToString = "Ambuláns" AndAlso
                        MsgBox("A " + NeptunID + " TAJ tulajdonosa már ambuláns kartonon szerepel az adatbázisban." & vbNewLine & "Kivánja folytatni a beteg praxisba léptetésével",
                            MsgBoxStyle.YesNo, "Törzskarton import") = MsgBoxResult.Yes Then
                        NucleusApp.DBConn.RunSqlCmd("DELETE FROM TAJ WHERE TAJ='" + NeptunID.Replace("'", "''") + "'")
                    Else
                        Continue For
                    End If
                End If
                ' ImportTKFromFile returns the new patient root. A positive value opens that
                ' patient's main card; anything else reports failure and moves on to the next
                ' file.
                Dim PID As Long = NucleusApplication.ImportTKFromFile(f)
                If PID > 0 Then
                    OpenKarton(GetTorzsKartonIDbyRoot(PID))
                Else
                    MsgBox("Az importálás nem sikerült!", MsgBoxStyle.Exclamation, "Törzskarton import")
                End If
            Next
        End If
        OpenFileDialog.Multiselect = False
    End Sub

    Private Sub DOKIMP_Click(sender As Object, e As EventArgs)
        Dim DOKIMP As New DokImport()
        DOKIMP.ShowDialog()
        DOKIMP.Dispose()
    End Sub

    Private Sub EMAIL_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Using disposes the mail dialog even if ShowDialog throws. The logged-in user's practice
        ' is passed in.
        Using KULDES As New MassEMail(NucleusApp.LoggedInUser.Praxis)
            KULDES.ShowDialog()
        End Using
    End Sub

    Private Sub TAJEXP_Click(sender As Object, e As EventArgs)
        Dim Jel As New Jelentesek(False, "", "", True)
        Jel.ShowDialog()
        Jel.Dispose()
    End Sub

    ''' <summary>
    ''' A pre-release run checks only the pre-release manifest. A normal run checks the GP program,
    ''' then the common libraries against commonBinVersion. Any check that finds an update calls
    ''' JumpOut(MainMenu). The config name is cut at the first dot, e.g. "Nucleus.config" gives
    ''' "Nucleus".
    ''' </summary>
    Private Sub AutUpdateStarter(PreRelease As Boolean)
        If PreRelease Then
            If AutoUpdate.CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.GP.prerelease.xml", "Nucleus GP", My.Application.Info.Version.ToString, Nothing, NucleusApp.AppConfigFile.Split(New Char() {"."c})(0)) Then
                NucleusApplication.JumpOut(MainMenu)
            End If
        Else
            If AutoUpdate.CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.GP.update.xml", "Nucleus GP", My.Application.Info.Version.ToString, Nothing, NucleusApp.AppConfigFile.Split(New Char() {"."c})(0)) Then
                NucleusApplication.JumpOut(MainMenu)
            End If
            If AutoUpdate.CheckForUpdate(My.Resources.WebResources & "Update/Nucleus.GP.update.xml", "Nucleus közös könyvtárak", commonBinVersion, Nothing, Nothing) Then
                NucleusApplication.JumpOut(MainMenu)
            End If
        End If
    End Sub

    Private Sub NucleusNetCallBack(sender As Object, e As EventArgs)
        ' The sender carries a string array. When element 0 is "Hiba" it signals an error whose
        ' text is element 1; any other value shows the plain service alert.
        Dim msg = CType(sender, String())
        If msg(0) = "Hiba" Then
            NucleusApplication.ShowDesktopAlert("A nucleus Net szolgáltatással hiba történt:" & vbNewLine & msg(1), NucleusApplication.AlertImage.Warning, CType(10, eDesktopAlertColor))
        Else
            NucleusApplication.ShowDesktopAlert("Nucleus NET", NucleusApplication.AlertImage.Web, CType(5, eDesktopAlertColor))
        End If
    End Sub

#Region "AppServices"

    Friend Sub ResetOJOTEUserInfo()
        ' The stored OJOTE credentials must reach the TAJ console before the interrupted TAJ check
        ' resumes, or the check would continue with the old login.
        NucleusApp.AppForms.TAJKonzol.ResetUserInfo(OJOTEUser, OJOTEPwd)
        NucleusApp.AppForms.TAJKonzol.ContinueNotFinishedTAJcheck()
    End Sub

    Friend Sub ResetEJELUserInfo()

    End Sub

    Friend Sub SelectDoctor()
        ' Resetelés közreműködő orvosra 
        If NucleusApp.LoggedInUser.UserLevel = 3 Then
            Using VD As New ValasztasDlg
                Dim Orvosok() As String = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM DATA WHERE RecordType='Orvos'").ToArray()
                ' The dialog returns a 1-based index into Orvosok, and 0 or less means no choice.
                ' With no choice RepresentedOrvos is cleared and the menu shows "-".
                Dim v As Integer = VD.ShowDialog("Közreműködő orvos", NucleusApp.GUI.DPIScale, Orvosok)
                Dim orvos As String = "-"
                If v > 0 Then
                    orvos = Orvosok(v - 1)
                    ' Only the first five characters of the doctor's RecordKey are stored, e.g.
                    ' "12345 …" gives "12345". A key shorter than five characters makes Substring
                    ' throw.
                    NucleusApp.LoggedInUser.RepresentedOrvos = orvos.Substring(0, 5)
                Else
                    NucleusApp.LoggedInUser.RepresentedOrvos = ""
                End If
                MainMenu.SetNoverInfo(NucleusApp.LoggedInUser.Nev, orvos)
            End Using
        End If
    End Sub

#End Region

#Region "FormMngCallBack"

    Private Sub CheckForGyrend(ByVal tForm As nedForm)
        Dim PID As Long = tForm.ExtraID
        ' The web prescription question applies only when this form shows the patient's newest
        ' open (Status 0) VizsgalatiLap and Receptek holds rows with Parent -1, the requests that
        ' belong to no sheet yet. DirectCast requires MAX to come back as Long and Count as
        ' Integer.
        Dim aktlap As Object = NucleusApp.DBConn.RunScalarQry("SELECT MAX(RecordID) FROM Kartonok WHERE Root=" & tForm.ExtraID & " AND Type='VizsgalatiLap' AND Status = 0")
        If aktlap IsNot Nothing AndAlso Not IsDBNull(aktlap) AndAlso tForm.RecID = DirectCast(aktlap, Long) AndAlso
            DirectCast(NucleusApp.DBConn.RunScalarQry("SELECT Count(1) FROM Receptek WHERE Root=" & PID.ToString & " AND Parent=-1"), Integer) > 0 Then

            Dim Log As MsgBoxResult = MsgBox("A beteg az internetes felületen keresztül beállította gyógyszerigényét. Kívánja bejelölni a beteg által kért gyógyszereket?" & vbNewLine & "Igen válasz esetén a nyomtatásra kijelölt receptek lecserélésre kerülnek a beteg által jelöltekkel, nem válasz esetén a beteg gyógyszerrendelése törlődik a rendszerből.", MsgBoxStyle.YesNoCancel, "Kérdés")
            ' Yes deletes the unprinted active type A prescriptions attached to sheets, moves the
            ' requested rows under this sheet, and rebuilds the sheet's drug list. No deletes the
            ' requests. Cancel changes nothing, so the question returns the next time the check
            ' runs.
            If Log = MsgBoxResult.Yes Then
                NucleusApp.DBConn.RunSqlCmd("DELETE FROM Receptek WHERE Root=" & PID.ToString & " AND Type='A' AND Status=1 AND Printed is NULL AND Parent>0")
                NucleusApp.DBConn.RunSqlCmd("UPDATE Receptek SET Parent=" & tForm.RecID & " WHERE Root=" & PID.ToString & " AND Parent=-1")
                UpdateAllGyogyszerList(CType(tForm.Content, Kartonok.VizsgalatiLap), tForm.RecID)
            ElseIf Log = MsgBoxResult.No Then
                NucleusApp.DBConn.RunSqlCmd("DELETE FROM Receptek WHERE Root=" & PID.ToString & " AND Parent=-1")
            End If
        End If
    End Sub

    Private Sub UjGyerekTAJ(ByVal tForm As nedForm)
        Dim TAJBox As nedTextInput = CType(tForm.FindPanel("SZEMADAT").GetControl("TAJSZAM", False), nedTextInput)
        ' Changing the TAJ applies only to forms whose root panel is REGISZTER.
        If tForm.RootPanel = "REGISZTER" Then
            Using PD As New PanelDialog("TAJ szám megváltoztatása", "UjGyerekTAJ", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                If PD.ShowDialog() = DialogResult.OK Then
                    ' Beírt TAJ szám ellenőrzés
                    Dim tts As String = PD.GetDialogPanel.GetControlValue("TAJSZAM")
                    ' Only an 11-character entry other than the zero pattern is processed,
                    ' matching the spaced "000 000 000" layout. Any other input closes without a
                    ' message.
                    If tts.Length = 11 And tts <> "000 000 000" Then
                        ' A TAJ already owned by another patient is refused, so two patients never
                        ' share one.
                        If Person.GetID(tts) > 0 Then
                            MsgBox("A megadott TAJ szám már szerepel az adatbázisban, a hozzárendelés nem lehetséges!",, "TAJ változtatás")
                        Else
                            Dim PanID As Long = tForm.FindPanel("REGISZTER").RecordID
                            Dim KartID As Long = tForm.FindPanel("TORZSKARTON").RecordID
                            ' Delete-then-insert leaves exactly one TAJ row for this root. The
                            ' card's DateMod is stamped, and the text box is updated before the
                            ' SZEMADAT panel is saved so the saved panel carries the new number.
                            NucleusApp.DBConn.RunSqlCmd("DELETE FROM TAJ WHERE ROOT=" & PanID)
                            NucleusApp.DBConn.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(" & PanID & ",'" & tts.Replace("'", "''") & "')")
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET DateMod='" & Today.ToString("yyyyMMdd") & "' WHERE RecordID=" & KartID)
                            TAJBox.Text = tts
                            tForm.FindPanel("SZEMADAT").SavePanel()
                        End If
                    End If
                End If
            End Using
        End If
    End Sub

    Private Sub TPAddJV(ByVal tForm As nedForm)
        ' Duplicate runs only after the operator confirms the warning about opening a separate
        ' case under a new log number.
        If NucleusApplication.ShowYesNoQuestion("További jogviszonyok táppénz adatai", "A több munkahelyen is dolgozó betegek esetében a különböző jogviszonyokhoz tartozó keresőképtelenségeket külön-külön kell elbírálni, és külön naplószámon lejelenteni." & "<br/>" &
                                     "Ez a funkció a kijelölt táppénz adataival új naplószámon egy új esetet nyit." & "<br/>" &
                                     "Az eseteket a továbbiakban külön kezelve kell majd lezárni." & "<br/><br/>" &
                                     "Biztos, hogy folytatja?", tForm) Then
            Kartonok.TappenzLap.Duplicate(tForm)
        End If
    End Sub

    Private Sub TPChange(ByVal tForm As nedForm)
        Using PD As New PanelDialog("Táppénz adatok megváltoztatása", "TPChange", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
            Dim NP As nedFormPanel = PD.GetDialogPanel
            Dim C1 As nedTextInput = CType(NP.GetControl("TP_KEZDETE", False), nedTextInput)
            Dim C2 As nedTextInput = CType(tForm.FindPanel("TAPPENZNAPLO").GetControl("TP_DATUM", False), nedTextInput)
            ' The dialog's new start date is prefilled from the sick-pay sheet's current date.
            ' ForceValidateOnLeave makes the entry validate as soon as the field is left.
            C1.Text = C2.Text
            C1.ForceValidateOnLeave = True
            If PD.ShowDialog() = DialogResult.OK Then
                ' naplótárs a táppénzes ablakból
                Dim serie = tForm.GetControlValue("TAPPENZNAPLO", "HET").Substring(0, 4)
                ' új naplósorszám a dialógusból
                Dim TPNaplo = NP.GetControlValue("NAPLOSSZ").Replace("_", "")
                ' müvelet leírása
                Dim OPDesc = "Új dátum: " + NP.GetControlValue("TP_KEZDETE")
                ' TPNOVolt blocks saving when the requested log number is already taken in this
                ' series and practice.
                Dim TPNOVolt = True
                ' The card's practice number selects the series counter. Practice 0 uses an empty
                ' prefix in the counter name.
                Dim Prax As Integer = CInt(NucleusApp.DBConn.RunScalarQry("SELECT Prx FROM Kartonok WHERE RecordID=" & tForm.RecID.ToString))
                ' Naplósorszám formátumra hozása
                TPNaplo = Strings.Right("0000" & TPNaplo, 4)
                ' Ha változott a naplósorszám
                If TPNaplo <> "0000" Then
                    If Kartonok.TappenzLap.IsNaploInUse(TPNaplo, serie, Prax) Then
                        MsgBox("A megadott naplósorszám már használatban van!",, "Táppénznapló változtatás")
                        TPNOVolt = False
                    End If
                    ' Módosítási leírásba, a napló új sorszáma
                    OPDesc += ", új naplósorszám: " + TPNaplo
                End If
                If TPNOVolt Then
                    ' After confirmation the sheet's date and its LowValue move to the new start.
                    ' A new log number is written to the sheet, and the counter named
                    ' prefix+"TP"+series is raised only if it is lower. For example, counter 10
                    ' with new number "0015" becomes 15, while new number "0005" leaves it at 10.
                    If MsgBox("Biztos, hogy megváltoztatja a táppénzes lap adatait? (" & OPDesc & ")", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                        C2.LowValue = Convert.ToDateTime(C1.Text)
                        C2.Text = C1.Text
                        If TPNaplo <> "0000" Then
                            ' táppénznapló új naplósorszámának beírása
                            tForm.SetControlValue("TAPPENZNAPLO", "TPNAPLOSORSZAM", TPNaplo)
                            ' számláló módosítása
                            NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE Series SET Counter={0} WHERE SerieName='{1}TP{2}' AND Counter<{3}",
                                                           TPNaplo, IIf(Prax = 0, "", Prax.ToString), serie, TPNaplo))
                        End If
                    End If
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only one log window exists at a time. An open one is raised even if a different PID is
    ''' passed. Otherwise the window opens for the patient when PID is positive, or unfiltered when
    ''' it is not.
    ''' </summary>
    Friend Sub OpenTPNaplo(ByVal PID As Long)
        If NucleusApp.AppForms.TPNaplo IsNot Nothing Then
            NucleusApp.AppForms.TPNaplo.WindowState = FormWindowState.Normal
            NucleusApp.AppForms.TPNaplo.BringToFront()
        Else
            If PID > 0 Then
                NucleusApp.AppForms.TPNaplo = New TPNaplo(PID)
            Else
                NucleusApp.AppForms.TPNaplo = New TPNaplo
            End If
            AddHandler NucleusApp.AppForms.TPNaplo.FormClosed, AddressOf TPNaploW_Closed
            NucleusApp.AppForms.TPNaplo.Show()
        End If
    End Sub

    Private Sub OpenEletut(ByVal Root As Long)
        ' FormMgr finds forms by type and root, so each patient has at most one life-course
        ' window. Add returns the index used to fetch and show the new form.
        Dim EF As EletutForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Eletut, Root), EletutForm)
        If EF IsNot Nothing Then
            EF.WindowState = FormWindowState.Normal
            EF.BringToFront()
        Else
            Dim CW As Integer = NucleusApp.FormMgr.Add(New EletutForm(NucleusApp.AppForms.TAJKonzol, Root))
            CType(NucleusApp.FormMgr(CW), EletutForm).Show()
        End If
    End Sub

#End Region

#Region "Panel Interfaces"

    Private Sub GondozasLezarasa(ByVal tPanel As nedFormPanel, ByVal LV As System.Windows.Forms.ListView)
        ' The first selected row is required; its subitem 0 holds the Data ID of the patient
        ' record whose XML contains the care list.
        Dim AktSZEM As Long = CLng(LV.SelectedItems(0).SubItems(0).Text)
        Dim DataTbl As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & AktSZEM)
        If DataTbl IsNot Nothing Then
            Dim GondDT As DataTable = GetXMLAllListItems(CStr(DataTbl.Rows(0).Item("XML")), "Gondozások")
            If GondDT IsNot Nothing Then
                Dim AktGond As Integer = -1
                For g As Integer = 0 To GondDT.Rows.Count - 1
                    ' The care entry is matched on start reason, code and the first five
                    ' characters of the BNO column of the selected row, and the first match wins.
                    ' No match leaves AktGond at -1 and no dialog opens.
                    If GondDT.Rows(g).Item("GOND_KEZD_OKA") = LV.SelectedItems(0).SubItems(3).Text And
                       GondDT.Rows(g).Item("GOND_KOD") = LV.SelectedItems(0).SubItems(4).Text And
                       GondDT.Rows(g).Item("BNO") = LV.SelectedItems(0).SubItems(5).Text.Substring(0, 5) Then
                        AktGond = g
                        Exit For
                    End If
                Next
                If AktGond > -1 Then
                    Using GDL As New PanelDialog("Gondozás lezárása", "GondLezar", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
                        Dim DGP As nedFormPanel = GDL.GetDialogPanel
                        ' Existing end date and end reason are prefilled so an already closed
                        ' entry can be edited instead of retyped.
                        If GondDT.Rows(AktGond).Item("GOND_VEGE") <> "" Then DGP.SetControlValue("GOND_VEGE", GondDT.Rows(AktGond).Item("GOND_VEGE"))
                        If GondDT.Rows(AktGond).Item("GOND_VEGE_OKA") <> "" Then DGP.SetControlValue("GOND_VEGE_OKA", GondDT.Rows(AktGond).Item("GOND_VEGE_OKA"))
                        If GDL.ShowDialog() = Windows.Forms.DialogResult.OK Then
                            GondDT.Rows(AktGond).Item("GOND_VEGE") = DGP.GetControlValue("GOND_VEGE")
                            GondDT.Rows(AktGond).Item("GOND_VEGE_OKA") = DGP.GetControlValue("GOND_VEGE_OKA")
                            Dim xml As String = CreateXMLListFromDataTable(GondDT, "Gondozások")
                            ' The whole care list is rebuilt as XML and written back with the
                            ' record's own ID, type, version, key, root and parent. The panel's
                            ' list is then reloaded from the database so it shows the saved state.
                            NucleusApp.DBConn.RunSqlUpdtRecord(CLng(DataTbl.Rows(0).Item("ID")), CStr(DataTbl.Rows(0).Item("RecordType")), CInt(DataTbl.Rows(0).Item("Version")), CStr(DataTbl.Rows(0).Item("RecordKey")), CLng(DataTbl.Rows(0).Item("Root")), CLng(DataTbl.Rows(0).Item("Parent")), xml)
                            Dim PT As nedForm = CType(tPanel.FindForm(), nedForm)
                            tPanel.PopulateListview("_Gondozások", NucleusApplication.CreateGondozasokList(PT.ExtraID), Nothing)
                        End If
                    End Using
                End If
                GondDT.Clear()
                GondDT.Dispose()
            End If
            DataTbl.Clear()
            DataTbl.Dispose()
        End If
    End Sub

#End Region

#Region "Openform"

    Friend Sub OpenTorzsKartonByRoot(ROOTID As Long)
        Dim PID As Long = GetTorzsKartonIDbyRoot(ROOTID)
        If PID > 0 Then OpenKarton(PID)
    End Sub

    ''' <summary>
    ''' Returns the record ID of the patient's main card, either Törzskarton… or
    ''' AmbulansBetegKarton. A root of 0 or less returns 0 without a query, and a query result of
    ''' Nothing also becomes 0 through CLng, so OpenTorzsKartonByRoot then opens nothing.
    ''' </summary>
    Friend Function GetTorzsKartonIDbyRoot(ROOTID As Long) As Long
        Dim RTN As Long
        If ROOTID > 0 Then RTN = CLng(NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Kartonok WHERE ROOT=" & ROOTID & " AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')"))
        Return RTN
    End Function


#End Region

End Class
