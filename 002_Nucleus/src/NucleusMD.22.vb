' Handlers behind the NucleusMD main form's menu and toolbar actions, sharing the NucleusApp
' connection, options and the AppForms single window instances. They register a new patient, open
' a new examination or case from the enabled program options, and open documents picked from a
' resource list. They also drive the TAJ check console, open the help pages and the communications
' window, and run data imports. After its import dialog closes, DATAIMP_Click rewrites stored
' prescription rows from pipe-separated text into nedRecept XML. _CallerID carries over from
' NewPatient into UjBeteg, which may reset it.
Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusMD

    ''' <summary>
    ''' _CallerID is passed as the source; a positive value makes UjBeteg hide the patient search
    ''' window, otherwise UjBeteg resets it to 0.
    ''' </summary>
    Private Sub NewPatient(sender As Object, e As EventArgs)
        UjBeteg(_CallerID)
    End Sub

    ''' <summary>
    ''' Skipped entirely when ACLs are in use. The dates are compared as "yyyy.MM.dd" strings, which
    ''' order like dates because every part is zero-padded. A backup exactly five days old equals
    ''' the cutoff and stays uncoloured; a six-day-old one turns red.
    ''' </summary>
    Friend Sub UpdateBackupInfo()
        If NucleusApp.UseACLs Then Exit Sub
        Dim BackupTime As String = NucleusApp.DBConn.GetConfig("LastBackup")
        Dim colorset As Color
        If (Today.AddDays(-5).ToString("yyyy.MM.dd") > NucleusApp.DBConn.GetConfig("LastBackup")) Then
            colorset = Color.Red
        Else
            colorset = Color.Empty
        End If
        MainMenu.SetLastBackup(BackupTime, colorset)
    End Sub

#Region "UJ_FUNKCIOK"
    ''' <summary>
    ''' Passes sender as both source arguments; DirectCast throws InvalidCastException if e is not
    ''' an oEventArgs.
    ''' </summary>
    Friend Sub F1CallBack(sender As Object, e As EventArgs)
        F1Lists(sender, sender, DirectCast(e, oEventArgs))
    End Sub

    ''' <summary>
    ''' With exactly one program option the choice dialog is skipped and choice 1 is taken.
    ''' Otherwise the dialog shows four entries, blank for options that are disabled. A root of 0
    ''' asks for the patient through the search dialog, and a non-positive result cancels. Each
    ''' branch receives the referral text ebeut; only the cytology case also gets the sender and
    ''' referral data.
    ''' </summary>
    Private Sub UjVizsgalat(root As Long, ebeut As String, bekuldo As String, beutadat As String)
        Dim vessz As Integer
        Dim rid As Long
        If NucleusApp.ProgramOptions.Length = 1 Then
            vessz = 1
        Else
            Using ujvizsgf As New ValasztasDlg()
                vessz = ujvizsgf.ShowDialog("Vizsgálat, ellátás", NucleusApp.GUI.DPIScale,
                                          IIf(NucleusApp.ProgramOptions.Contains("M"), "Új szakorvosi vizsgálat", ""),
                                          IIf(NucleusApp.ProgramOptions.Contains("E"), "Új képalkotó vizsgálat", ""),
                                          IIf(NucleusApp.ProgramOptions.Contains("C"), "Cytológia", ""),
                                          IIf(NucleusApp.ProgramOptions.Contains("T"), "Fizioterápia/gyógytorna", ""))
            End Using
        End If
        If vessz > 0 Then
            ' A non-zero root is used as the patient ID directly, without opening the search
            ' dialog.
            If root <> 0 Then rid = root Else rid = NucleusApp.AppForms.BetegKereso.ShowDlg()
            If rid > 0 Then
                Select Case vessz
                    Case 1
                        UjVizsgalatiLap(rid, ebeut, Nothing)
                    Case 2
                        UjEllatas(rid, "CTMR", ebeut)
                    Case 3
                        Dim EsetForm As nedForm = UjEset(rid, "PATO1", ebeut)
                        ' Sender and referral data are copied only when the case form was actually
                        ' created.
                        If EsetForm IsNot Nothing Then SetCytoBeutData(EsetForm, bekuldo, beutadat)
                    Case 4
                        UjEset(rid, "FIZIO1", ebeut)
                    Case Else
                        'bugger off
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' The form's resource name and version come from the Config row 'UjSajatBeteg'; nothing
    ''' happens if that row is missing or the form fails to launch.
    ''' </summary>
    Private Sub UjBeteg(source As Integer)
        Const fk As String = "REGISZTER"
        Dim ujbet As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT ResourceName,Version FROM Config WHERE Configpar='UjSajatBeteg'")

        If ujbet IsNot Nothing Then
            Dim ujf As nedForm = NucleusApp.LaunchForm(ujbet(0), ujbet(1))
            If ujf IsNot Nothing Then
                ' Today's date is written into the registration and record-card fields before
                ' Initialized is called, so both start prefilled in the same "yyyy.MM.dd" format
                ' used elsewhere.
                ujf.HideControl("BtnPrint", True)
                Dim ujp As nedFormPanel = ujf.FindPanel(fk)
                If ujp IsNot Nothing Then
                    ujp.SetControlValue("BEJELENT_IDO", Today.ToString("yyyy.MM.dd"))
                End If
                ujp = ujf.FindPanel("TORZSKARTON")
                If ujp IsNot Nothing Then
                    ujp.SetControlValue("TORZSKART_KITOLT", Today.ToString("yyyy.MM.dd"))
                End If
                ujf.Initialized()
                ' A positive source means the call came from the patient search window. That
                ' window is hidden together with the new form's INFO panel, and _CallerID is left
                ' as it is.
                If source > 0 Then
                    Dim InfoPanel As nedFormPanel = ujf.FindPanel("INFO")
                    If InfoPanel IsNot Nothing Then InfoPanel.Hide()
                    NucleusApp.AppForms.BetegKereso.Hide()
                Else
                    _CallerID = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' rid starts at 1 so that "Kikero", which skips the patient search, still passes the rid &gt;
    ''' 0 check and is printed with patient ID 1.
    ''' </summary>
    Private Sub UjIrat()
        Dim rid As Long = 1, valasztott As String
        Using ujr As New ResourceList("Iratminták, feljegyzések", "Válasszon az iratminták közül:", Nothing, "nedReport','RTFDoc", 2, "", "Komplex szűrés", "Boríték nyomtatás")
            valasztott = ujr.ShowDlg()
        End Using
        ' "SpecBtn3" and "Boritek" both open envelope printing with -1 as its argument.
        If valasztott = "SpecBtn3" Then
            Using bakdlg As New BoritekNyomt(-1)
                bakdlg.ShowDialog()
            End Using
        ElseIf valasztott = "Boritek" Then
            Dim bakdlg As New BoritekNyomt(-1)
            bakdlg.ShowDialog()
            bakdlg.Dispose()
        ElseIf valasztott = "GyKivIg" Then
            rid = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
            PrintGyKivEng(rid)
        ElseIf valasztott <> "" Then
            If valasztott <> "Kikero" Then rid = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
            If rid > 0 Then
                If valasztott = "BiankoRcpt" Then
                    PrintBiankoRecept(rid)
                ElseIf valasztott = "SpecBtn2" Then
                    UjMgrSzures(rid)
                ElseIf valasztott.StartsWith("rtf_") Then
                    NewRtfDoc(rid, valasztott, 1, False, Nothing)
                Else
                    NewReport(rid, valasztott, 1, False, Nothing)
                End If
            End If
        End If
    End Sub
#End Region
#Region "TAJELL"

    ''' <summary>
    ''' Shows the console only if it has already been created.
    ''' </summary>
    Private Sub TAJCheckStatus_Click(sender As Object, e As EventArgs)
        If NucleusApp.AppForms.TAJKonzol IsNot Nothing Then
            NucleusApp.AppForms.TAJKonzol.Show()
            NucleusApp.AppForms.TAJKonzol.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Runs only while the password menu item is checked. The user ID is built from the doctor's
    ''' stamp number, and the password is read from the config key "OJOTE_" plus that stamp number.
    ''' The TAJELL_OFF state is passed on as the suspend flag.
    ''' </summary>
    Private Sub StartMDTajell()
        If TAJELL_PWD.Checked Then
            NucleusApp.InitTAJCheck(0, $"OBVN-{NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam}USER", NucleusApp.DBConn.GetConfig($"OJOTE_{NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam}"), TAJELL_OFF.Checked, AddressOf TAJCheckConsole.TAJCheckCallBackGY, Nothing)
        End If
    End Sub


    ''' <summary>
    ''' The checked state follows whatever SetOJOTEPwd returns, so StartMDTajell starts the check
    ''' only if a password was accepted.
    ''' </summary>
    Private Sub TAJELL_PWD_Click(sender As Object, e As EventArgs)
        TAJELL_PWD.Checked = TAJCheckConsole.SetOJOTEPwd(True)
        StartMDTajell()
    End Sub

    ''' <summary>
    ''' The toggle is forwarded only when the console exists; the null-conditional call skips it
    ''' otherwise.
    ''' </summary>
    Private Sub TAJELL_OFF_Click(sender As Object, e As EventArgs)
        TAJELL_OFF.Checked = Not TAJELL_OFF.Checked
        NucleusApp.AppForms.TAJKonzol?.SuspendTAJCheck(TAJELL_OFF.Checked)
    End Sub
#End Region
#Region "MenubarCallbacks"
    Private Sub MainMenu_VerzioinfoClicked(ByVal sender As Object, ByVal e As EventArgs)
        Dim verzio As String = My.Application.Info.Version.ToString
        NucleusApp.ShowHelp(True, My.Resources.OnlineDocs & verzio.Replace(".", "-"), "Változások a Nucleus MD programban", verzio, False)
    End Sub

    Private Sub MainMenu_OnLineHelpClicked(ByVal sender As Object, ByVal e As EventArgs)
        NucleusApp.ShowHelp(False, My.Resources.WebResources & "help/toc.html", "Nucleus felhasználói segédlet", "On-line segítség", True)
    End Sub

    Private Sub NucleusNET_Click(sender As Object, e As EventArgs)
        If NucleusApp.AppForms.NetKonzol IsNot Nothing Then
            NucleusApp.AppForms.NetKonzol.Show()
            NucleusApp.AppForms.NetKonzol.BringToFront()
        End If
    End Sub
#End Region
    Private Sub CHGREND_Click()
        RendelesValtas(Nothing)

    End Sub

    ''' <summary>
    ''' The import dialog runs first and its use is logged; the prescription conversion below runs
    ''' after the dialog closes.
    ''' </summary>
    Private Sub DATAIMP_Click()
        Using DataImportDlg As New ExternalConnections.DataImport(OrvosAdatok.PecsetSzam)
            DataImportDlg.ShowDialog()
            CloudLog.SendFunctLog(NucleusApp.FrontEndName, NucleusApp.Ver, "DATAIMP funkció meghívása")
        End Using


        ' Picks prescription rows whose XML column does not start with "<?", sorted by Root so
        ' that consecutive rows of one patient reuse a single Person lookup.
        Dim datarows As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID,Root,RecordKey,XML FROM Data WHERE RecordType='Recept' AND XML Not Like '<?%' ORDER BY Root")
        Dim RootData As Person = Nothing
        Dim datainfo As String()
        Dim longterm As String
        Dim recls As String
        Dim LastRoot As Long = 0
        Dim mennyiseg As Object

        If datarows IsNot Nothing Then
            For Each datarow As DataRow In datarows.Rows
                ' The patient's data is reloaded only when Root changes, which relies on the ORDER
                ' BY Root above.
                If LastRoot <> datarow("Root") Then
                    LastRoot = datarow("Root")
                    RootData = Person.GetPerson(LastRoot, True)
                End If
                Dim tmpRec As New nedRecept(0, LastRoot, 0, Nothing, Nothing, "", "", NucleusApp.PuphaDBDate)

                tmpRec.SetHeader(RootData, "1")
                tmpRec.RCPT_TYPE = "G"
                tmpRec.TTT = datarow("RecordKey")

                datainfo = CStr(datarow("XML")).Split("|"c)

                ' Rows with fewer than 7 fields are left unchanged. The 11-field layout and the
                ' shorter one keep BNO, quantity, dosage and length in different positions.
                If datainfo.Length >= 7 Then
                    If datainfo.Length = 11 Then 'ez papírosnál uti tartam
                        tmpRec.BNO = datainfo(9)
                        ' Only the first word counts, in Arabic or Roman numerals from 2 to 10, so
                        ' "III ..." gives 3 and anything unrecognised gives 1.
                        longterm = datainfo(6).Split(" "c)(0)
                        Select Case longterm
                            Case "2", "II"
                                tmpRec.MENNYISEG = 2
                            Case "3", "III"
                                tmpRec.MENNYISEG = 3
                            Case "4", "IV"
                                tmpRec.MENNYISEG = 4
                            Case "5", "V"
                                tmpRec.MENNYISEG = 5
                            Case "6", "VI"
                                tmpRec.MENNYISEG = 6
                            Case "7", "VII"
                                tmpRec.MENNYISEG = 7
                            Case "8", "VIII"
                                tmpRec.MENNYISEG = 8
                            Case "9", "IX"
                                tmpRec.MENNYISEG = 9
                            Case "10", "X"
                                tmpRec.MENNYISEG = 10
                            Case Else
                                tmpRec.MENNYISEG = 1
                        End Select
                    Else 'nem papiros
                        tmpRec.BNO = datainfo(5)
                        tmpRec.MENNYISEG = datainfo(2)
                    End If
                    ' The name lookup needs TTT, which was set above.
                    tmpRec.GYOGYSZER_NEV = tmpRec.UpdateName(NucleusApp.DBConn.DBClient)

                    If datainfo.Length = 11 Then
                        ' Field 8 codes 1, 2, 5 and 6 map to ALT, 001, 002 and 003; any other code
                        ' becomes 0NT.
                        Select Case datainfo(8)
                            Case "1"
                                tmpRec.JOGCIM = "ALT"
                            Case "2"
                                tmpRec.JOGCIM = "001"
                            Case "5"
                                tmpRec.JOGCIM = "002"
                            Case "6"
                                tmpRec.JOGCIM = "003"
                            Case Else
                                tmpRec.JOGCIM = "0NT"
                        End Select

                        tmpRec.DOZIS = datainfo(5)
                        tmpRec.KISZERELES = datainfo(4)
                        ' CBool throws if field 7 is not a Boolean or numeric string, which aborts
                        ' the remaining rows.
                        tmpRec.HELYETT = CBool(datainfo(7))
                        recls = datainfo(10)
                    Else
                        ' In the short layout "1" means ALT and anything else means 003, and the
                        ' packaging is fixed text.
                        If datainfo(4) = "1" Then tmpRec.JOGCIM = "ALT" Else tmpRec.JOGCIM = "003"
                        tmpRec.DOZIS = datainfo(3)
                        tmpRec.KISZERELES = "Scat. orig."
                        recls = datainfo(6)
                    End If
                    tmpRec.UpdateLatinStr()
                    ' Single quotes in TTT are doubled so the value can be embedded in the SQL
                    ' literal.
                    mennyiseg = NucleusApp.DBConn.RunScalarQry("SELECT ADAG_MENNY FROM GYOGYSZ WHERE OEP_TTT='" + tmpRec.TTT.Replace("'", "''") + "'")
                    If (mennyiseg IsNot Nothing) AndAlso (Not IsDBNull(mennyiseg)) Then
                        Dim mennyis As Integer, lennyi As Integer
                        ' Daily amount = quantity × ADAG_MENNY / recls, computed as Double. For
                        ' example 2 × 30 / 60 gives "1", and 3 × 10 / 4 gives "7.5". It is skipped
                        ' when either text is not an integer.
                        If Integer.TryParse(tmpRec.MENNYISEG, mennyis) AndAlso Integer.TryParse(recls, lennyi) Then
                            tmpRec.NAPI_MENNY = CStr(mennyis * DirectCast(mennyiseg, Integer) / lennyi)
                        End If
                    End If
                    ' Overwrites the same Data row, matched by its ID column, with the XML built
                    ' from the filled-in nedRecept.
                    DataModel.Data.Update(datarow.Item(0), tmpRec.CreateXML)
                End If
            Next
            datarows.Clear()
            datarows.Dispose()
        End If
    End Sub

    Private Sub SZURIMP_Click()
        Using DataImportDlg As New ExternalConnections.SzuresImport
            DataImportDlg.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Keeps a single communications window: an existing one is restored and raised, otherwise a
    ''' new one is created with its FormClosed handler attached.
    ''' </summary>
    Private Sub NucleusKomm_Click()
        If NucleusApp.AppForms.NucleusKomm IsNot Nothing Then
            NucleusApp.AppForms.NucleusKomm.WindowState = FormWindowState.Normal
            NucleusApp.AppForms.NucleusKomm.BringToFront()
        Else
            NucleusApp.AppForms.NucleusKomm = New NucleusComm
            AddHandler NucleusApp.AppForms.NucleusKomm.FormClosed, AddressOf NucleusCommW_Closed
            NucleusApp.AppForms.NucleusKomm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while communication is disabled.
    ''' </summary>
    Private Sub Commbutton_ButtonClick()
        If CommEnabled Then NucleusKomm_Click()
    End Sub

End Class
