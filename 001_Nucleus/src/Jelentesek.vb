' Builds a practice's periodic report files as fixed-width text: the outpatient log (AMB),
' registration changes (BK), EU-card care (EU), monthly patient traffic (B300) or its on-call
' variant (USZ), and the weekly sick-pay report (TP). StartJelentesek resets the shared state and
' calls NextJelentes, which starts a new BackgroundWorker for the first checked report whose Done
' flag is still False. WorkerCompleted then shows that report's summary preview and calls
' NextJelentes again, until no report is left. Each report handler calls a builder that returns a
' DataSet with the error list HIBAJEGYZÉK as its first table, and it calls WriteFile only when
' that list is empty. The handlers pass their results to WorkerCompleted through the fields
' PrintReport, ReportTitle, RTF, RTABLE, HasErrors and Files. When the form is opened with
' optfunction, OK runs only RunevdaVelTAJ, outside the chain.
Imports System.IO
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.XmlFunctions
Imports telroZo.CRIFunctions

Public Class Jelentesek

    ''' <summary>
    ''' Taken once from the static NucleusApplication.NucleusApp. Every builder reaches the provider
    ''' data, the database connection and the logged-in practice through it.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    Private ReadOnly ReportForm As telroZo.Common.nedReports.nedReportForm
    ''' <summary>
    ''' Each successful WriteFile call appends its path here. When the chain ends with WithEjel set,
    ''' NextJelentes passes this list to OpenEjelentesForm.
    ''' </summary>
    Private ReadOnly Files As New List(Of String)
    ''' <summary>
    ''' Holds the provider registration number after the constructor's "34" rewrite. The AMB, BK,
    ''' B300 and EU headers and the EU file name read this field. USZ and RunUSZJEL read
    ''' NucleusApp.SzolgaltatoAdatok directly, so they see the value before the rewrite.
    ''' </summary>
    Private ReadOnly NyilvTartSzam As String
    ''' <summary>
    ''' Holds the provider identifier after the same "34" rewrite. The A0, B0, N3 and U0 file names
    ''' read this field. The K0 file name in RunTPJEL and the USZ header take the unmodified value
    ''' from NucleusApp.SzolgaltatoAdatok.
    ''' </summary>
    Private ReadOnly Azonosito As String
    ''' <summary>
    ''' Set only in the constructor, from ugy. It makes NextJelentes run RunUSZJEL instead of
    ''' RunB300JEL for the B300JEL box. It also chooses which settings object supplies the doctor
    ''' data and the eJelentés credentials.
    ''' </summary>
    Private ReadOnly UGYELET As Boolean = False
    Private ReadOnly EJELUser As String
    Private ReadOnly EJELPwd As String

    ''' <summary>
    ''' Collects failures across the whole chain. Any report handler and WriteFile may set it, and
    ''' only StartJelentesek clears it. NextJelentes asks the user before opening eJelentés when it
    ''' is True.
    ''' </summary>
    Private HasErrors As Boolean

    ''' <summary>
    ''' True only when the chain was started from B_EJEL. OK_Button_Click sets it to False, so a
    ''' chain started with OK never opens the eJelentés form at the end.
    ''' </summary>
    Private WithEjel As Boolean
    ''' <summary>
    ''' The doctor's name and stamp number. StartJelentesek copies them, or RunevdaVelTAJ in the
    ''' optional mode. They are used in the signature line of the preview, the BK header doctor
    ''' field and the TP_FEJ header.
    ''' </summary>
    Private OrvosNev As String
    Private OrvosPecset As String
    ''' <summary>
    ''' Replaced by a new instance for each report. The builders call its ReportProgress method
    ''' directly, so they may only run inside the DoWork handler of this current worker.
    ''' </summary>
    Private BGWorker As BackgroundWorker

    ''' <summary>
    ''' Per-report completion flags, read by NextJelentes. Each report handler sets its own flag as
    ''' its last step, whatever the outcome, so a failed report is not retried and the chain moves
    ''' on. RunUSZJEL sets B300JELDone, because it runs in place of RunB300JEL.
    ''' </summary>
    Private TPJELDone As Boolean
    Private BKJELDone As Boolean
    Private AMBJELDone As Boolean
    Private EUJELDone As Boolean
    Private B300JELDone As Boolean

    ''' <summary>
    ''' Passes results from a report handler, which runs on the worker, to WorkerCompleted. When
    ''' PrintReport is True, WorkerCompleted loads the title, the RTF header text and the optional
    ''' RTABLE table into a preview document.
    ''' </summary>
    Private ReportTitle As String
    Private RTF As String
    Private RTABLE As String
    Private PrintReport As Boolean
    ''' <summary>
    ''' ugy selects on-call mode. user and pwd are the eJelentés credentials later passed to
    ''' OpenEjelentesForm. optfunction switches the dialog into the single TAJ-list mode.
    ''' </summary>
    Public Sub New(ugy As Boolean, user As String, pwd As String, optfunction As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Azonosito = NucleusApp.SzolgaltatoAdatok.Azonosito
        ' An identifier starting with "34" gets the prefix "01" and is cut to nine characters:
        ' "341234567" becomes "01" + "1234567" = "011234567". Substring(2, 7) requires at least
        ' nine characters.
        If Azonosito.StartsWith("34") Then
            Azonosito = "01" + Azonosito.Substring(2, 7)
        End If
        NyilvTartSzam = NucleusApp.SzolgaltatoAdatok.NyilvTartSzam
        ' Same rewrite as for Azonosito, so the registration number in headers and in the EU file
        ' name also starts with "01".
        If NyilvTartSzam.StartsWith("34") Then
            NyilvTartSzam = "01" + NyilvTartSzam.Substring(2, 7)
        End If

        EJELUser = user
        EJELPwd = pwd

        ' In on-call mode the sick-pay, registration and outpatient boxes are disabled. B300JEL
        ' gets a new label, and NextJelentes runs RunUSZJEL for it.
        If ugy Then
            B300JEL.Text = "Ügyeleti betegforgalmi jelentés"
            TPJEL.Enabled = False
            BKJEL.Enabled = False
            AMBJEL.Enabled = False
            UGYELET = True
        End If

        ' OptionalLabel.Visible also acts as the mode flag that OK_Button_Click and
        ' WorkerCompleted test. It must therefore stay hidden in normal mode, or the chain would
        ' stop after its first report.
        If optfunction Then
            OptionalLabel.Visible = True
            OptionalLabel2.Visible = True
            TAJLIST_DT.Visible = True
            CB_TTAJ.Visible = True
            P_Jelentesek.Enabled = False
            B_EJEL.Visible = False
        End If

    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click

        ' The sick-pay checklist (TP_ELL) writes no file, so it is the only case in which the
        ' output folder may be empty.
        If TP_ELL.Checked = False AndAlso KimenetiFolder.Text = "" Then
            MsgBox("Állítsa be a jelentések kimeneti könyvtárát!", MsgBoxStyle.Information, "Jelentések")
            Return
        End If

        ' Optional mode runs RunevdaVelTAJ on its own worker. No Done flag is involved, and
        ' WorkerCompleted only re-enables the form afterwards.
        If OptionalLabel.Visible Then

            ProgressLabel.Visible = True
            JelentesProgress.Value = 0
            JelentesProgress.Visible = True
            ' The form stays disabled until WorkerCompleted runs, so a second worker cannot be
            ' started meanwhile.
            Enabled = False

            ProgressLabel.Text = "evdaVel/teljes TAJ lista készítése..."

            ' Any earlier worker is disposed before a new one gets the handlers, so exactly one
            ' DoWork handler is attached to the worker that runs.
            If Not BGWorker Is Nothing Then BGWorker.Dispose()
            BGWorker = New BackgroundWorker With {.WorkerReportsProgress = True}

            AddHandler BGWorker.RunWorkerCompleted, AddressOf WorkerCompleted
            AddHandler BGWorker.ProgressChanged, AddressOf ReportProgress
            AddHandler BGWorker.DoWork, AddressOf RunevdaVelTAJ
            BGWorker.RunWorkerAsync()

        Else

            ' The chain would otherwise reach its final branch at once and close the dialog with
            ' nothing done, so at least one report type must be checked.
            If BKJEL.Checked = False And B300JEL.Checked = False And TPJEL.Checked = False And EUJEL.Checked = False And AMBJEL.Checked = False Then
                MsgBox("Nem választotta ki egyik jelentéstípust sem!", MsgBoxStyle.Information, "Jelentések")
                Return
            End If

            WithEjel = False
            StartJelentesek()

        End If

    End Sub

    ''' <summary>
    ''' Closes the dialog with Cancel without producing anything. Files already written by an
    ''' earlier chain stay on disk.
    ''' </summary>
    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Call Close()
    End Sub

    ''' <summary>
    ''' Starts a chain. The doctor data comes from the settings that UGYELET selects. All five Done
    ''' flags and HasErrors are cleared so that a second run from the same dialog starts again from
    ''' the first report.
    ''' </summary>
    Private Sub StartJelentesek()
        If UGYELET Then
            OrvosNev = Program.UGY.OrvosAdatok.Nev
            OrvosPecset = Program.UGY.OrvosAdatok.PecsetSzam
        Else
            OrvosNev = Program.GP.OrvosAdatok.Nev
            OrvosPecset = Program.GP.OrvosAdatok.PecsetSzam
        End If

        TPJELDone = False
        BKJELDone = False
        AMBJELDone = False
        EUJELDone = False
        B300JELDone = False

        HasErrors = False

        ProgressLabel.Text = "Jelentések készítése..."
        ProgressLabel.Visible = True
        JelentesProgress.Value = 0
        JelentesProgress.Visible = True
        ' Disabled until the last report finishes or a worker fails. Either NextJelentes or
        ' WorkerCompleted re-enables the form.
        Enabled = False

        NextJelentes()

    End Sub

    ''' <summary>
    ''' Starts the next report, or finishes the chain. The order is fixed: AMB, BK, EU, B300 (or USZ
    ''' in on-call mode), then TP. For example, with BK and TP checked, the first call runs
    ''' RunBKJEL, the call after it completes runs RunTPJEL, and the third call reaches the final
    ''' Else.
    ''' </summary>
    Private Sub NextJelentes()
        ' AddHandler adds to the handlers already attached, so each report gets a new worker that
        ' carries only its own DoWork handler.
        If Not BGWorker Is Nothing Then BGWorker.Dispose()
        BGWorker = New BackgroundWorker With {.WorkerReportsProgress = True}

        AddHandler BGWorker.RunWorkerCompleted, AddressOf WorkerCompleted
        AddHandler BGWorker.ProgressChanged, AddressOf ReportProgress

        If AMBJEL.Checked = True AndAlso Not AMBJELDone Then
            ProgressLabel.Text = "Ambuláns jelentés készítése..."
            AddHandler BGWorker.DoWork, AddressOf RunAMBJEL
            BGWorker.RunWorkerAsync()
        ElseIf BKJEL.Checked = True AndAlso Not BKJELDone Then
            ProgressLabel.Text = "Be- és kilépettek jelentés készítése..."
            AddHandler BGWorker.DoWork, AddressOf RunBKJEL
            BGWorker.RunWorkerAsync()
        ElseIf EUJEL.Checked = True AndAlso Not EUJELDone Then
            ProgressLabel.Text = "EU jelentés készítése..."
            AddHandler BGWorker.DoWork, AddressOf RunEUJEL
            BGWorker.RunWorkerAsync()
        ElseIf B300JEL.Checked = True AndAlso Not B300JELDone Then
            ' The same checkbox and the same Done flag serve both variants. UGYELET alone decides
            ' which builder runs.
            If UGYELET Then
                ProgressLabel.Text = "Havi ügyeleti jelentés készítése..."
                AddHandler BGWorker.DoWork, AddressOf RunUSZJEL
                BGWorker.RunWorkerAsync()
            Else
                ProgressLabel.Text = "B300 jelentés készítése..."
                AddHandler BGWorker.DoWork, AddressOf RunB300JEL
                BGWorker.RunWorkerAsync()
            End If
        ElseIf TPJEL.Checked = True AndAlso Not TPJELDone Then
            ProgressLabel.Text = "Táppénzes jelentés készítése..."
            AddHandler BGWorker.DoWork, AddressOf RunTPJEL
            BGWorker.RunWorkerAsync()
        Else
            ProgressLabel.Visible = False
            JelentesProgress.Value = 0
            Enabled = True
            If WithEjel Then
                ' After errors the user decides whether to open eJelentés. Answering No only
                ' clears WithEjel; the dialog closes either way.
                If HasErrors Then
                    If MsgBox("A jelentések készítése közben hibák léptek fel! Folytatja az eJelentést?", MsgBoxStyle.YesNo, "Jelentések") = MsgBoxResult.Yes Then
                        NucleusApp.OpenEjelentesForm(Files, EJELUser, EJELPwd)
                    Else
                        WithEjel = False
                    End If
                Else
                    NucleusApp.OpenEjelentesForm(Files, EJELUser, EJELPwd)
                End If
            End If
            BGWorker.Dispose()
            ' The dialog closes with OK even when some reports failed, because each failure was
            ' already reported in a message box.
            DialogResult = System.Windows.Forms.DialogResult.OK
            Call Close()
        End If

    End Sub

    ''' <summary>
    ''' Called after each worker finishes. If a report handler throws, the exception arrives in
    ''' e.Error and the chain stops: that handler never set its Done flag, NextJelentes is not
    ''' called, and only the form is re-enabled.
    ''' </summary>
    Private Sub WorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        If Not e.Error Is Nothing Then
            NucleusApplication.ShowError("Jelentés hiba", "Nem várt hiba történt a jelentések generálása közben." + BR() + "A jelentéskészítés nem folytatható!", Me)
            Enabled = True
            Exit Sub
        End If

        ' A report handler that produced a summary sets PrintReport. The preview window is created
        ' here in the completion handler and not inside DoWork.
        If PrintReport Then
            Dim ReportDocument As New telroZo.Nucleus.Common.RTFDocument(NucleusApp.GUI.DPIScale, False, False, NucleusApp.ExtCallBackHandler)
            ReportDocument.LoadContent(ReportTitle, RTF, RTABLE)
            ReportDocument.Show()
            ReportDocument.HideSaveButton = True
            ReportDocument.HideMenu = True
            ' Appends the signature block: the provider's settlement, today's date as yyyy.MM.dd,
            ' a dotted line, and the doctor's name with the stamp number in parentheses.
            ReportDocument.AddText(vbCrLf + vbCrLf + NucleusApp.SzolgaltatoAdatok.Telepules + ", " + Date.Today.ToString("yyyy.MM.dd") + vbCrLf + vbTab + vbTab + ". . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . ." + vbCrLf + vbTab + vbTab + vbTab + OrvosNev + " (" & OrvosPecset & ")", "Microsoft Sans Serif", 10)
            Application.DoEvents()
            ' In file mode the preview goes behind this dialog so the progress of the remaining
            ' chain stays visible. In checklist mode the preview is the only result, so it stays
            ' in front.
            If Not TP_ELL.Checked Then
                ReportDocument.SendToBack()
                Me.BringToFront()
            End If
            ' Cleared so that the next report opens a preview only if it sets the flag itself.
            PrintReport = False
        End If

        ' Optional mode has no chain to continue, so the form is simply made usable again.
        If Not OptionalLabel.Visible Then
            NextJelentes()
        Else
            Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' The builders compute 100 * rowsDone / rowCount before counting the current row. Four rows
    ''' therefore show 0, 25, 50 and 75. The bar reaches 100 only when RunevdaVelTAJ reports it
    ''' explicitly.
    ''' </summary>
    Private Sub ReportProgress(sender As Object, e As ProgressChangedEventArgs)
        JelentesProgress.Value = e.ProgressPercentage
        JelentesProgress.Refresh()

    End Sub

    ''' <summary>
    ''' Worker handler for the outpatient log. It builds the data with AMB for the year and month in
    ''' AMBEV and AMBHO. If AMB lists no problem, it writes an A0 file and prepares the summary
    ''' preview.
    ''' </summary>
    Private Sub RunAMBJEL(sender As Object, e As DoWorkEventArgs)
        Dim DS As System.Data.DataSet

        Cursor.Current = Cursors.WaitCursor
        ' AMB splits the period as yyyyMM, so AMBHO must already hold two digits. HO_OnLeave takes
        ' care of that.
        DS = AMB(AMBEV.Text + AMBHO.Text, NucleusApp.SzolgaltatoAdatok.Irszam)
        Cursor.Current = Cursors.Arrow
        If DS Is Nothing Then
            MsgBox("Hiba az ambuláns napló jelentés készítésekor!", MsgBoxStyle.Critical, "Jelentések")
            HasErrors = True
        Else
            ' Any listed problem blocks the file. The loop appends a message, counts it, and stops
            ' once the count passes 25, so at most 26 messages are shown.
            If DS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then
                Dim Errors As New StringBuilder
                Dim HibaDb As Integer = 0
                For Each row As System.Data.DataRow In DS.Tables("HIBAJEGYZÉK").Rows
                    Errors.Append(vbCrLf)
                    Errors.Append(row.ItemArray(0))
                    HibaDb += 1
                    If HibaDb > 25 Then Exit For
                Next row
                MsgBox("Az ambuláns napló jelentés készítésekor a következő problémák léptek fel:" + vbCrLf + Errors.ToString, MsgBoxStyle.Critical, "Jelentések")
                Errors.Remove(0, Errors.Length)
                HasErrors = True
                PrintReport = False
            Else
                ' The name is "A0", the first two characters and characters 6 to 9 of Azonosito, a
                ' dot, the last digit of the year and the month. For example, "011234567", a year
                ' ending in 5 and month 03 give "A0014567.503".
                Dim FileName As String = "A0" + Azonosito.Substring(0, 2) + Azonosito.Substring(5, 4) + "." + Strings.Right(AMBEV.Text, 1) + AMBHO.Text
                ' True: every record line starts with its padded table name, so the header line
                ' and the detail lines can be told apart.
                If WriteFile(KimenetiFolder.Text + "\" + FileName, DS, True) Then
                    MsgBox("Az ambuláns napló jelentés elkészült.", MsgBoxStyle.Information, "Jelentések")
                    PrintReport = True
                    RTABLE = Nothing
                    ReportTitle = "Ambuláns napló havijelentés"
                    ' The header row read here exists because AMB adds it whenever at least one
                    ' record was written. With no records AMB adds an error instead, and the code
                    ' never reaches this branch.
                    RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                    "\viewkind4\uc1\pard\lang1038\f0\fs20 " & vbCrLf &
                    "A vonatkozó időszak kezdő dátuma: \b " & DS.Tables("A_100F  ").Rows(0)("VON_IDOK").ToString & "\b0\line " & vbCrLf &
                    "A vonatkozó időszak záró dátuma: \b " & DS.Tables("A_100F  ").Rows(0)("VON_IDOV").ToString & "\b0\line\line " & vbCrLf &
                    "A háziorvosi szolgálat működtetője: \b " + NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApp.SzolgaltatoAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvosi szolgálat nyilvántartási száma: \b " + NyilvTartSzam & "\b0\line " & vbCrLf &
                    "A háziorvos neve: \b " & Program.GP.OrvosAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvos országos nyilvántartási száma: \b " & Program.GP.OrvosAdatok.PecsetSzam & "\b0\line\line " & vbCrLf &
                    "Az adatállomány neve: \b " & FileName & "\b0\line " & vbCrLf &
                    "Összes rekordszám a fejrekordon kívül: \b " & DS.Tables("A_100F  ").Rows(0)("REKSZAM").ToString & "\b0\par " & vbCrLf & "}" & vbCrLf
                End If
            End If
            ' The DataSet is released on both paths. Only the file and the RTF text outlive the
            ' handler.
            DS.Clear()
            DS.Dispose()
        End If
        ' Set after errors too, so NextJelentes continues with the next report.
        AMBJELDone = True

    End Sub

    ''' <summary>
    ''' Worker handler for the registration-change report. BK is called in change mode (fulltajlist
    ''' False), which also sets status bits on the cards it reads when it finds no problem.
    ''' </summary>
    Private Sub RunBKJEL(sender As Object, e As DoWorkEventArgs)
        Dim DS As System.Data.DataSet

        Cursor.Current = Cursors.WaitCursor
        DS = BK(BKEV.Text + BKHO.Text, False)
        Cursor.Current = Cursors.Arrow
        If DS Is Nothing Then
            MsgBox("Hiba a be- és kijelentkezettek jelentésének készítésekor!", MsgBoxStyle.Critical, "Jelentések")
            HasErrors = True
        Else
            ' Same 26-message limit as in RunAMBJEL. In this case BK has written no header row and
            ' changed no card status.
            If DS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then
                Dim Errors As New StringBuilder
                Dim HibaDb As Integer = 0
                For Each row As System.Data.DataRow In DS.Tables("HIBAJEGYZÉK").Rows
                    Errors.Append(vbCrLf)
                    Errors.Append(row.ItemArray(0))
                    HibaDb += 1
                    If HibaDb > 25 Then Exit For
                Next row
                MsgBox("A be- és kijelentkezettek jelentésének készítésekor a következő problémák léptek fel:" + vbCrLf + Errors.ToString, MsgBoxStyle.Critical, "Jelentések")
                Errors.Remove(0, Errors.Length)
                HasErrors = True
                PrintReport = False
            Else
                ' Same scheme as the A0 name, with the prefix "B0". RunevdaVelTAJ builds the same
                ' name for the previous month, so the two outputs share one path.
                Dim FileName As String = "B0" + Azonosito.Substring(0, 2) + Azonosito.Substring(5, 4) + "." + Strings.Right(BKEV.Text, 1) + BKHO.Text
                ' In change mode BK adds its BK_100F2 row whenever the error list is empty, so row
                ' 0 exists in this branch.
                Dim row As System.Data.DataRow = DS.Tables("BK_100F2").Rows.Item(0)
                If WriteFile(KimenetiFolder.Text + "\" + FileName, DS, True) Then
                    MsgBox("A be- és kijelentkezettek jelentése elkészült.", MsgBoxStyle.Information, "Jelentések")
                    PrintReport = True
                    RTABLE = Nothing
                    ReportTitle = "Be- és kijelentkezett biztosítottak havijelentése"
                    ' The summary takes its counts from the header row. OSSZREK is the number of
                    ' detail lines written. BEERK, KIJEL and BEMOD hold BK's BEBN, KIBN and BEMOD
                    ' counters.
                    RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                    "\viewkind4\uc1\pard\lang1038\f0\fs20 " & vbCrLf &
                    "A vonatkozási időszak záródátuma: \b " & row("VON_IDOK").ToString & "\b0\line\line " & vbCrLf &
                    "A háziorvosi szolgálat működtetője: \b " + NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApp.SzolgaltatoAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvosi szolgálat nyilvántartási száma: \b " + NyilvTartSzam & "\b0\line " & vbCrLf &
                    "A háziorvos neve: \b " + Program.GP.OrvosAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvos országos nyilvántartási száma: \b " + Program.GP.OrvosAdatok.PecsetSzam & "\b0\line " & vbCrLf &
                    "A helyettesítő orvos országos nyilvántartási száma: \b " + row("HORV_AZON").ToString & "\b0\line " & vbCrLf &
                    "A helyettesítés kezdete: \b " + row("H_KEZD").ToString & "\b0\line\line " & vbCrLf &
                    "Az adatállomány neve: \b " & FileName & "\b0\line " & vbCrLf &
                    "Összes rekordszám a fejrekordon kívül: \b " + row("OSSZREK").ToString + "\b0\line\line " & vbCrLf &
                    "Bejelentkezettek száma a záródátumon: \b " + row("PSZAM").ToString + "\b0\line " & vbCrLf &
                    "Vonatkozási időszakban bejelentett páciensek száma: \b " + row("BEERK").ToString + "\b0\line " & vbCrLf &
                    "Vonatkozási időszakban kijelentett páciensek száma: \b " + row("KIJEL").ToString + "\b0\line " & vbCrLf &
                    "Korábban bejelentett páciensek törzsadat változásai: \b " + row("BEMOD").ToString + "\b0\par " & vbCrLf & "}" & vbCrLf
                End If
            End If
            DS.Clear()
            DS.Dispose()
        End If
        BKJELDone = True

    End Sub

    ''' <summary>
    ''' Worker handler for the EU-card report built by EU. The file has no table-name prefixes, and
    ''' a result with no rows is treated as a problem as well.
    ''' </summary>
    Private Sub RunEUJEL(sender As Object, e As DoWorkEventArgs)
        Dim DS As System.Data.DataSet

        Cursor.Current = Cursors.WaitCursor
        DS = EU(EUEV.Text + EUHO.Text)
        Cursor.Current = Cursors.Arrow
        If DS Is Nothing Then
            MsgBox("Hiba az elszámoláson alapuló ellátások (EU kártyás) jelentésének készítésekor!", MsgBoxStyle.Critical, "Jelentések")
            HasErrors = True
        Else
            If DS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then
                Dim Errors As New StringBuilder
                Dim HibaDb As Integer = 0
                For Each row As System.Data.DataRow In DS.Tables("HIBAJEGYZÉK").Rows
                    Errors.Append(vbCrLf)
                    Errors.Append(row.ItemArray(0))
                    HibaDb += 1
                    If HibaDb > 25 Then Exit For
                Next row
                MsgBox("Az elszámoláson alapuló ellátások (EU kártyás) jelentésének készítésekor a következő problémák léptek fel:" + vbCrLf + Errors.ToString, MsgBoxStyle.Critical, "Jelentések")
                Errors.Remove(0, Errors.Length)
                HasErrors = True
                PrintReport = False
            ElseIf DS.Tables("EU").Rows.Count = 0 Then
                MsgBox("Az elszámoláson alapuló ellátások (EU kártyás) jelentés nem tartalmaz egyetlen rekordot sem.", MsgBoxStyle.Information, "Jelentések")
                HasErrors = True
                PrintReport = False
            Else
                ' The name uses only characters 6 to 9 of NyilvTartSzam and no period. Each run
                ' therefore writes the same file name, and WriteFile replaces the earlier file.
                Dim FileName As String = "TET" + NyilvTartSzam.Substring(5, 4) + ".INT"
                ' False: EU lines carry no table name, because EU builds a single data table and
                ' no header table.
                If WriteFile(KimenetiFolder.Text + "\" + FileName, DS, False) Then
                    MsgBox("Az elszámoláson alapuló ellátások (EU kártyás) jelentése elkészült.", MsgBoxStyle.Information, "Jelentések")
                    PrintReport = True
                    RTABLE = Nothing
                    ReportTitle = "Elszámoláson alapuló (EU kártyás) ellátások havijelentése"
                    ' The record count is the row count of the EU table, since EU adds no header
                    ' row that could hold one.
                    RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                    "\viewkind4\uc1\pard\lang1038\f0\fs20 " & vbCrLf &
                    "A vonatkozó időszak: \b " & EUEV.Text & "." & EUHO.Text & "\b0\line\line " & vbCrLf &
                    "A háziorvosi szolgálat működtetője: \b " + NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApp.SzolgaltatoAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvosi szolgálat nyilvántartási száma: \b " + NyilvTartSzam & "\b0\line " & vbCrLf &
                    "Ellátási forma kódja: \b 63 \b0\par" & vbCrLf &
                    "A háziorvos neve: \b " & Program.GP.OrvosAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvos országos nyilvántartási száma: \b " & Program.GP.OrvosAdatok.PecsetSzam & "\b0\line\line " & vbCrLf &
                    "Az adatállomány neve: \b " & FileName & "\b0\line " & vbCrLf &
                    "Összes rekordszám a fejrekordon kívül: \b " & DS.Tables("EU").Rows.Count.ToString & "\b0\par " & vbCrLf & "}" & vbCrLf
                End If
            End If
            DS.Clear()
            DS.Dispose()
        End If
        EUJELDone = True

    End Sub

    ''' <summary>
    ''' Worker handler for the monthly patient-traffic report. Only the From year and month count:
    ''' the To fields are overwritten with the same month and its last day before B300 runs.
    ''' </summary>
    Private Sub RunB300JEL(sender As Object, e As DoWorkEventArgs)
        Dim DS As System.Data.DataSet
        Dim DB As Integer

        B300IGEV.Text = B300TOLEV.Text
        B300IGHO.Text = B300TOLHO.Text
        ' DaysInMonth gives the last day, for example 30 for month 04. The period passed to B300
        ' is then yyyyMM01 to yyyyMM30.
        B300IGNAP.Text = System.DateTime.DaysInMonth(CInt(B300IGEV.Text), CInt(B300IGHO.Text)).ToString

        Cursor.Current = Cursors.WaitCursor
        ' The third argument, "3", ends up in the JEL_TIPUS column of the header.
        DS = B300(B300TOLEV.Text + B300TOLHO.Text + "01", B300IGEV.Text + B300IGHO.Text + B300IGNAP.Text, "3")
        Cursor.Current = Cursors.Arrow
        If DS Is Nothing Then
            MsgBox("Hiba a B300-as jelentés készítésekor!", MsgBoxStyle.Critical, "Jelentések")
            HasErrors = True
        Else
            If DS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then
                Dim Errors As New StringBuilder
                ' Problems are shown sorted by text through the default view. The loop appends a
                ' message before it tests DB > 31, so indices 0 to 32 are shown: at most 33
                ' messages.
                DS.Tables("HIBAJEGYZÉK").DefaultView.Sort = "[HIBA] Asc"
                For DB = 0 To DS.Tables("HIBAJEGYZÉK").DefaultView.Count - 1
                    Errors.Append(vbCrLf)
                    Errors.Append(DS.Tables("HIBAJEGYZÉK").DefaultView.Item(DB).Item("HIBA"))
                    If DB > 31 Then Exit For
                Next DB
                MsgBox("A B300-as jelentés készítésekor a következő problémák léptek fel:" + vbCrLf + Errors.ToString, MsgBoxStyle.Critical, "Jelentések")
                Errors.Remove(0, Errors.Length)
                HasErrors = True
                PrintReport = False
            Else
                ' Prefix "N3", otherwise the same scheme as the A0 name.
                Dim FileName As String = "N3" + Azonosito.Substring(0, 2) + Azonosito.Substring(5, 4) + "." + Strings.Right(B300TOLEV.Text, 1) + B300TOLHO.Text
                If WriteFile(KimenetiFolder.Text + "\" + FileName, DS, True) Then
                    MsgBox("A B300-as jelentés elkészült.", MsgBoxStyle.Information, "Jelentések")
                    PrintReport = True
                    RTABLE = Nothing
                    ReportTitle = "Betegforgalmi jelentés"
                    ' The header row exists because B300 adds it whenever Rekszam is not zero, and
                    ' a zero count puts an error in the list, which keeps the code out of this
                    ' branch.
                    RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                    "\viewkind4\uc1\pard\lang1038\f0\fs20 " & vbCrLf &
                    "A vonatkozó időszak kezdő dátuma: \b " + DS.Tables("B_300F  ").Rows(0)("VON_IDOK").ToString & "\b0\line " & vbCrLf &
                    "A vonatkozó időszak záró dátuma: \b " + DS.Tables("B_300F  ").Rows(0)("VON_IDOV").ToString & "\b0\line\line " & vbCrLf &
                    "A háziorvosi szolgálat működtetője: \b " + NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApp.SzolgaltatoAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvosi szolgálat nyilvántartási száma: \b " + NyilvTartSzam & "\b0\line " & vbCrLf &
                    "A háziorvos neve: \b " + Program.GP.OrvosAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvos országos nyilvántartási száma: \b " + Program.GP.OrvosAdatok.PecsetSzam & "\b0\line\line " & vbCrLf &
                    "Az adatállomány neve: \b " & FileName & "\b0\line " & vbCrLf &
                    "Összes rekordszám a fejrekordon kívül: \b " + DS.Tables("B_300F  ").Rows(0)("REKSZAM").ToString + "\b0\line " & vbCrLf &
                    "A jelenés rekordképének verziószáma: \b " + DS.Tables("B_300F  ").Rows(0)("JEL_VERZ").ToString + "\b0\line " & vbCrLf &
                    "A háziorvosi program neve, verziószáma: \b " + DS.Tables("B_300F  ").Rows(0)("SOFT_VERZ").ToString + "\b0\par " & vbCrLf & "}" & vbCrLf
                End If
            End If
            DS.Clear()
            DS.Dispose()
        End If
        B300JELDone = True

    End Sub

    ''' <summary>
    ''' On-call variant run from the B300JEL box. USZ builds the month in B300TOLEV and B300TOLHO.
    ''' The To fields are filled as in RunB300JEL, although USZ computes its own last day from the
    ''' period.
    ''' </summary>
    Private Sub RunUSZJEL(sender As Object, e As DoWorkEventArgs)
        Dim DS As System.Data.DataSet

        B300IGEV.Text = B300TOLEV.Text
        B300IGHO.Text = B300TOLHO.Text
        B300IGNAP.Text = System.DateTime.DaysInMonth(CInt(B300IGEV.Text), CInt(B300IGHO.Text)).ToString

        Cursor.Current = Cursors.WaitCursor
        ' UgyeletTipus from the settings ends up in the UGY_TIP column of the header and in the
        ' summary.
        DS = USZ(B300TOLEV.Text + B300TOLHO.Text, Program.UGY.UgyeletTipus)
        Cursor.Current = Cursors.Arrow
        If DS Is Nothing Then
            MsgBox("Hiba a havi ügyeleti jelentés készítésekor!", MsgBoxStyle.Critical, "Jelentések")
            HasErrors = True
        Else
            If DS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then
                Dim DB As Integer
                Dim Errors As New StringBuilder
                DS.Tables("HIBAJEGYZÉK").DefaultView.Sort = "[HIBA] Asc"
                For DB = 0 To DS.Tables("HIBAJEGYZÉK").DefaultView.Count - 1
                    Errors.Append(vbCrLf)
                    Errors.Append(DS.Tables("HIBAJEGYZÉK").DefaultView.Item(DB).Item("HIBA"))
                    If DB > 31 Then Exit For
                Next DB
                MsgBox("A havi ügyeleti jelentés készítésekor a következő problémák léptek fel:" + vbCrLf + Errors.ToString, MsgBoxStyle.Critical, "Jelentések")
                Errors.Remove(0, Errors.Length)
                HasErrors = True
                PrintReport = False
            Else
                ' Prefix "U0", otherwise the same scheme as the A0 name.
                Dim FileName As String = "U0" + Azonosito.Substring(0, 2) + Azonosito.Substring(5, 4) + "." + Strings.Right(B300TOLEV.Text, 1) + B300TOLHO.Text
                If WriteFile(KimenetiFolder.Text + "\" + FileName, DS, True) Then
                    MsgBox("A havi ügyeleti jelentés elkészült.", MsgBoxStyle.Information, "Jelentések")
                    PrintReport = True
                    RTABLE = Nothing
                    ReportTitle = "Havi ügyeleti jelentés"
                    ' Unlike the other summaries, this RTF uses escaped characters and two font
                    ' entries. It also shows the provider's NyilvTartSzam as stored, without the
                    ' constructor's rewrite.
                    RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                        "\viewkind4\uc1\pard\lang1033\f0\fs23 A vonatkoz\'e1si id\lang1038\f1\'f5szak \lang1033\f0 kezd\lang1038\f1\'f5\lang1033\f0 d\'e1tuma: \b " + DS.Tables("U_100F  ").Rows(0)("VON_IDOK").ToString + "\b0\par" & vbCrLf &
                        "\pard\lang1033\f0\fs23 A vonatkoz\'e1si id\lang1038\f1\'f5szak \lang1033\f0 z\'e1r\'f3d\'e1tuma: \b " + DS.Tables("U_100F  ").Rows(0)("VON_IDOV").ToString + "\b0\par" & vbCrLf &
                        "\pard\lang1038\f1\fs23\par" & vbCrLf &
                        "\pard\lang1033\f0\fs23 A h\'e1ziorvosi \'fcgyeleti szolg\'e1lat m\lang1038\f1\'fb\lang1033\f0 k\'f6dtet\lang1038\f1\'f5\lang1033\f0 je: \b " + NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApp.SzolgaltatoAdatok.Nev & "\b0\par" & vbCrLf &
                        "A h\'e1ziorvosi \'fcgyeleti szolg\'e1lat nyilv\'e1ntart\'e1si sz\'e1ma: \b " + NucleusApp.SzolgaltatoAdatok.NyilvTartSzam & "\lang1038\b0\f1\par" & vbCrLf &
                        "A h\'e1ziorvosi \'fcgyeleti szolg\'e1lat tipusa: \b " + Program.UGY.UgyeletTipus & "\lang1038\b0\f1\par" & vbCrLf &
                        "\pard\lang1038\f1\fs23\par" & vbCrLf &
                        "\pard\lang1033\f0\fs23 Mell\'e9kelt lemezek sz\'e1ma: \b 1\lang1038\b0\f1\fs23\par" & vbCrLf &
                        "\fs23 Az adat\'e1llom\'e1ny neve: \b " + FileName + "\b0\par" & vbCrLf &
                        "\par" & vbCrLf &
                        "\'d6sszes rekordsz\'e1m (a fejrekordon k\'edv\'fcl): \b " + DS.Tables("U_100F  ").Rows(0)("REKSZAM").ToString + "\lang1038\b0\f1\par" & vbCrLf &
                    "}" & vbCrLf
                End If
            End If
            DS.Clear()
            DS.Dispose()
        End If
        B300JELDone = True

    End Sub

    ''' <summary>
    ''' Worker handler for the weekly sick-pay report. TP returns Nothing when its question dialog
    ''' is cancelled; nothing is then shown and the report still counts as done. With TP_ELL checked
    ''' it only prepares a checklist preview; otherwise it writes a K0 file and previews the same
    ''' table.
    ''' </summary>
    Private Sub RunTPJEL(sender As Object, e As DoWorkEventArgs)
        Dim DS As System.Data.DataSet

        Cursor.Current = Cursors.WaitCursor
        DS = TP(TPEV.Text, TPHET.Text)
        Cursor.Current = Cursors.Arrow

        If DS IsNot Nothing Then
            If DS.Tables("HIBAJEGYZÉK").Rows.Count > 0 Then
                Dim Errors As New StringBuilder
                Dim HibaDb As Integer = 0
                For Each row As System.Data.DataRow In DS.Tables("HIBAJEGYZÉK").Rows
                    Errors.Append(vbCrLf)
                    Errors.Append(row.ItemArray(0))
                    HibaDb += 1
                    If HibaDb > 25 Then Exit For
                Next row
                MsgBox("A táppénzes jelentés készítésekor a következő problémák léptek fel:" + vbCrLf + Errors.ToString, MsgBoxStyle.Critical, "Jelentések")
                Errors.Remove(0, Errors.Length)
                HasErrors = True
                PrintReport = False
            ElseIf TP_ELL.Checked Then
                PrintReport = True
                ReportTitle = "Ellenőrző lista a keresőképtelen állomány változásáról"

                ' The preview table shows TP_TORZS sorted by TP_NSSZ and then JEL_TIPUS, in
                ' thirteen columns listed in the same order TP fills them. Only the output of a
                ' single GenerateNextPage call is kept.
                Dim DWT As New System.Data.DataView(DS.Tables("TP_TORZS"))
                DWT.Sort = "TP_NSSZ,JEL_TIPUS"
                Dim RT As New telroZo.Common.nedReports.RTFTable(DWT, "Courier New", 8, 999)
                RT.SetColumns({"JEL_TIPUS", "TP_NSSZ", "TP_EL_NSSZ", "TAJ", "GY_TAJ", "NEME", "ELETKOR", "BNO", "FELV_MOD", "TP_JELLEG", "TP_KEZD", "TP_VEG", "MEGSZ_MOD"})
                RT.SetColumnsWidths({4, 8, 8, 9, 9, 3, -3, 5, 5, 5, 9, 9, 6})

                RTABLE = RT.GenerateNextPage(Nothing)

                RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                "\viewkind4\uc1\pard\lang1038\f0\fs20 " & vbCrLf &
                "Időszak: \b " & TPHET.Text & ".\b0  hét, \b " & TPEV.Text & ".\b0  év.\line\line A háziorvosi szolgálat működtetője: \b " + NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApp.SzolgaltatoAdatok.Nev & "\b0\line " & vbCrLf &
                "A háziorvos neve: \b " + Program.GP.OrvosAdatok.Nev & "\b0\line\par" & vbCrLf &
                "}" & vbCrLf

            Else
                ' The name uses NucleusApp.SzolgaltatoAdatok.Azonosito, not the rewritten field,
                ' then a dot, the last digit of the year and the two-digit week. For example, week
                ' 07 of a year ending in 5 gives the suffix ".507".
                Dim FileName As String = "K0" + NucleusApp.SzolgaltatoAdatok.Azonosito.Substring(0, 2) + NucleusApp.SzolgaltatoAdatok.Azonosito.Substring(5, 4) + "." + Strings.Right(TPEV.Text, 1) + TPHET.Text
                ' False: sick-pay lines carry no table name, so the TP_FEJ header line and the
                ' TP_TORZS lines differ only by content.
                If WriteFile(KimenetiFolder.Text + "\" + FileName, DS, False) Then
                    MsgBox("A táppénzes jelentés elkészült.", MsgBoxStyle.Information, "Jelentések")
                    PrintReport = True

                    ReportTitle = "Heti jelentés a keresőképtelen állomány változásáról"

                    Dim DWT As New System.Data.DataView(DS.Tables("TP_TORZS"))
                    DWT.Sort = "TP_NSSZ,JEL_TIPUS"
                    Dim RT As New telroZo.Common.nedReports.RTFTable(DWT, "Courier New", 8, 999)
                    RT.SetColumns({"JEL_TIPUS", "TP_NSSZ", "TP_EL_NSSZ", "TAJ", "GY_TAJ", "NEME", "ELETKOR", "BNO", "FELV_MOD", "TP_JELLEG", "TP_KEZD", "TP_VEG", "MEGSZ_MOD"})

                    RT.SetColumnsWidths({4, 8, 8, 9, 9, 3, -3, 5, 5, 5, 9, 9, 6})
                    RTABLE = RT.GenerateNextPage(Nothing)

                    RTF = "{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Microsoft Sans Serif;}}" & vbCrLf &
                    "\viewkind4\uc1\pard\lang1038\f0\fs20 " & vbCrLf &
                    "Időszak: \b " + TPHET.Text + ".\b0  hét, \b " + TPEV.Text + ".\b0  év.\line\line A háziorvosi szolgálat működtetője: \b " + NucleusApp.SzolgaltatoAdatok.Azonosito & ", " & NucleusApp.SzolgaltatoAdatok.Nev & "\b0\line " & vbCrLf &
                    "A háziorvos neve: \b " + Program.GP.OrvosAdatok.Nev + "\b0\line\par" & vbCrLf &
                    "}" & vbCrLf
                End If

            End If
            DS.Clear()
            DS.Dispose()
        End If
        TPJELDone = True

    End Sub

    ''' <summary>
    ''' Worker handler of the optional mode. It writes a full TAJ list for the previous month
    ''' through BK with fulltajlist True, under the same B0 name RunBKJEL gives that month. In this
    ''' mode BK changes no card status. The file is written without checking BK's error list, which
    ''' WriteFile leaves out.
    ''' </summary>
    Private Sub RunevdaVelTAJ(sender As Object, e As DoWorkEventArgs)
        Dim DS As System.Data.DataSet
        Dim JelYear As String
        Dim JelMonth As String
        Dim FileName As String

        ' The previous month is counted from today. AddMonths also moves the year, so a run in
        ' January reports December of the year before.
        JelYear = Date.Today.AddMonths(-1).Year.ToString
        JelMonth = Date.Today.AddMonths(-1).Month.ToString("00")
        FileName = "B0" + Azonosito.Substring(0, 2) + Azonosito.Substring(5, 4) + "." + Strings.Right(JelYear, 1) + JelMonth

        ' StartJelentesek is not called in this mode, so the stamp needed for the full-list header
        ' is copied here.
        OrvosNev = Program.GP.OrvosAdatok.Nev
        OrvosPecset = Program.GP.OrvosAdatok.PecsetSzam

        Cursor.Current = Cursors.WaitCursor
        DS = BK(JelYear + JelMonth, True)
        Cursor.Current = Cursors.Arrow
        If WriteFile(KimenetiFolder.Text + "\" + FileName, DS, True) Then
            ' The bar jumps to 100 only when the file was written.
            BGWorker.ReportProgress(100, "Ready")
            MsgBox("Az evdaVel/teljes TAJ állomány elkészült.", MsgBoxStyle.Information, "Jelentések")
        End If
        DS.Clear()
        DS.Dispose()

    End Sub

    ''' <summary>
    ''' Writes every table of DS except the first, the error list that each builder adds first, as
    ''' fixed-width lines. Each row becomes one line of its field values joined without a separator,
    ''' optionally preceded by the table name; names such as "A_100F  " are padded to eight
    ''' characters. On success it returns True and adds the path to Files. An IOException is
    ''' reported, sets HasErrors and returns False; any other exception reaches WorkerCompleted as
    ''' e.Error.
    ''' </summary>
    Private Function WriteFile(File As String, DS As System.Data.DataSet, IncludeTableName As Boolean) As Boolean
        Dim sw As TextWriter = Nothing
        Dim FieldDb As Integer
        Dim Line As String

        WriteFile = False
        Try
            ' The files use code page 852, while the previews are RTF with code page 1250.
            Dim EncodingType As System.Text.Encoding = System.Text.Encoding.GetEncoding(852)
            ' append is False, so an existing file with the same name is replaced.
            sw = New StreamWriter(File, False, EncodingType)

            ' Tables are written in the order the builder added them, header first. A builder's
            ' order of Tables.Add calls therefore decides the file layout.
            For TableDb As Integer = 1 To DS.Tables.Count - 1
                FieldDb = DS.Tables(TableDb).Columns.Count - 1
                ' Fields are written in column order, so the position of a value in a Rows.Add
                ' call decides where it lands in the line, not the name of its column. DBNull
                ' fields contribute nothing.
                For Each row As System.Data.DataRow In DS.Tables(TableDb).Rows
                    If IncludeTableName Then
                        Line = DS.Tables(TableDb).TableName
                    Else
                        Line = ""
                    End If
                    For DB As Integer = 0 To FieldDb
                        Line += row.ItemArray(DB).ToString
                    Next DB
                    sw.WriteLine(Line)
                Next
            Next TableDb
            sw.Flush()
            sw.Close()
            sw.Dispose()
            Files.Add(File)
            WriteFile = True

        Catch ex As System.IO.IOException
            MsgBox("A jelentés diszkre írásakor hiba történt:" + vbCrLf + ex.ToString, MsgBoxStyle.Critical, "Jelentések készítése")
            HasErrors = True
        Finally
            If Not sw Is Nothing Then
                sw.Close()
                sw.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Builds the outpatient-log DataSet for one month. The examination sheets come from
    ''' Kartonok.VizsgalatiLap.AMBJelentes for the logged-in practice, and only sheets with _ELL_OK
    ''' equal to "7" are reported. For each sheet its own XML supplies the log fields and the root's
    ''' SzemAdatok supplies the name, the birth date and the identifiers.
    ''' </summary>
    Private Function AMB(Period As String, Irsz As String) As System.Data.DataSet
        Dim DS As New System.Data.DataSet
        ' "yyyyMM" becomes "yyyy.MM.01" for CDate. Lastday is one month later minus one day, so
        ' for month 04 FirstDay ends in "0401" and Lastday in "0430".
        Dim FromDate As Date = CDate(Period.Substring(0, 4) + "." + Period.Substring(4, 2) + ".01")
        Dim FirstDay As String = FromDate.ToString("yyyyMMdd")
        Dim Lastday As String = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, FromDate)).ToString("yyyyMMdd")
        Dim Index As Integer = 0
        Dim RowDb As Integer = 0

        ' The error table must come first: WriteFile skips index 0, and the report handlers look
        ' the table up by name.
        Dim DT As System.Data.DataTable = New System.Data.DataTable("HIBAJEGYZÉK")
        DT.Columns.Add("HIBA", GetType(String))
        DS.Tables.Add(DT)

        Dim Dt1 As System.Data.DataTable = Kartonok.VizsgalatiLap.AMBJelentes(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday)

        DT = New System.Data.DataTable("A_100F  ")
        DT.Columns.Add("INTKOD", GetType(String))
        DT.Columns.Add("HSZKOD", GetType(String))
        DT.Columns.Add("VON_IDOK", GetType(String))
        DT.Columns.Add("VON_IDOV", GetType(String))
        DT.Columns.Add("REKSZAM", GetType(String))
        DS.Tables.Add(DT)

        DT = New System.Data.DataTable("A_1002  ")
        DT.Columns.Add("AN_SSZAM", GetType(String))
        DT.Columns.Add("ORV_AZON_TIP", GetType(String))
        DT.Columns.Add("ORV_AZON", GetType(String))
        DT.Columns.Add("TAJ_AZON", GetType(String))
        DT.Columns.Add("PSZUL", GetType(String))
        DT.Columns.Add("IRSZAM", GetType(String))
        DT.Columns.Add("NAP_DAT", GetType(String))
        DT.Columns.Add("ELL_HELY", GetType(String))
        DT.Columns.Add("ELL_TIP", GetType(String))
        DT.Columns.Add("ELL_OK", GetType(String))
        DT.Columns.Add("TERKAT", GetType(String))
        DT.Columns.Add("SZEM_AZON", GetType(String))
        DT.Columns.Add("ALLAMP", GetType(String))
        DT.Columns.Add("EU_ADATLAP", GetType(String))
        DT.Columns.Add("V_DIJ", GetType(String))
        DT.Columns.Add("V_DIJ_MOD", GetType(String))
        DS.Tables.Add(DT)

        If Dt1 IsNot Nothing Then
            For Each row As System.Data.DataRow In Dt1.Rows
                Dim xmlTable As Hashtable
                Dim NAPLOSORSZAM As String
                Dim ELL_OK As String
                Dim ORVKOD As String
                Dim SZUL_IDO As String
                Dim PNEV As String
                Dim TAJ_AZON As String
                Dim ALLAMP As String
                Dim EU_ADATLAP As String
                Dim SZEM_AZON As String
                Dim TERKAT As String
                Dim ELL_HELY As String
                Dim ELL_TIP As String

                ' Progress is reported before RowDb grows, so it runs from 0 up to (n-1)/n of 100.
                BGWorker.ReportProgress(CInt(100 * RowDb / Dt1.Rows.Count), "Running")
                RowDb += 1
                xmlTable = GetXMLAttributes(NucleusApp.DBConn.GetDataXML(Convert.ToInt64(row.Item("RecordID"))), "Record")

                ELL_OK = xmlTable.Item("_ELL_OK").ToString

                If ELL_OK = "7" Then
                    NAPLOSORSZAM = xmlTable.Item("NAPLOSORSZAM").ToString
                    ' Keeps the last eight characters of the log number. A shorter value is kept
                    ' whole.
                    NAPLOSORSZAM = Strings.Right(NAPLOSORSZAM, 8)

                    ELL_HELY = xmlTable.Item("_ELL_HELY").ToString
                    ELL_TIP = xmlTable.Item("_ELL_TIP").ToString
                    TERKAT = xmlTable.Item("_TERKAT").ToString

                    ' The doctor code is cut or padded to five characters and prefixed with a
                    ' space, giving six characters as in B300.
                    ORVKOD = " " + SizeStr(xmlTable.Item("ORVKOD").ToString, 5)
                    ' Defaults that SetAzonositok may replace through its ByRef parameters.
                    TAJ_AZON = ""
                    ALLAMP = "HUN"
                    SZEM_AZON = "0"
                    EU_ADATLAP = "2"

                    xmlTable.Clear()

                    xmlTable = GetXMLAttributes(NucleusApp.DBConn.GetDataXML(Convert.ToInt64(row.Item("ROOT")), "SzemAdatok"), "Record")
                    ' PNEV appears only in error messages, not in the file.
                    PNEV = DirectCast(xmlTable.Item("CSALADI_NEV"), String) + " " + DirectCast(xmlTable.Item("KERESZTNEV"), String)

                    SZUL_IDO = xmlTable.Item("SZUL_IDO").ToString
                    ' The birth date must have ten characters, as in yyyy.MM.dd. Positions 0-3,
                    ' 5-6 and 8-9 then give yyyyMMdd whatever the separators are. A missing date
                    ' or one of another length adds an error and skips the sheet.
                    If String.IsNullOrEmpty(SZUL_IDO) Then
                        DS.Tables("HIBAJEGYZÉK").Rows.Add(PNEV + " személyi adatai hiányosak!")
                    ElseIf SZUL_IDO.Length <> 10 Then
                        DS.Tables("HIBAJEGYZÉK").Rows.Add(PNEV + " személyi adatai hiányosak!")
                    Else
                        SZUL_IDO = SZUL_IDO.Substring(0, 4) + SZUL_IDO.Substring(5, 2) + SZUL_IDO.Substring(8, 2)
                        ' Receives the SzemAdatok attributes and the sheet's TERKAT, and fills
                        ' ALLAMP, EU_ADATLAP, SZEM_AZON and TAJ_AZON.
                        SetAzonositok(Convert.ToInt64(row.Item("ROOT")), xmlTable, TERKAT, ALLAMP, EU_ADATLAP, SZEM_AZON, TAJ_AZON)

                        Dim NAP_DAT As String = row.Item("DateOpen").ToString

                        ' Values follow the A_1002 column order. "1", "05" and "99" are constant
                        ' values of ORV_AZON_TIP, V_DIJ and V_DIJ_MOD.
                        DS.Tables("A_1002  ").Rows.Add(NAPLOSORSZAM, "1", ORVKOD, SizeStr(TAJ_AZON, 20), SZUL_IDO, SizeStr(Irsz, 4),
                                                       NAP_DAT, ELL_HELY, ELL_TIP, ELL_OK, TERKAT, SZEM_AZON, ALLAMP, EU_ADATLAP, "05", "99")
                        Index += 1
                    End If
                    xmlTable.Clear()
                End If
            Next
            Dt1.Clear()
            Dt1.Dispose()
        End If
        ' A month with no reportable sheet becomes an error, which keeps RunAMBJEL from writing an
        ' empty file. Otherwise the header holds the period and the count padded to six digits,
        ' for example 42 gives "000042".
        If Index = 0 Then
            DS.Tables("HIBAJEGYZÉK").Rows.Add("A jelentés egyetlen rekordot sem tartalmaz!")
        Else
            DS.Tables("A_100F  ").Rows.Add(SizeStr(NyilvTartSzam, 9), SizeStr(Azonosito, 9), FirstDay, Lastday, SizeNumStr(Index.ToString, 6))
        End If
        Return DS

    End Function

    ''' <summary>
    ''' Builds the BK_100F2 header and the BK_1012 detail rows. In change mode (fulltajlist False)
    ''' it reports the month's changes from Kartonok.Torzskarton.ValtozasJelentes and, with no
    ''' problem found, sets card status bits and fills the header with counts from several Kartonok
    ''' queries. In full-list mode every card is listed as unchanged, and a shorter header is
    ''' written with no database update.
    ''' </summary>
    Private Function BK(Period As String, fulltajlist As Boolean) As System.Data.DataSet
        Dim DS As New System.Data.DataSet
        Dim FromDate As Date
        Dim FirstDay As String
        Dim Lastday As String
        Dim E_KART As Boolean
        Dim RowDb As Integer = 0
        Dim Dt2 As System.Data.DataTable
        Dim XML As String

        Dim BEVAR As Integer
        Dim PSZAM As Integer
        Dim BEBN As Integer
        Dim KIBN As Integer
        Dim BEMOD As Integer
        Dim OERF As Integer
        Dim OERE As Integer
        Dim OELF As Integer
        Dim OELE As Integer
        Dim AELF As Integer
        Dim AELE As Integer

        Dim PSZUL As String
        Dim FajlNev As String
        Dim BEJELENT_IDO As String
        Dim KIJELENT_IDO As String
        Dim VALT_OK As String
        Dim KIJEL_DAT As String
        Dim VEGPIDOSZAK As String
        Dim KART_SORSZ As String
        Dim ORV_AZON_TIP As String
        Dim ORV_AZON As String
        Dim HORV_AZON_TIP As String
        Dim HORV_AZON As String
        Dim H_KEZD As String

        Dim DT As System.Data.DataTable = New System.Data.DataTable("HIBAJEGYZÉK")
        DT.Columns.Add("HIBA", GetType(String))
        DS.Tables.Add(DT)

        FromDate = CDate(Period.Substring(0, 4) + "." + Period.Substring(4, 2) + ".01")
        FirstDay = FromDate.ToString("yyyyMMdd")
        Lastday = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, FromDate)).ToString("yyyyMMdd")

        ' In full-list mode the start value is empty when CB_TTAJ is checked and TAJLIST_DT's text
        ' otherwise. In change mode it is FirstDay. MOD_KULD.Checked is passed through unchanged.
        Dt2 = Kartonok.Torzskarton.ValtozasJelentes(NucleusApp.LoggedInUser.Praxis, CStr(IIf(fulltajlist, IIf(CB_TTAJ.Checked, "", TAJLIST_DT.Text), FirstDay)), Lastday, fulltajlist, MOD_KULD.Checked)

        DT = New System.Data.DataTable("BK_100F2")
        DT.Columns.Add("INTKOD", GetType(String))
        DT.Columns.Add("HSZKOD", GetType(String))
        DT.Columns.Add("VON_IDOK", GetType(String))
        DT.Columns.Add("ORV_AZON_TIP", GetType(String))
        DT.Columns.Add("ORV_AZON", GetType(String))
        DT.Columns.Add("HORV_AZON_TIP", GetType(String))
        DT.Columns.Add("HORV_AZON", GetType(String))
        DT.Columns.Add("H_KEZD", GetType(String))
        DT.Columns.Add("OSSZREK", GetType(String))
        DT.Columns.Add("PSZAM", GetType(String))
        DT.Columns.Add("BEERK", GetType(String))
        DT.Columns.Add("KIJEL", GetType(String))
        DT.Columns.Add("BEMOD", GetType(String))
        DT.Columns.Add("OERF", GetType(String))
        DT.Columns.Add("OERE", GetType(String))
        DT.Columns.Add("OELF", GetType(String))
        DT.Columns.Add("OELE", GetType(String))
        DT.Columns.Add("AELF", GetType(String))
        DT.Columns.Add("AELE", GetType(String))
        DS.Tables.Add(DT)

        DT = New System.Data.DataTable("BK_1012 ")
        DT.Columns.Add("TAJ", GetType(String))
        DT.Columns.Add("KART_SORSZ", GetType(String))
        DT.Columns.Add("PSZUL", GetType(String))
        DT.Columns.Add("BEJEL_DAT", GetType(String))
        DT.Columns.Add("KIJEL_DAT", GetType(String))
        DT.Columns.Add("VALT_OK", GetType(String))
        DT.Columns.Add("E_KART", GetType(String))
        DT.Columns.Add("EORV_AZON_TIP", GetType(String))
        DT.Columns.Add("EORV_AZON", GetType(String))
        DS.Tables.Add(DT)

        ' These values carry over between rows. Every path that leads to a written row sets
        ' VALT_OK, KIJEL_DAT and VEGPIDOSZAK in the same pass. The one path that leaves an older
        ' value in place, a malformed end date, also sets E_KART, so no older value reaches the
        ' file.
        VALT_OK = "0"
        KIJEL_DAT = New String(" "c, 5)
        VEGPIDOSZAK = New String(" "c, 6)

        ' BEVAR counts written detail rows. BEBN counts new registrations without DateMod, BEMOD
        ' those with DateMod, and KIBN rows with a valid end date.
        BEVAR = 0
        BEBN = 0
        KIBN = 0
        BEMOD = 0

        If Dt2 IsNot Nothing Then
            For Each row As System.Data.DataRow In Dt2.Rows
                BGWorker.ReportProgress(CInt(100 * RowDb / Dt2.Rows.Count), "Running")
                RowDb += 1

                E_KART = False
                ' The root record's RecordKey serves as the register number, both in error
                ' messages and in the file.
                FajlNev = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE ID=" + row.Item("ROOT").ToString))
                XML = NucleusApp.DBConn.GetDataXML("ID=" + row.Item("ROOT").ToString)

                ' A missing registration date, or one that is not ten characters long, marks the
                ' card as faulty. The end date is still examined, so all of the card's problems
                ' are listed.
                BEJELENT_IDO = GetXMLAttribute(XML, "BEJELENT_IDO")
                If String.IsNullOrEmpty(BEJELENT_IDO) Then
                    DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + FajlNev + " regiszterszámon a bejelentkezés dátuma hiányzik, vagy hibás!")
                    E_KART = True
                ElseIf BEJELENT_IDO.Length <> 10 Then
                    DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + FajlNev + " regiszterszámon a bejelentkezés dátuma hiányzik, vagy hibás!")
                    E_KART = True
                Else
                    BEJELENT_IDO = BEJELENT_IDO.Substring(0, 4) + BEJELENT_IDO.Substring(5, 2) + BEJELENT_IDO.Substring(8, 2)
                End If

                ' A valid end date marks a departure. Its change code comes from _KIJELENT_JC,
                ' KIBN grows, and the date is sliced from yyyy.MM.dd to yyyyMMdd.
                KIJELENT_IDO = GetXMLAttribute(XML, "KIJELENT_IDO")
                If Not String.IsNullOrEmpty(KIJELENT_IDO) Then
                    If KIJELENT_IDO.Length <> 10 Then
                        DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + FajlNev + " regiszterszámon a kijelentkezés dátuma hibás!")
                        E_KART = True
                    Else
                        VALT_OK = GetXMLAttribute(XML, "_KIJELENT_JC")
                        KIJELENT_IDO = KIJELENT_IDO.Substring(0, 4) + KIJELENT_IDO.Substring(5, 2) + KIJELENT_IDO.Substring(8, 2)
                        KIJEL_DAT = New String(" "c, 5)
                        VEGPIDOSZAK = New String(" "c, 6)
                        KIBN += 1
                    End If
                Else
                    ' No end date: the field becomes eight spaces. A BEJELENT_JC of
                    ' "Bejelentkezés" gives code "5". Any other value gives "6", plus the previous
                    ' card and doctor numbers from the RegiOrvos record, zero-padded to five
                    ' digits, the second with a leading space.
                    KIJELENT_IDO = "        "
                    VALT_OK = GetXMLAttribute(XML, "BEJELENT_JC")
                    If VALT_OK = "Bejelentkezés" Then
                        VALT_OK = "5"
                        KIJEL_DAT = New String(" "c, 5)
                        VEGPIDOSZAK = New String(" "c, 6)
                    Else
                        VALT_OK = "6"
                        XML = NucleusApp.DBConn.GetDataXML("Root=" + row.Item("ROOT").ToString + " AND RecordType='RegiOrvos'")
                        KIJEL_DAT = SizeNumStr(GetXMLAttribute(XML, "REGI_TORZSKART"), 5)
                        VEGPIDOSZAK = " " + SizeNumStr(GetXMLAttribute(XML, "REGI_ORV_SZAMA"), 5)
                    End If
                    ' A registration without DateMod counts as new, otherwise as modified.
                    If IsDBNull(row.Item("DateMod")) Then
                        BEBN += 1
                    Else
                        BEMOD += 1
                    End If
                End If
                ' The full list reports every card with code "0" and blank previous-card fields,
                ' whatever the branches above derived.
                If fulltajlist Then
                    VALT_OK = "0"
                    KIJEL_DAT = New String(" "c, 5)
                    VEGPIDOSZAK = New String(" "c, 6)
                End If

                ' The birth date and the TAJ come from the root's SzemAdatok. Spaces are removed
                ' from the TAJ, which is then cut or padded to nine characters.
                If Not E_KART Then
                    XML = NucleusApp.DBConn.GetDataXML("Root=" + row.Item("ROOT").ToString + " AND RecordType='SzemAdatok'")
                    KART_SORSZ = GetXMLAttribute(XML, "SZUL_IDO")
                    PSZUL = SizeStr(GetXMLAttribute(XML, "TAJSZAM").Replace(" ", ""), 9)
                    If Not String.IsNullOrEmpty(KART_SORSZ) Then
                        If KART_SORSZ.Length <> 10 Then
                            DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + FajlNev + " regiszterszámon a születési dátum hiányzik vagy hibás!")
                            E_KART = True
                        Else
                            KART_SORSZ = KART_SORSZ.Substring(0, 4) + KART_SORSZ.Substring(5, 2) + KART_SORSZ.Substring(8, 2)
                        End If
                    Else
                        DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + FajlNev + " regiszterszámon a születési dátum hiányzik vagy hibás!")
                        E_KART = True
                    End If
                    If Not E_KART Then
                        ' Positions decide the layout. PSZUL (the TAJ) lands in TAJ, FajlNev in
                        ' KART_SORSZ, KART_SORSZ (the birth date) in PSZUL, KIJEL_DAT in E_KART,
                        ' the constant "1" in EORV_AZON_TIP, and VEGPIDOSZAK in EORV_AZON.
                        DS.Tables("BK_1012 ").Rows.Add(PSZUL, FajlNev, KART_SORSZ, BEJELENT_IDO, KIJELENT_IDO, VALT_OK, KIJEL_DAT, "1", VEGPIDOSZAK)
                        BEVAR += 1
                    End If
                End If
            Next row
        End If
        ' Only a clean change report updates the cards and gets its full header. A report with
        ' problems gets no header, and RunBKJEL then does not read one.
        If (Not fulltajlist) AndAlso (DS.Tables("HIBAJEGYZÉK").Rows.Count = 0) Then

            If Dt2 IsNot Nothing Then
                For Each row As System.Data.DataRow In Dt2.Rows
                    ' Cards without DateClose get Status | 1. Closed cards get Status | 5, which
                    ' sets the bits worth 1 and 4.
                    If IsDBNull(row.Item("DateClose")) Then
                        NucleusApp.DBConn.RunSqlCmd("UPDATE KARTONOK SET Status=Status | 1 WHERE RecordID=" + row.Item("RecordID").ToString)
                    Else
                        NucleusApp.DBConn.RunSqlCmd("UPDATE KARTONOK SET Status=Status | 5 WHERE RecordID=" + row.Item("RecordID").ToString)
                    End If
                Next
            End If

            ' Header counts for the practice over the month. The VizsgalatiLap queries are called
            ' once with True and once with False.
            PSZAM = Kartonok.Torzskarton.Letszam(NucleusApp.LoggedInUser.Praxis)
            OERF = Kartonok.VizsgalatiLap.Ellatottak(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday, True)
            OERE = Kartonok.VizsgalatiLap.Esetszam(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday, True)
            OELF = Kartonok.VizsgalatiLap.Ellatottak(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday, False)
            OELE = Kartonok.VizsgalatiLap.Esetszam(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday, False)
            AELF = Kartonok.ApolasiLap.Ellatottak(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday)
            AELE = Kartonok.ApolasiLap.Esetszam(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday)

            ' With HELYPRAX checked, the doctor field is six 9s and the substitute field is
            ' HELYORV padded to five with a leading space, together with the HELYKEZD date.
            ' Otherwise the own stamp fills the doctor field and the substitute fields stay blank.
            If HELYPRAX.Checked Then
                ORV_AZON_TIP = "1"
                ORV_AZON = New String("9"c, 6)
                HORV_AZON_TIP = "1"
                HORV_AZON = " " & SizeStr(HELYORV.Text, 5)
                H_KEZD = HELYKEZD.Text
            Else
                ORV_AZON_TIP = "1"
                ORV_AZON = " " + SizeStr(OrvosPecset, 5)
                HORV_AZON_TIP = " "
                HORV_AZON = New String(" "c, 6)
                H_KEZD = New String(" "c, 8)
            End If

            ' Counts are zero-padded to five digits, for example 37 gives "00037". BEVAR, the
            ' number of written rows, fills OSSZREK.
            DS.Tables("BK_100F2").Rows.Add(SizeStr(NyilvTartSzam, 9), SizeStr(Azonosito, 9), Lastday, ORV_AZON_TIP, ORV_AZON,
                                           HORV_AZON_TIP, HORV_AZON, H_KEZD,
                                           SizeNumStr(BEVAR.ToString, 5), SizeNumStr(PSZAM.ToString, 5),
                                           SizeNumStr(BEBN.ToString, 5),
                                           SizeNumStr(KIBN.ToString, 5), SizeNumStr(BEMOD.ToString, 5),
                                           SizeNumStr(OERF.ToString, 5), SizeNumStr(OERE.ToString, 5),
                                           SizeNumStr(OELF.ToString, 5), SizeNumStr(OELE.ToString, 5),
                                           SizeNumStr(AELF.ToString, 5), SizeNumStr(AELE.ToString, 5))
        ElseIf fulltajlist Then
            ' The full-list header supplies 17 values for the 19 columns. The last two columns
            ' stay DBNull, and WriteFile adds nothing for them.
            DS.Tables("BK_100F2").Rows.Add(SizeStr(NyilvTartSzam, 9), SizeStr(Azonosito, 9), Lastday,
                                           SizeStr(OrvosPecset, 5), "     ", "        ", SizeNumStr(BEVAR.ToString, 5),
                                           SizeNumStr("0", 5), SizeNumStr("0", 5), SizeNumStr("0", 5),
                                           SizeNumStr("0", 5), SizeNumStr("0", 5), SizeNumStr("0", 5),
                                           SizeNumStr("0", 5), SizeNumStr("0", 5), SizeNumStr("0", 5),
                                           SizeNumStr("0", 5))
        End If
        If Not Dt2 Is Nothing Then
            Dt2.Clear()
            Dt2.Dispose()
        End If
        Return DS

    End Function

    ''' <summary>
    ''' Builds the EU-card rows for one month. Sheets from Kartonok.VizsgalatiLap.EUJelentes count
    ''' only when their _TERKAT is "0E". Each such sheet also needs an EUCard record and personal
    ''' data under the same root. Any missing or malformed part adds an error instead of an EU row.
    ''' No header table is built.
    ''' </summary>
    Private Function EU(Period As String) As System.Data.DataSet
        Dim DS As New System.Data.DataSet
        Dim FromDate As Date = CDate(Period.Substring(0, 4) + "." + Period.Substring(4, 2) + ".01")
        Dim FirstDay As String = FromDate.ToString("yyyyMMdd")
        Dim Lastday As String = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, FromDate)).ToString("yyyyMMdd")
        Dim Index As Integer = 0

        Dim DT As System.Data.DataTable = New System.Data.DataTable("HIBAJEGYZÉK")
        DT.Columns.Add("HIBA", GetType(String))
        DS.Tables.Add(DT)

        Dim Dt1 As System.Data.DataTable = Kartonok.VizsgalatiLap.EUJelentes(NucleusApp.LoggedInUser.Praxis, FirstDay, Lastday)

        DT = New System.Data.DataTable("EU")
        DT.Columns.Add("IDOSZAK", GetType(String))
        DT.Columns.Add("NYOMT_AZON", GetType(String))
        DT.Columns.Add("MHELY_AZON", GetType(String))
        DT.Columns.Add("ELLFORM_AZON", GetType(String))
        DT.Columns.Add("ELLAT_AZON", GetType(String))
        DT.Columns.Add("FELVDAT", GetType(String))
        DT.Columns.Add("TAVDAT", GetType(String))
        DT.Columns.Add("BIZT_AZON", GetType(String))
        DT.Columns.Add("NEM", GetType(String))
        DT.Columns.Add("SZULDAT", GetType(String))
        DT.Columns.Add("VEZNEV", GetType(String))
        DT.Columns.Add("UTONEV", GetType(String))
        DT.Columns.Add("KBIZT_ORSZ", GetType(String))
        DT.Columns.Add("KBIZT_AZON", GetType(String))
        DT.Columns.Add("KARTYA_AZON", GetType(String))
        DT.Columns.Add("KARTYA_DAT", GetType(String))
        DT.Columns.Add("NYOMT_TOLDAT", GetType(String))
        DT.Columns.Add("NYOMT_IGDAT", GetType(String))
        DT.Columns.Add("KBIZT_NEV", GetType(String))
        DT.Columns.Add("KBIZT_CIM", GetType(String))
        DS.Tables.Add(DT)

        If Dt1 IsNot Nothing Then
            For Each row As System.Data.DataRow In Dt1.Rows
                Dim xmlTable As Hashtable
                Dim NAPLOSORSZAM As String
                Dim LejarIke As Integer
                Dim Actdir As String
                Dim XML As String
                Dim EUTAJ As String
                Dim CSNEV As String
                Dim KNEV As String
                Dim CTRYCODE As String
                Dim BIZTOS As String
                Dim BIZT_AZON As String
                Dim BIZT_CIM As String
                Dim KARTYA_AZON As String
                Dim KARTYA_LEJARAT As String
                Dim SZUL_STR As String
                Dim ERV_IDO As String
                Dim VERZIO As String
                Dim NEME As String

                ' Index counts every sheet read, not the rows reported, and here it only drives
                ' the progress bar.
                BGWorker.ReportProgress(CInt(100 * Index / Dt1.Rows.Count), "Running")
                Index += 1
                XML = NucleusApp.DBConn.GetDataXML("ID=" + row.Item("RecordID").ToString)
                If GetXMLAttribute(XML, "_TERKAT") = "0E" Then
                    NAPLOSORSZAM = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE ID=" + row.Item("RecordID").ToString))
                    NAPLOSORSZAM = Strings.Right(NAPLOSORSZAM, 8)
                    XML = NucleusApp.DBConn.GetDataXML("RecordType='EUCard' AND ROOT=" + row.Item("ROOT").ToString)
                    ' A "0E" sheet without an EUCard record is reported by its log number, because
                    ' no card data exists to name it.
                    If String.IsNullOrEmpty(XML) Then
                        DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + NAPLOSORSZAM + " naplósorszámon végzett ellátás térítési kategóriája ""Elszámoláson alapuló nemzetközi szerződés alapján történő ellátás"", de nincs rögzítve a jogosultságot igazoló dokumentum!")
                    Else
                        xmlTable = GetXMLAttributes(XML, "Record")
                        Actdir = CStr(row.Item("DateOpen"))
                        VERZIO = "EUCARD"
                        ' Fixed widths: EUTAJ 20, CSALADI_NEV 31, KERESZTNEV 26 and COUNTRYCODE 3
                        ' characters.
                        EUTAJ = SizeStr(CStr(xmlTable("EUTAJ")), 20)
                        CSNEV = SizeStr(CStr(xmlTable("CSALADI_NEV")), 31)
                        KNEV = SizeStr(CStr(xmlTable("KERESZTNEV")), 26)
                        CTRYCODE = SizeStr(CStr(xmlTable("COUNTRYCODE")), 3)
                        BIZTOS = CStr(xmlTable("BIZTOSITO"))
                        ' BIZTOSITO holds two parts around a dash, and " - " is first collapsed to
                        ' "-". For example, "ABC - Main 1" becomes "ABC-Main 1"; the dash is at
                        ' index 3, giving "ABC" padded to 26 and "Main 1" padded to 30. A value
                        ' with no dash, or with the dash first, is an error.
                        If Not String.IsNullOrEmpty(BIZTOS) Then
                            BIZTOS = BIZTOS.Replace(" - ", "-")
                            LejarIke = BIZTOS.IndexOf("-")
                            If LejarIke > 0 Then
                                BIZT_AZON = SizeStr(BIZTOS.Substring(0, LejarIke), 26)
                                BIZT_CIM = SizeStr(BIZTOS.Substring(LejarIke + 1).TrimStart, 30)
                                ' Forty spaces.
                                ERV_IDO = SizeStr("    ", 40)

                                KARTYA_AZON = SizeStr(CStr(xmlTable("KARTYASZAM")), 20)
                                KARTYA_LEJARAT = CStr(xmlTable.Item("KARTYA_LEJARAT"))
                                If Not String.IsNullOrEmpty(KARTYA_LEJARAT) Then
                                    If KARTYA_LEJARAT.Length <> 10 Then
                                        DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + EUTAJ + " EU kártya adatai hibásak!")
                                    Else
                                        ' The expiry date is expected as dd.MM.yyyy. Characters
                                        ' 6-9, 3-4 and 0-1 rebuild it as yyyyMMdd.
                                        KARTYA_LEJARAT = KARTYA_LEJARAT.Substring(6, 4) + KARTYA_LEJARAT.Substring(3, 2) + KARTYA_LEJARAT.Substring(0, 2)
                                        XML = NucleusApp.DBConn.GetDataXML("RecordType='SzemAdatok' AND ROOT=" + row.Item("ROOT").ToString)

                                        If Not String.IsNullOrEmpty(XML) Then
                                            NEME = SizeStr(GetXMLAttribute(XML, "NEM"), 1)
                                            SZUL_STR = GetXMLAttribute(XML, "SZUL_IDO")
                                            If Not String.IsNullOrEmpty(SZUL_STR) Then
                                                If SZUL_STR.Length <> 10 Then
                                                    DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + EUTAJ + " EU kártya tulajdonosának személyi adatai hiányosak!")
                                                Else
                                                    SZUL_STR = SZUL_STR.Substring(0, 4) + SZUL_STR.Substring(5, 2) + SZUL_STR.Substring(8, 2)
                                                    ' Values follow the EU column order. Period goes out
                                                    ' as given (yyyyMM), DateOpen fills both FELVDAT and
                                                    ' TAVDAT, NEME is cut to one character, and the two
                                                    ' date fields of the printed form are eight spaces
                                                    ' each.
                                                    DS.Tables("EU").Rows.Add(Period, VERZIO, SizeStr(Azonosito, 9), "63", SizeStr(NAPLOSORSZAM, 9), Actdir, Actdir, EUTAJ, NEME, SZUL_STR, CSNEV, KNEV, CTRYCODE, BIZT_AZON, KARTYA_AZON, KARTYA_LEJARAT, "        ", "        ", BIZT_CIM, ERV_IDO)
                                                End If
                                            Else
                                                DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + EUTAJ + " EU kártya tulajdonosának személyi adatai hiányosak!")
                                            End If
                                        Else
                                            DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + EUTAJ + " EU kártya tulajdonosának személyi adatai hiányosak!")
                                        End If
                                    End If
                                Else
                                    DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + EUTAJ + " EU kártya adatai hibásak!")
                                End If
                            Else
                                DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + EUTAJ + " EU kártya adatai hibásak!")
                            End If
                        Else
                            DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + EUTAJ + " EU kártya adatai hibásak!")
                        End If
                        xmlTable.Clear()
                    End If
                End If
            Next
            Dt1.Clear()
            Dt1.Dispose()
        End If
        Return DS

    End Function

    ''' <summary>
    ''' Builds the patient-traffic data for FromDate to ToDate (yyyyMMdd) from
    ''' Kartonok.VizsgalatiLap.B300Jelentes. Each sheet yields a B_300 row and at least one B_301
    ''' row, then optional B_302, B_311, B_303, B_304, B_308, B_309 and B_312 rows, all keyed by the
    ''' eight-character log number. Rekszam counts every detail row for the header. With no problem
    ''' found, the sheets, their documents and their printed Receptek entries get status bits.
    ''' </summary>
    Private Function B300(FromDate As String, ToDate As String, JelTip As String) As System.Data.DataSet
        ' Becomes the seventh header field, which the B_300F columns name JEL_VERZ. The sixth
        ' field holds the program label with the assembly version.
        Dim SOFT_VERZ As String = "0009"
        Dim DS As New System.Data.DataSet
        Dim Rekszam As Integer = 0
        Dim DiagnozisOK As Boolean
        Dim ForceError As Boolean
        Dim RowDb As Integer = 0
        Dim XML As String
        Dim NaploSorszam As String
        Dim KartonSzam As String
        Dim SZEM_AZON As String
        Dim ELL_HELY As String
        Dim TERKAT As String
        Dim KIJEL_IDO As String
        Dim TAJ As String
        Dim ALLAMP As String
        Dim EU_ADATLAP As String
        Dim ELL_FORM As String
        Dim ORVKOD As String
        Dim ELL_OK As String
        Dim BNO As String

        Dim DT As System.Data.DataTable
        Dim DiagnozisTable As System.Data.DataTable

        DT = New System.Data.DataTable("HIBAJEGYZÉK")
        DT.Columns.Add("HIBA", GetType(String))
        DS.Tables.Add(DT)

        Dim B300Table As System.Data.DataTable = Kartonok.VizsgalatiLap.B300Jelentes(NucleusApp.LoggedInUser.Praxis, FromDate, ToDate)
        ' Without source rows only the error table exists and Rekszam stays 0, which later adds
        ' the error for a report with no records.
        If B300Table IsNot Nothing Then
            XML = ""
            DiagnozisTable = Nothing

            DT = New System.Data.DataTable("B_300F  ")
            DT.Columns.Add("INTKOD", GetType(String))
            DT.Columns.Add("HSZKOD", GetType(String))
            DT.Columns.Add("VON_IDOK", GetType(String))
            DT.Columns.Add("VON_IDOV", GetType(String))
            DT.Columns.Add("REKSZAM", GetType(String))
            DT.Columns.Add("SOFT_VERZ", GetType(String))
            DT.Columns.Add("JEL_VERZ", GetType(String))
            DT.Columns.Add("KESZ_IDO", GetType(String))
            DT.Columns.Add("JEL_TIPUS", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_300   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("SZEM_AZON", GetType(String))
            DT.Columns.Add("TAJ", GetType(String))
            DT.Columns.Add("ORV_AZON_TIP", GetType(String))
            DT.Columns.Add("ORV_AZON", GetType(String))
            DT.Columns.Add("KART_SORSZ", GetType(String))
            DT.Columns.Add("NAP_DAT", GetType(String))
            DT.Columns.Add("ELL_HELY", GetType(String))
            DT.Columns.Add("ELL_FORM", GetType(String))
            DT.Columns.Add("TERKAT", GetType(String))
            DT.Columns.Add("ALLAMP", GetType(String))
            DT.Columns.Add("EU_ADATLAP", GetType(String))
            DT.Columns.Add("V_DIJ", GetType(String))
            DT.Columns.Add("V_DIJ_MOD", GetType(String))
            DT.Columns.Add("NYILATK", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_301   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("ELL_OK", GetType(String))
            DT.Columns.Add("BNO", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_302   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("TOV_OK", GetType(String))
            DT.Columns.Add("BEUT_AZON", GetType(String))
            DT.Columns.Add("TOV_BNO", GetType(String))
            DT.Columns.Add("TOV_IR", GetType(String))
            DT.Columns.Add("TOV_ESZK", GetType(String))
            DT.Columns.Add("SURGTOV_OK", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_303   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("GYFS_JEL", GetType(String))
            DT.Columns.Add("VENY_AZON", GetType(String))
            DT.Columns.Add("GY_BNO", GetType(String))
            DT.Columns.Add("TTT", GetType(String))
            DT.Columns.Add("MENNY", GetType(String))
            DT.Columns.Add("JOGCIM", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_304   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("KGY_SSZAM", GetType(String))
            DT.Columns.Add("KGY_ERV", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_308   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("ELL_OK", GetType(String))
            DT.Columns.Add("S_KOD", GetType(String))
            DT.Columns.Add("BNO", GetType(String))
            DT.Columns.Add("TOV_OK", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_309   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("ELL_OK", GetType(String))
            DT.Columns.Add("GOND_KOD", GetType(String))
            DT.Columns.Add("BNO", GetType(String))
            DT.Columns.Add("GOND_KEZD", GetType(String))
            DT.Columns.Add("KEZD_OKA", GetType(String))
            DT.Columns.Add("GOND_VEGE", GetType(String))
            DT.Columns.Add("VEGE_OKA", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_311   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("KT_UT", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("B_312   ")
            DT.Columns.Add("BN_SSZAM", GetType(String))
            DT.Columns.Add("OENO", GetType(String))
            DS.Tables.Add(DT)

            For Each row As System.Data.DataRow In B300Table.Rows
                BGWorker.ReportProgress(CInt(100 * RowDb / B300Table.Rows.Count), "Running")
                RowDb += 1

                ' Per-sheet defaults, which SetAzonositok or the "Ambuláns" check may replace.
                SZEM_AZON = "0"
                EU_ADATLAP = "2"
                ELL_FORM = "1"
                KIJEL_IDO = " "
                ALLAMP = "HUN"
                TAJ = ""

                KartonSzam = row.Item("RecordKey").ToString
                Dim xmlTable As Hashtable = GetXMLAttributes(row.Item("XML1").ToString, "Record")
                Dim Napdat As String = row.Item("DateOpen").ToString

                NaploSorszam = CStr(xmlTable.Item("NAPLOSORSZAM"))
                NaploSorszam = Strings.Right(NaploSorszam, 8)
                TERKAT = CStr(xmlTable.Item("_TERKAT"))
                ORVKOD = " " + SizeStr(CStr(xmlTable.Item("ORVKOD")), 5)
                ' Appending "1" provides a default for an empty value: "" gives "1" and "2x" gives
                ' "2". A first character outside 1-4 and A also becomes "1".
                ELL_HELY = (CStr(xmlTable.Item("_ELL_HELY")) + "1").Substring(0, 1)
                If "1234A".Contains(ELL_HELY) = False Then ELL_HELY = "1"

                xmlTable = GetXMLAttributes(row.Item("XML2").ToString, "Record")
                ' A sheet keyed "Ambuláns" has no card number. It goes out as "00000", with
                ' ELL_FORM "2".
                If KartonSzam = "Ambuláns" Then
                    KartonSzam = "00000"
                    ELL_FORM = "2"
                End If

                SetAzonositok(CLng(row.Item("ROOT")), xmlTable, TERKAT, ALLAMP, EU_ADATLAP, SZEM_AZON, TAJ)
                ' The TAJ is padded to 25 characters here, against 20 in AMB and USZ. KIJEL_IDO, a
                ' single space, fills NYILATK.
                DS.Tables("B_300   ").Rows.Add(NaploSorszam, SZEM_AZON, SizeStr(TAJ, 25), "1", ORVKOD, KartonSzam, Napdat, ELL_HELY, ELL_FORM, TERKAT, ALLAMP, EU_ADATLAP, "05", "99", KIJEL_IDO)
                xmlTable.Clear()
                Rekszam += 1

                DiagnozisOK = False
                ForceError = False

                XML = NucleusApp.DBConn.GetDataXML(String.Format("Root={0} AND RecordType='Diagnozis'", row.Item("RecordID")))
                DiagnozisTable = GetXMLAllListItems(XML, "DIAGNOZIS")
                If DiagnozisTable IsNot Nothing Then
                    For Each Subrow As System.Data.DataRow In DiagnozisTable.Rows
                        BNO = Lists.ValidBNO(Subrow.Item("BNO"), True)
                        ' ELL_OK is the first character, or "0" when empty. G maps to 3 and S to
                        ' 5, and anything outside 0-6 and A-E becomes 0.
                        ELL_OK = (CStr(Subrow.Item("ELL_OK")) + "0").Substring(0, 1)
                        If ELL_OK = "G" Then ELL_OK = "3"
                        If ELL_OK = "S" Then ELL_OK = "5"
                        If "0123456ABCDE".Contains(ELL_OK) = False Then ELL_OK = "0"
                        ' Diagnoses for which Lists.ValidBNO returns an empty string are left out.
                        If BNO <> "" Then
                            DS.Tables("B_301   ").Rows.Add(NaploSorszam, ELL_OK, BNO)
                            Rekszam += 1
                            DiagnozisOK = True
                        End If
                    Next Subrow
                    DiagnozisTable.Clear()
                    DiagnozisTable.Dispose()
                End If
                ' A sheet without any usable diagnosis still gets one B_301 row with ELL_OK "0"
                ' and BNO "Z0000", so every B_300 row is followed by at least one B_301 row.
                If DiagnozisOK = False Then
                    DS.Tables("B_301   ").Rows.Add(NaploSorszam, "0", "Z0000")
                    Rekszam += 1
                    DiagnozisOK = True
                End If

                ' Tovabbkuld forms are FormData records directly under this sheet (Parent equals
                ' RecordID) within the patient root.
                Dim Tovabbkuldesek As List(Of String) = NucleusApp.DBConn.RunSqlToList(String.Format("SELECT XML From Data WHERE RecordType='FormData' AND Root={0} AND Parent={1} AND RecordKey like 'Tovabbkuld%'", row.Item("ROOT"), row.Item("RecordID")))
                For Each TovabbkuldXML As String In Tovabbkuldesek
                    xmlTable = GetXMLAttributes(TovabbkuldXML, "Record")
                    BNO = Lists.ValidBNO(xmlTable.Item("BNO"), True)
                    Dim TOV_OK As String = CStr(xmlTable.Item("_TOV_OK"))
                    Dim SURGTOV_OK As String = CStr(xmlTable.Item("_SURGTOV_OK"))
                    If String.IsNullOrEmpty(SURGTOV_OK) Then SURGTOV_OK = "0"
                    Dim Kgyk As String = CStr(xmlTable.Item("KGY_KOD"))
                    Dim TOV_ESZK As String = CStr(xmlTable.Item("_TOV_ESZK"))
                    Dim KT_UT As String = CStr(xmlTable.Item("KT_UT"))

                    ' A form counts only when TOV_OK, BNO, KGY_KOD and _TOV_ESZK are all filled.
                    ' BEUT_AZON is a constant string of 9s, and KGY_KOD is cut or padded to nine
                    ' characters.
                    If TOV_OK <> "" And BNO <> "" And Kgyk <> "" And TOV_ESZK <> "" Then
                        If Not DiagnozisOK Then ForceError = True
                        DS.Tables("B_302   ").Rows.Add(NaploSorszam, TOV_OK, "999999999999999999", BNO, SizeStr(Kgyk, 9), TOV_ESZK, SURGTOV_OK)
                        Rekszam += 1
                        ' With _TOV_ESZK "5", each comma-separated KT_UT value gets its own B_311
                        ' row padded to 11 characters: "a,b" gives two rows, and each adds to
                        ' Rekszam.
                        If TOV_ESZK = "5" And KT_UT <> "" Then
                            Dim Values As String() = KT_UT.Split(","c)
                            For Each Value As String In Values
                                DS.Tables("B_311   ").Rows.Add(NaploSorszam, SizeStr(Value, 11))
                                Rekszam += 1
                            Next
                        End If
                    End If
                    xmlTable.Clear()
                Next


                ' Printed Receptek entries of this sheet with Status above zero. DiagnozisTable is
                ' reused here as a general scratch table.
                DiagnozisTable = NucleusApp.DBConn.RunSqlToTable("SELECT RecordKey, XML FROM Data WHERE ID IN (SELECT RecordID FROM Receptek WHERE Parent = " + CStr(row.Item("RecordID")) + " AND Status > 0 AND Printed IS NOT NULL)")
                If DiagnozisTable IsNot Nothing Then
                    For Each Subrow As System.Data.DataRow In DiagnozisTable.Rows
                        Dim Kod As String = CStr(Subrow.Item("RecordKey"))
                        ' Keys starting with "0" are skipped. Keys starting with "4" are flagged
                        ' "S" and all others "G".
                        If Kod(0) = "0" Then Continue For
                        Dim GYFS_JEL As String
                        If Kod.Substring(0, 1) = "4" Then
                            GYFS_JEL = "S"
                        Else
                            GYFS_JEL = "G"
                        End If
                        BNO = Lists.ValidBNO(GetXMLAttribute(CStr(Subrow.Item("XML")), "BNO"), True)
                        Dim JOGCIM As String = GetXMLAttribute(CStr(Subrow.Item("XML")), "JOGCIM")
                        Dim MENNY As String = GetXMLAttribute(CStr(Subrow.Item("XML")), "MENNYISEG")
                        ' MENNYISEG is zero-padded to seven digits and followed by six decimal
                        ' zeros, so "3" gives "0000003.000000".
                        MENNY = SizeNumStr(MENNY, 7) + ".000000"

                        If Not DiagnozisOK Then ForceError = True
                        DS.Tables("B_303   ").Rows.Add(NaploSorszam, GYFS_JEL, "000000000000000000", SizeStr(BNO, 5), SizeStr(Kod, 9), MENNY, JOGCIM)
                        Rekszam += 1
                    Next
                    DiagnozisTable.Clear()
                    DiagnozisTable.Dispose()
                End If

                XML = NucleusApp.DBConn.GetDataXML("Root=" + row.Item("ROOT").ToString + " AND RecordType='KozgyogyEl'")
                ' KGY_SZAM is zero-padded to 13 characters. KGY_ERV must be ten characters
                ' (yyyy.MM.dd), otherwise the card number goes to the error list and blocks the
                ' whole report.
                If XML IsNot Nothing Then
                    Dim KGY_SZAM As String = SizeNumStr(GetXMLAttribute(XML, "KGY_SZAM"), 13)
                    Dim KGY_ERV As String = GetXMLAttribute(XML, "KGY_ERV")
                    If KGY_ERV.Length = 10 Then
                        KGY_ERV = KGY_ERV.Substring(0, 4) + KGY_ERV.Substring(5, 2) + KGY_ERV.Substring(8, 2)
                        If Not DiagnozisOK Then ForceError = True
                        DS.Tables("B_304   ").Rows.Add(NaploSorszam, KGY_SZAM, KGY_ERV)
                        Rekszam += 1
                    Else
                        DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + KartonSzam + " kartonszámú betegnél a közgyógyellátási adatok hibásan vannak rögzítve!")
                    End If
                End If

                ' Screening, care and OENO lists hang under the sheet (Root equals RecordID), not
                ' under the patient root as the KozgyogyEl record does.
                XML = NucleusApp.DBConn.GetDataXML("Root=" + row.Item("RecordID").ToString + " AND RecordType='Szuresek'")
                DiagnozisTable = GetXMLAllListItems(XML, "SZURES")
                If DiagnozisTable IsNot Nothing Then
                    For Each Subrow As System.Data.DataRow In DiagnozisTable.Rows
                        Dim S_KOD As String = CStr(Subrow.Item("S_KOD"))
                        ' Entries with an empty S_KOD, or one starting with "S", are not reported.
                        ' A missing BNO column or an invalid code becomes "U9990".
                        If S_KOD <> "" And Not S_KOD.StartsWith("S") Then
                            If Not DiagnozisOK Then ForceError = True
                            Dim SZURES_BNO As String
                            If Subrow.Table.Columns.Contains("BNO") Then
                                SZURES_BNO = Lists.ValidBNO(Subrow.Item("BNO"), True)
                            Else
                                SZURES_BNO = "U9990"
                            End If
                            If SZURES_BNO = "" Then SZURES_BNO = "U9990"
                            DS.Tables("B_308   ").Rows.Add(NaploSorszam, "5", S_KOD, SZURES_BNO, "0")
                            Rekszam += 1
                        End If
                    Next
                    DiagnozisTable.Clear()
                    DiagnozisTable.Dispose()
                End If

                XML = NucleusApp.DBConn.GetDataXML("Root=" + row.Item("RecordID").ToString + " AND RecordType='Gondozasok'")
                DiagnozisTable = GetXMLAllListItems(XML, "Gondozások")
                If DiagnozisTable IsNot Nothing Then
                    For Each Subrow As System.Data.DataRow In DiagnozisTable.Rows
                        Dim GondKod As String = CStr(Subrow.Item("GOND_KOD"))
                        BNO = Lists.ValidBNO(Subrow.Item("BNO"), True)
                        Dim GOND_KEZD As String = CStr(Subrow.Item("GOND_KEZD"))
                        Dim GOND_KEZD_OKA As String = CStr(Subrow.Item("GOND_KEZD_OKA"))
                        Dim GOND_VEGE As String = CStr(Subrow.Item("GOND_VEGE"))
                        Dim GOND_VEGE_OKA As String = CStr(Subrow.Item("GOND_VEGE_OKA"))

                        ' Only care codes starting with "0" are reported, cut to three characters,
                        ' and only with a start reason and a start date of at least ten
                        ' characters. A missing end date becomes "00000000" and a missing end
                        ' reason a space.
                        If GondKod.StartsWith("0") Then
                            GondKod = GondKod.Substring(0, 3)
                            If GOND_KEZD_OKA <> "" Then
                                GOND_KEZD_OKA = GOND_KEZD_OKA.Substring(0, 1)
                                If GOND_KEZD.Length > 9 Then
                                    GOND_KEZD = GOND_KEZD.Substring(0, 4) + GOND_KEZD.Substring(5, 2) + GOND_KEZD.Substring(8, 2)
                                    If GOND_VEGE_OKA <> "" Then
                                        GOND_VEGE_OKA = GOND_VEGE_OKA.Substring(0, 1)
                                    Else
                                        GOND_VEGE_OKA = " "
                                    End If
                                    If GOND_VEGE.Length > 9 Then
                                        GOND_VEGE = GOND_VEGE.Substring(0, 4) + GOND_VEGE.Substring(5, 2) + GOND_VEGE.Substring(8, 2)
                                    Else
                                        GOND_VEGE = "00000000"
                                    End If

                                    If Not DiagnozisOK Then ForceError = True
                                    DS.Tables("B_309   ").Rows.Add(NaploSorszam, "3", GondKod, BNO, GOND_KEZD, GOND_KEZD_OKA, GOND_VEGE, GOND_VEGE_OKA)
                                    Rekszam += 1
                                End If
                            End If
                        End If
                    Next
                    DiagnozisTable.Clear()
                    DiagnozisTable.Dispose()
                End If

                XML = NucleusApp.DBConn.GetDataXML("Root=" + row.Item("RecordID").ToString + " AND RecordType='OENO'")
                DiagnozisTable = GetXMLAllListItems(XML, "OENOList")
                If DiagnozisTable IsNot Nothing Then
                    For Each Subrow As System.Data.DataRow In DiagnozisTable.Rows
                        Dim OENO As String = CStr(Subrow.Item("OENO_KOD"))
                        If OENO <> "" Then
                            If Not DiagnozisOK Then ForceError = True
                            DS.Tables("B_312   ").Rows.Add(NaploSorszam, OENO)
                            Rekszam += 1
                        End If
                    Next
                    DiagnozisTable.Clear()
                    DiagnozisTable.Dispose()
                End If

                If ForceError Then
                    DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + NaploSorszam + " naplósorszámon nincs egyetlen diagnózis sem rögzítve!")
                End If
            Next row
            If Not DiagnozisTable Is Nothing Then
                DiagnozisTable.Clear()
                DiagnozisTable.Dispose()
            End If
            ' The updates run only while the error list is empty, which is checked before the
            ' no-records test below. They run here inside the builder, before RunB300JEL writes
            ' the file. Sheets get Status | 3 and today's DateClose, their documents with a
            ' FormDataRecID get Status | 1, and their printed Receptek entries get Status | 2 with
            ' today's date in FileName.
            If DS.Tables("HIBAJEGYZÉK").Rows.Count = 0 Then
                For Each row As System.Data.DataRow In B300Table.Rows
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = Status | 3, DateClose = '" + Date.Today.ToString("yyyyMMdd") + "' WHERE RecordID = " + row.Item("RecordID").ToString)
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status = Status | 1 WHERE Parent = " + row.Item("RecordID").ToString + " AND FormDataRecID is Not Null")
                    DiagnozisTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID FROM Receptek WHERE Parent = " + row.Item("RecordID").ToString + " AND Status > 0 AND Printed IS NOT NULL")
                    If DiagnozisTable IsNot Nothing Then
                        For Each Subrow As System.Data.DataRow In DiagnozisTable.Rows
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Receptek SET Status = Status | 2, FileName = '" + Date.Today.ToString("yyyyMMdd") + "' WHERE ID = " + Subrow.Item("ID").ToString)
                        Next
                        DiagnozisTable.Clear()
                        DiagnozisTable.Dispose()
                    End If
                Next
            End If
            B300Table.Clear()
            B300Table.Dispose()
        End If
        If Rekszam = 0 Then
            DS.Tables("HIBAJEGYZÉK").Rows.Add("A jelentés egyetlen rekordot sem tartalmaz!")
        Else
            ' Header fields: the registration number and the identifier cut or padded to nine, the
            ' period, the detail count zero-padded to six, a program label with the assembly
            ' version padded to 30, SOFT_VERZ, the creation time as yyyyMMddHHmmss, and JelTip.
            DS.Tables("B_300F  ").Rows.Add(SizeStr(NyilvTartSzam, 9), SizeStr(Azonosito, 9), FromDate, ToDate, SizeNumStr(Rekszam.ToString, 6),
                                           SizeStr("Nucleus GP " + My.Application.Info.Version.ToString, 30), SOFT_VERZ, Date.Now.ToString("yyyyMMddHHmmss"), JelTip)
        End If
        Return DS

    End Function

    ''' <summary>
    ''' Builds the on-call monthly data from every VizsgalatiLap card opened between the first and
    ''' last day of Period; the query has no other filter. Each card needs a ten-character birth
    ''' date in the patient's SzemAdatok. The header is added only when at least one row was
    ''' written, and cards are updated only when there was no problem and at least one row.
    ''' </summary>
    Private Function USZ(Period As String, UGYTIP As String) As System.Data.DataSet
        Dim DS As New System.Data.DataSet
        Dim FromDate As Date = CDate(Period.Substring(0, 4) + "." + Period.Substring(4, 2) + ".01")
        Dim FirstDay As String = FromDate.ToString("yyyyMMdd")
        Dim Lastday As String = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, FromDate)).ToString("yyyyMMdd")
        Dim Index As Integer = 0

        Dim DT As System.Data.DataTable = New System.Data.DataTable("HIBAJEGYZÉK")
        DT.Columns.Add("HIBA", GetType(String))
        DS.Tables.Add(DT)

        ' DateOpen is compared with BETWEEN as yyyyMMdd strings, so both ends of the month are
        ' included.
        Dim Dt1 As System.Data.DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT K.RecordID, K.ROOT, K.DateOpen FROM Kartonok AS K WHERE K.Type = 'VizsgalatiLap' AND K.DateOpen BETWEEN '" + FirstDay + "' AND '" + Lastday + "'")
        If Dt1 IsNot Nothing Then

            DT = New System.Data.DataTable("U_100F  ")
            DT.Columns.Add("INTKOD", GetType(String))
            DT.Columns.Add("UGYKOD", GetType(String))
            DT.Columns.Add("VON_IDOK", GetType(String))
            DT.Columns.Add("VON_IDOV", GetType(String))
            DT.Columns.Add("REKSZAM", GetType(String))
            DT.Columns.Add("UGY_TIP", GetType(String))
            DS.Tables.Add(DT)

            DT = New System.Data.DataTable("U_100   ")
            DT.Columns.Add("UN_SSZAM", GetType(String))
            DT.Columns.Add("ORVKOD", GetType(String))
            DT.Columns.Add("TAJ_AZON", GetType(String))
            DT.Columns.Add("PSZUL", GetType(String))
            DT.Columns.Add("PNEV", GetType(String))
            DT.Columns.Add("NAP_DAT", GetType(String))
            DT.Columns.Add("ELL_HELY", GetType(String))
            DT.Columns.Add("ELL_TIP", GetType(String))
            DT.Columns.Add("ELL_OK", GetType(String))
            DT.Columns.Add("TERKAT", GetType(String))
            DT.Columns.Add("SZEM_AZON", GetType(String))
            DT.Columns.Add("ALLAMP", GetType(String))
            DT.Columns.Add("EU_ADATLAP", GetType(String))
            DT.Columns.Add("V_DIJ", GetType(String))
            DT.Columns.Add("V_DIJ_MOD", GetType(String))
            DS.Tables.Add(DT)

            For Each row As System.Data.DataRow In Dt1.Rows
                Dim xmlTable As Hashtable
                Dim NAPLOSORSZAM As String
                Dim ELL_OK As String
                Dim ORVKOD As String
                Dim SZUL_IDO As String
                Dim PNEV As String
                Dim TAJ_AZON As String
                Dim ALLAMP As String
                Dim EU_ADATLAP As String
                Dim SZEM_AZON As String
                Dim TERKAT As String
                Dim ELL_HELY As String
                Dim ELL_TIP As String

                ' This GetDataXML overload takes the record ID as a string, unlike the Int64
                ' overload AMB uses.
                xmlTable = GetXMLAttributes(NucleusApp.DBConn.GetDataXML(row.Item("RecordID").ToString), "Record")

                ELL_OK = CType(xmlTable.Item("_ELL_OK"), String)

                NAPLOSORSZAM = CType(xmlTable.Item("NAPLOSORSZAM"), String)
                NAPLOSORSZAM = Strings.Right(NAPLOSORSZAM, 8)

                ELL_HELY = CType(xmlTable.Item("_ELL_HELY"), String)
                ELL_TIP = CType(xmlTable.Item("_ELL_TIP"), String)
                TERKAT = CType(xmlTable.Item("_TERKAT"), String)

                ' ORVKOD is five characters here, without the leading space that AMB and B300 add.
                ORVKOD = SizeStr(CType(xmlTable.Item("ORVKOD"), String), 5)
                SZEM_AZON = "0"
                EU_ADATLAP = "2"
                ALLAMP = "HUN"
                TAJ_AZON = ""

                xmlTable.Clear()

                xmlTable = GetXMLAttributes(NucleusApp.DBConn.GetDataXML(CLng(row.Item("ROOT")), "SzemAdatok"), "Record")
                PNEV = DirectCast(xmlTable.Item("CSALADI_NEV"), String) + " " + DirectCast(xmlTable.Item("KERESZTNEV"), String)

                SZUL_IDO = CType(xmlTable.Item("SZUL_IDO"), String)
                If Not String.IsNullOrEmpty(SZUL_IDO) Then
                    If SZUL_IDO.Length <> 10 Then
                        DS.Tables("HIBAJEGYZÉK").Rows.Add(PNEV + " személyi adatai hiányosak!")
                    Else
                        SZUL_IDO = SZUL_IDO.Substring(0, 4) + SZUL_IDO.Substring(5, 2) + SZUL_IDO.Substring(8, 2)
                        SetAzonositok(CLng(row.Item("ROOT")), xmlTable, TERKAT, ALLAMP, EU_ADATLAP, SZEM_AZON, TAJ_AZON)

                        Dim NAP_DAT As String = row.Item("DateOpen").ToString

                        ' Unlike AMB, the patient name, padded to 30 characters, is part of each
                        ' line.
                        DS.Tables("U_100   ").Rows.Add(NAPLOSORSZAM, ORVKOD, SizeStr(TAJ_AZON, 20), SZUL_IDO, SizeStr(PNEV, 30), NAP_DAT, ELL_HELY, ELL_TIP, ELL_OK, TERKAT, SZEM_AZON, ALLAMP, EU_ADATLAP, "05", "99")
                        Index += 1
                    End If
                Else
                    DS.Tables("HIBAJEGYZÉK").Rows.Add(PNEV + " személyi adatai hiányosak!")
                End If
                xmlTable.Clear()
            Next
            ' Any problem or an empty month leaves every card unchanged, so a later run can report
            ' the same month again.
            If (DS.Tables("HIBAJEGYZÉK").Rows.Count = 0) AndAlso (Index > 0) Then
                For Each row As System.Data.DataRow In Dt1.Rows
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = Status | 3, DateClose = '" + Date.Today.ToString("yyyyMMdd") + "' WHERE RecordID = " + row.Item("RecordID").ToString)
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status = Status | 1 WHERE Parent = " + row.Item("RecordID").ToString + " AND FormDataRecID is Not Null")
                    Dim DT1a As System.Data.DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID FROM Receptek WHERE Parent = " + row.Item("RecordID").ToString + " AND Status > 0 AND Printed IS NOT NULL")
                    If DT1a IsNot Nothing Then
                        For Each row1 As System.Data.DataRow In DT1a.Rows
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Receptek SET Status = Status | 2, FileName = '" + Date.Today.ToString("yyyyMMdd") + "' WHERE ID = " + row1.Item("ID").ToString)
                        Next
                        DT1a.Clear()
                        DT1a.Dispose()
                    End If
                Next
            End If
            Dt1.Clear()
            Dt1.Dispose()
        End If
        If Index = 0 Then
            DS.Tables("HIBAJEGYZÉK").Rows.Add("A jelentés egyetlen rekordot sem tartalmaz!")
        Else
            ' The header uses the provider identifiers as stored, without the constructor's "34"
            ' rewrite.
            DS.Tables("U_100F  ").Rows.Add(SizeStr(NucleusApp.SzolgaltatoAdatok.NyilvTartSzam, 9), SizeStr(NucleusApp.SzolgaltatoAdatok.Azonosito, 9), FirstDay, Lastday, SizeNumStr(Index.ToString, 6), UGYTIP)
        End If
        Return DS

    End Function

    ''' <summary>
    ''' Derives nationality, EU sheet flag, identifier type and identifier, in order of preference.
    ''' A proper TAJ wins: 11 characters, not "000 000 000", and TERKAT not "0E". "123 456 789"
    ''' becomes "123456789" with SZEM_AZON "1", or "2" when it starts with 6, 7 or 8. Next an EUCard
    ''' key applies, and last the stored SZEM_AZON with Person.AzonSzam.
    ''' </summary>
    Private Sub SetAzonositok(ByVal root As Long, ByVal xmlData As Hashtable, ByVal TERKAT As String, ByRef ALLAMP As String, ByRef EU_ADATLAP As String, ByRef SZEM_AZON As String, ByRef TAJ As String)
        ' The EUCard key of this patient, if one exists. It is read before the branches but used
        ' only when the TAJ test fails.
        Dim EU_TAJ As String = NucleusApp.DBConn.GetRecordKey(root, "EUCard")

        ' Always set from _ALLAMPOLGARSAG first, cut or padded to three characters. Only the EU
        ' card branch replaces it.
        ALLAMP = SizeStr(CStr(xmlData.Item("_ALLAMPOLGARSAG")), 3)
        TAJ = CStr(xmlData.Item("TAJSZAM"))
        If (TAJ <> "000 000 000") AndAlso (TAJ.Length = 11) AndAlso (TERKAT <> "0E") Then
            TAJ = TAJ.Substring(0, 3) + TAJ.Substring(4, 3) + TAJ.Substring(8, 3)
            SZEM_AZON = "1"
            If (TAJ(0) = "6") Or (TAJ(0) = "7") Or (TAJ(0) = "8") Then
                SZEM_AZON = "2"
            End If
        ElseIf EU_TAJ IsNot Nothing Then
            ' The nationality comes from the Lists entry whose Code is the key's first two
            ' characters, with quotes doubled for the SQL literal. The identifier is the key from
            ' its fifth character on.
            ALLAMP = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='EUCARD_OKOD' AND Code='" & Strings.Left(EU_TAJ, 2).Replace("'", "''") & "'"))
            TAJ = EU_TAJ.Substring(4)
            SZEM_AZON = "8"
            EU_ADATLAP = "1"
        Else
            SZEM_AZON = Strings.Left(CStr(xmlData.Item("SZEM_AZON")), 1)
            ' A stored identifier type "2" is reported as "0".
            If SZEM_AZON = "2" Then SZEM_AZON = "0"
            TAJ = Person.AzonSzam(xmlData.Item("AZON_SZ"), "")
        End If
        ' An empty identifier type falls back to "0".
        If SZEM_AZON = "" Then SZEM_AZON = "0"

    End Sub

    ''' <summary>
    ''' Builds the weekly sick-pay data for ISO week JelWeek of JelYear. It may first ask whether to
    ''' include corrections and earlier unreported items, then reads Kartonok.TappenzLap.TPJelentes
    ''' for the week. It adds one TP_TORZS row per item and a TP_FEJ header, and, in file mode with
    ''' no problem, updates each card by its JEL code. Cancelling the question returns Nothing.
    ''' </summary>
    Private Function TP(JelYear As String, JelWeek As String) As System.Data.DataSet
        Dim DS As New System.Data.DataSet
        Dim Korrekcio As Boolean = False
        Dim JelStatus As String = ""
        Dim Rekszam As Integer = 0
        Dim JEL As String
        Dim TP_NSSZ As String
        Dim TP_EL_NSSZ As String = "0000"
        Dim TAJ As String
        Dim Gondozotttaj As String
        Dim NEME As String
        Dim ELETKOR As String
        Dim BNO As String
        Dim FELV_MOD As String
        Dim TP_JELLEG As String
        Dim TP_KEZD As String
        Dim TP_VEG As String
        Dim MEGSZ_MOD As String
        Dim XML3 As String
        Dim ToDate As String
        Dim Keszdat As String
        Dim TPTorzs As Hashtable
        Dim Sor As Integer = 0
        Dim FirstDate As DateTime
        Dim LejelentetlenTP As String()

        ' Finds Monday of week 1, with Sunday counted as 7 and four added to Monday-to-Thursday
        ' values. If 1 January is a Thursday (4, becomes 11), week 1 starts 7 - 11 + 1 = -3 days
        ' from it. If it is a Friday (5), week 1 starts 3 days after it, on Monday 4 January.
        Dim IdanyWeekday As Integer = CDate(JelYear & ".01.01").DayOfWeek
        If (IdanyWeekday = 0) Then IdanyWeekday = 7
        If (IdanyWeekday <= 4) Then IdanyWeekday += 7
        FirstDate = DateAdd(DateInterval.Day, (CInt(JelWeek) * 7) - IdanyWeekday + 1, CDate(JelYear + ".01.01"))
        ' ToDate is the Sunday six days after FirstDate, as yyyyMMdd.
        ToDate = DateAdd(DateInterval.Day, 6, FirstDate).ToString("yyyyMMdd")
        Keszdat = Date.Today.ToString("yyyyMMdd")

        Dim Korrekciok As Integer
        ' The day before the week's Monday is the cutoff for earlier unreported items.
        Dim Ht_Vege As String = FirstDate.AddDays(-1).ToString("yyyyMMdd")
        Korrekciok = Kartonok.TappenzLap.Korrekciok(NucleusApp.LoggedInUser.Praxis)
        LejelentetlenTP = Kartonok.TappenzLap.Lejelentetlen(NucleusApp.LoggedInUser.Praxis, Ht_Vege)

        ' The dialog appears only when there is something extra to offer. Its result is a bit set,
        ' with -1 meaning cancel: bit 1 passes corrections to TPJelentes, and bit 2 marks every
        ' earlier unreported card.
        If Korrekciok > 0 Or LejelentetlenTP.Length > 0 Then
            Dim Jvalasz As New CheckBoxDlg
            Dim Rval As Integer = Jvalasz.ShowDialog("Táppénzes jelentés készítése", "Az aktuális heti adatokon felüli tételek", NucleusApp.GUI.DPIScale, False, {"*Korrekciós tételek szerepeltetése (" + Korrekciok.ToString + " db)", "*Korábbi, el nem küldött tételek szerepeltetése (" + LejelentetlenTP.Length.ToString + " db)"})
            Jvalasz.Dispose()
            If Rval = -1 Then Return Nothing
            If (Rval And 1) = 1 Then Korrekcio = True
            If (Rval And 2) = 2 Then
                For Each TPelleg As String In LejelentetlenTP
                    ' Sets the bit worth 64 at once, before the report is built. The update is not
                    ' undone if the report later finds problems or runs in checklist mode.
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = Status | 64 WHERE RecordID=" & TPelleg)
                Next
            End If
        End If

        Dim DT As System.Data.DataTable
        DT = New System.Data.DataTable("HIBAJEGYZÉK")
        DT.Columns.Add("HIBA", GetType(String))
        DS.Tables.Add(DT)

        DT = New System.Data.DataTable("TP_FEJ")
        DT.Columns.Add("HET", GetType(String))
        DT.Columns.Add("EV", GetType(String))
        DT.Columns.Add("SZOLG_NEV", GetType(String))
        DT.Columns.Add("SZOLG_NYILVSZAM", GetType(String))
        DT.Columns.Add("ORV_NEVE", GetType(String))
        DT.Columns.Add("ORV_PECSET", GetType(String))
        DT.Columns.Add("KESZ_IDO", GetType(String))
        DT.Columns.Add("REC_SZAM", GetType(String))
        DS.Tables.Add(DT)

        DT = New System.Data.DataTable("TP_TORZS")
        DT.Columns.Add("JEL_TIPUS", GetType(String))
        DT.Columns.Add("TP_NSSZ", GetType(String))
        DT.Columns.Add("TP_EL_NSSZ", GetType(String))
        DT.Columns.Add("TAJ", GetType(String))
        DT.Columns.Add("GY_TAJ", GetType(String))
        DT.Columns.Add("NEME", GetType(String))
        DT.Columns.Add("ELETKOR", GetType(String))
        DT.Columns.Add("BNO", GetType(String))
        DT.Columns.Add("FELV_MOD", GetType(String))
        DT.Columns.Add("TP_JELLEG", GetType(String))
        DT.Columns.Add("TP_KEZD", GetType(String))
        DT.Columns.Add("TP_VEG", GetType(String))
        DT.Columns.Add("MEGSZ_MOD", GetType(String))
        DS.Tables.Add(DT)

        Dim TPTable As System.Data.DataTable = Kartonok.TappenzLap.TPJelentes(NucleusApp.LoggedInUser.Praxis, JelYear + JelWeek, FirstDate.ToString("yyyyMMdd"), ToDate, Korrekcio)
        If TPTable IsNot Nothing Then
            For Each row As System.Data.DataRow In TPTable.Rows
                BGWorker.ReportProgress(CInt(100 * Sor / TPTable.Rows.Count), "Running")
                Sor += 1

                JEL = CStr(row.Item("JEL"))
                TPTorzs = GetXMLAttributes(CStr(row.Item("XML1")), "Record")
                TP_NSSZ = CStr(TPTorzs.Item("TPNAPLOSORSZAM"))

                TAJ = CStr(TPTorzs.Item("TAJSZAM"))
                ' Only an 11-character TAJ is reformatted, for example "123 456 789" to
                ' "123456789". Other lengths go out unchanged.
                If TAJ.Length = 11 Then TAJ = TAJ.Substring(0, 3) + TAJ.Substring(4, 3) + TAJ.Substring(8, 3)

                Gondozotttaj = CStr(TPTorzs.Item("GONDOZOTT"))
                ' With a GONDOZOTT value, the nine characters ending one before the last are kept;
                ' for a 12-character value these are characters 3 to 11. NEME and ELETKOR come
                ' from the SzemAdatok under ExtraID, and an all-zero identifier becomes nine 5s. A
                ' missing record adds an error and skips the item.
                If Not String.IsNullOrEmpty(Gondozotttaj) Then
                    Gondozotttaj = Gondozotttaj.Substring(Gondozotttaj.Length - 10, 9)
                    XML3 = NucleusApp.DBConn.GetDataXML($"Root={row.Item("ExtraID")} AND RecordType='SzemAdatok'")
                    If String.IsNullOrEmpty(XML3) Then
                        DS.Tables("HIBAJEGYZÉK").Rows.Add($"A {TP_NSSZ} táppénznaplósorszon lejelentett gondozott nem azonosítható.")
                        TPTorzs.Clear()
                        Continue For
                    End If
                    NEME = GetXMLAttribute(XML3, "NEM").Substring(0, 1)
                    ' Age in whole years at TP_DATUM: the months between birth and that date,
                    ' divided by 12 and truncated, then zero-padded to two digits. For example,
                    ' 250 months gives 20.83 and then "20".
                    ELETKOR = SizeNumStr(CStr(Fix(DateDiff(DateInterval.Month, CDate(GetXMLAttribute(XML3, "SZUL_IDO")), CDate(TPTorzs.Item("TP_DATUM"))) / 12)), 2)
                    If Gondozotttaj = "000000000" Then Gondozotttaj = "555555555"
                Else
                    ' Without GONDOZOTT, GY_TAJ is nine zeros, and NEME and ELETKOR come from the
                    ' record under the patient root.
                    Gondozotttaj = "000000000"

                    XML3 = NucleusApp.DBConn.GetDataXML("RecordType='Szemadatok' AND Root=" + CStr(row.Item("Root")))
                    NEME = GetXMLAttribute(XML3, "NEM").Substring(0, 1)
                    ELETKOR = SizeNumStr(CStr(Fix(DateDiff(DateInterval.Month, CDate(GetXMLAttribute(XML3, "SZUL_IDO")), CDate(TPTorzs.Item("TP_DATUM"))) / 12)), 2)
                End If
                BNO = Lists.ValidBNO(TPTorzs.Item("BNO"), True)
                ' FELV_MOD and TP_JELL are reported by their first character only.
                FELV_MOD = DirectCast(TPTorzs.Item("FELV_MOD"), String).Substring(0, 1)
                TP_JELLEG = DirectCast(TPTorzs.Item("TP_JELL"), String).Substring(0, 1)
                TP_KEZD = CStr(row.Item("DateOpen"))

                ' Opening items (JEL "F") and items without a closing XML get eight spaces for
                ' TP_VEG and one space for MEGSZ_MOD. Other items take DateClose and the first
                ' character of MEGSZ_MOD.
                If JEL = "F" Or IsDBNull(row.Item("XML2")) Or row.Item("XML2").ToString = "" Then
                    TP_VEG = "        "
                    MEGSZ_MOD = " "
                Else
                    TP_VEG = CStr(row.Item("DateClose"))
                    MEGSZ_MOD = GetXMLAttribute(CStr(row.Item("XML2")), "MEGSZ_MOD").Substring(0, 1)
                End If

                ' A closing item (JEL "M") whose card has bit 64 set but not bit 1 needs an "F"
                ' item with the same RecordID in this table. Otherwise the error blocks the
                ' report.
                Dim IrasBit As Integer = CInt(row.Item("Status"))
                If JEL = "M" And (IrasBit And 64) = 64 And (IrasBit And 1) = 0 Then
                    If TPTable.Select("JEL='F' AND RecordID=" + row.Item("RecordID").ToString).Length = 0 Then
                        DS.Tables("HIBAJEGYZÉK").Rows.Add("A " + TP_NSSZ + " táppénznaplósorszámnak nincs felvétel oldala lejelentve. A megszűnés nem jelenthető!")
                    End If
                End If

                ' Values follow the TP_TORZS column order, which the preview columns in RunTPJEL
                ' repeat. TP_EL_NSSZ is always "0000".
                DS.Tables("TP_TORZS").Rows.Add(JEL, TP_NSSZ, TP_EL_NSSZ, TAJ, Gondozotttaj, NEME, ELETKOR, BNO, FELV_MOD, TP_JELLEG, TP_KEZD, TP_VEG, MEGSZ_MOD)
                Rekszam += 1
                TPTorzs.Clear()
            Next row
        End If

        ' The record count is the last three characters of "000" plus the count, so 7 gives "007"
        ' and 1234 gives "234". The header is added even when TPTable is Nothing.
        DS.Tables("TP_FEJ").Rows.Add(JelWeek, JelYear, SizeStr(NucleusApp.SzolgaltatoAdatok.Nev, 50), SizeStr(NucleusApp.SzolgaltatoAdatok.Azonosito, 9), SizeStr(OrvosNev, 30), SizeStr(OrvosPecset, 5), Keszdat, Strings.Right("000" + CStr(Rekszam), 3))
        If TPTable IsNot Nothing Then
            ' Cards are updated only in file mode and only when no problem was found.
            If (Not TP_ELL.Checked AndAlso DS.Tables("HIBAJEGYZÉK").Rows.Count = 0) Then
                Dim str As String
                For Each row As System.Data.DataRow In TPTable.Rows
                    str = row.Item("JEL").ToString
                    Select Case str
                        Case "F"
                            ' 191 keeps every bit of the low byte except 64. F items lose 64, gain
                            ' 1 and store year plus week in OFileName. M items lose 64, gain 4 and
                            ' store CFileName. K items (239) lose only 16. In all three cases bits
                            ' worth 256 or more are cleared.
                            JelStatus = "(STATUS & 191) | 1, OFileName='" + JelYear + JelWeek + "'"
                        Case "M"
                            JelStatus = "(STATUS & 191) | 4, CFileName='" + JelYear + JelWeek + "'"
                        Case "K"
                            JelStatus = "STATUS & 239"
                    End Select
                    ' T items get no status change. Their Type gains the prefix "_D_" and DATEMOD
                    ' is set to today.
                    If row.Item("JEL").ToString = "T" Then
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Type='_D_'+Type, DATEMOD='" + Date.Today.ToString("yyyyMMdd") + "' WHERE RecordID = " + row.Item("RecordID").ToString)
                    Else
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Status = " + JelStatus + " WHERE RecordID = " + row.Item("RecordID").ToString)
                    End If
                Next row
            End If
            TPTable.Clear()
            TPTable.Dispose()
        End If
        Return DS

    End Function

    ''' <summary>
    ''' Makes a fixed-width text field. Nothing gives Len spaces, longer text is cut and shorter
    ''' text is padded on the right: SizeStr("AB", 4) gives "AB  " and SizeStr("ABCDE", 4) gives
    ''' "ABCD".
    ''' </summary>
    Private Function SizeStr(Str As String, Len As Integer) As String
        If Str Is Nothing Then
            Return New String(" "c, Len)
        ElseIf Str.Length >= Len Then
            Return Str.Substring(0, Len)
        Else
            Return Str.PadRight(Len)
        End If
    End Function

    ''' <summary>
    ''' Makes a fixed-width numeric field. Nothing gives Len zeros; otherwise spaces become zeros
    ''' and the value is padded with zeros on the left: "12" gives "00012" and " 7" gives "00007"
    ''' for Len 5. Longer input is not cut, so "1234567" with Len 6 stays seven characters.
    ''' </summary>
    Private Function SizeNumStr(Str As String, Len As Integer) As String
        If Str Is Nothing Then Return New String("0"c, Len)
        Return Str.Replace(" ", "0").PadLeft(Len, "0"c)
    End Function

    ''' <summary>
    ''' Opens the folder browser at the current output folder when one is set. The chosen path is
    ''' stored only when the dialog returns OK.
    ''' </summary>
    Private Sub B_KimenetiFolder_Click(sender As Object, e As EventArgs) Handles B_KimenetiFolder.Click
        FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        If KimenetiFolder.Text <> "" Then FolderBrowserDialog1.SelectedPath = KimenetiFolder.Text
        If FolderBrowserDialog1.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            KimenetiFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Sets every monthly period to the previous month, HELYKEZD to today, and the sick-pay week to
    ''' the previous ISO week.
    ''' </summary>
    Private Sub Jelentesek_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim Lastmonth As Date = DateAdd(DateInterval.Month, -1, Date.Today)
        Dim YEAR As String = Lastmonth.Year.ToString
        Dim MONTH As String = Strings.Right("00" + Lastmonth.Month.ToString, 2)
        AMBEV.Text = YEAR
        AMBHO.Text = MONTH
        BKEV.Text = YEAR
        BKHO.Text = MONTH
        HELYKEZD.Text = Date.Today.ToString("yyyyMMdd")
        EUEV.Text = YEAR
        EUHO.Text = MONTH
        B300TOLEV.Text = YEAR
        B300TOLHO.Text = MONTH
        ' A week belongs to the year of its Thursday. Moving last week's date to that Thursday
        ' (Sunday counts as 7, so AddDays(4 - 7) = -3) gives the right year for TPEV around New
        ' Year. For a Thursday, DatePart with Monday start and FirstFourDays gives the ISO week
        ' number.
        Dim Lastweek As Date = Date.Today.AddDays(-7)
        Dim Weekday As Integer = CInt(Lastweek.DayOfWeek)
        If Weekday = 0 Then Weekday = 7
        Lastweek = Lastweek.AddDays(4 - Weekday)
        TPEV.Text = Lastweek.Year.ToString
        TPHET.Text = Strings.Right("00" + DatePart(DateInterval.WeekOfYear, Lastweek, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays).ToString, 2)
        ' Without a stored eJelentés user or password for the active mode, the button stays
        ' disabled.
        If UGYELET Then
            If Program.UGY.EJELPwd = "" Or Program.UGY.EJELUser = "" Then
                B_EJEL.Enabled = False
            End If
        Else
            If Program.GP.EJELPwd = "" Or Program.GP.EJELUser = "" Then
                B_EJEL.Enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any value shorter than eight characters is replaced by "00000000". That value fails the
    ''' exact yyyyMMdd parse, so the message appears and focus returns to the box.
    ''' </summary>
    Private Sub DATUM_OnLeave(sender As Object, e As EventArgs) Handles TAJLIST_DT.Leave, HELYKEZD.Leave
        Dim Data As MaskedTextBox = CType(sender, MaskedTextBox)
        If Data.Text.Length < 8 Then Data.Text = "00000000"
        If Not Date.TryParseExact(Data.Text, "yyyyMMdd",
               System.Globalization.CultureInfo.InvariantCulture,
               DateTimeStyles.None, Nothing) Then
            MsgBox("A beírt dátum nem megfelelő!", MsgBoxStyle.Information, "Jelentések")
            Data.Focus()
        End If

    End Sub


    ''' <summary>
    ''' Accepts the current year and the five years before it. An empty box becomes the current
    ''' year.
    ''' </summary>
    Private Sub EV_OnLeave(sender As Object, e As EventArgs) Handles TPEV.Leave, B300TOLEV.Leave, BKEV.Leave, EUEV.Leave, AMBEV.Leave, B300IGEV.Leave
        Dim Data As MaskedTextBox = CType(sender, MaskedTextBox)
        If Data.Text = "" Then Data.Text = Date.Today.Year.ToString
        Dim EV As Integer = CInt(Data.Text)
        If EV < Date.Today.Year - 5 OrElse EV > Date.Today.Year Then
            MsgBox("A beírt év nem megfelelő!", MsgBoxStyle.Information, "Jelentések")
            Data.Focus()
        End If
    End Sub

    ''' <summary>
    ''' An empty box becomes "01", and a valid month is stored with two digits ("3" becomes "03").
    ''' The builders rely on this when they join year and month into yyyyMM.
    ''' </summary>
    Private Sub HO_OnLeave(sender As Object, e As EventArgs) Handles EUHO.Leave, BKHO.Leave, B300TOLHO.Leave, B300IGHO.Leave, AMBHO.Leave
        Dim Data As MaskedTextBox = CType(sender, MaskedTextBox)
        If Data.Text = "" Then Data.Text = "01"
        Dim HO As Integer = CInt(Data.Text)
        If HO < 1 OrElse HO > 12 Then
            MsgBox("A beírt hónap nem megfelelő!", MsgBoxStyle.Information, "Jelentések")
            Data.Focus()
        Else
            Data.Text = HO.ToString("00")
        End If
    End Sub

    ''' <summary>
    ''' Accepts weeks 1 to 53. In the current year no week after the current ISO week is accepted.
    ''' </summary>
    Private Sub HET_OnLeave(sender As Object, e As EventArgs) Handles TPHET.Leave
        Dim Data As MaskedTextBox = CType(sender, MaskedTextBox)
        If Data.Text = "" Then Data.Text = "01"
        Dim HET As Integer = CInt(Data.Text)
        If HET < 1 OrElse HET > 53 _
          OrElse (CInt(TPEV.Text) = Date.Today.Year And CInt(TPHET.Text) > DatePart(DateInterval.WeekOfYear, Date.Today, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)) _
          Then
            MsgBox("A beírt hét nem megfelelő!", MsgBoxStyle.Information, "Jelentések")
            Data.Focus()
        Else
            Data.Text = HET.ToString("00")
        End If
    End Sub

    ''' <summary>
    ''' Each report checkbox enables its own period fields and refreshes the text of the eJelentés
    ''' button.
    ''' </summary>
    Private Sub AMBJEL_CheckedChanged(sender As Object, e As EventArgs) Handles AMBJEL.CheckedChanged
        AMBEV.Enabled = AMBJEL.Checked
        AMBHO.Enabled = AMBJEL.Checked
        UpdateButtonText()
    End Sub

    ''' <summary>
    ''' BK reads the substitute fields HELYORV and HELYKEZD only while HELYPRAX is checked.
    ''' </summary>
    Private Sub HELYPRAX_CheckedChanged(sender As Object, e As EventArgs) Handles HELYPRAX.CheckedChanged
        HELYORV.Enabled = HELYPRAX.Checked
        HELYKEZD.Enabled = HELYPRAX.Checked
        UpdateButtonText()
    End Sub

    ''' <summary>
    ''' BKPanel, which holds further BK options, is enabled together with the period fields.
    ''' </summary>
    Private Sub BKJEL_CheckedChanged(sender As Object, e As EventArgs) Handles BKJEL.CheckedChanged
        BKEV.Enabled = BKJEL.Checked
        BKHO.Enabled = BKJEL.Checked
        BKPanel.Enabled = BKJEL.Checked
        UpdateButtonText()
    End Sub

    Private Sub EUJEL_CheckedChanged(sender As Object, e As EventArgs) Handles EUJEL.CheckedChanged
        EUEV.Enabled = EUJEL.Checked
        EUHO.Enabled = EUJEL.Checked
        UpdateButtonText()
    End Sub

    ''' <summary>
    ''' The To fields are enabled with the box, although RunB300JEL and RunUSZJEL overwrite them
    ''' from the From fields.
    ''' </summary>
    Private Sub B300JEL_CheckedChanged(sender As Object, e As EventArgs) Handles B300JEL.CheckedChanged
        B300TOLEV.Enabled = B300JEL.Checked
        B300TOLHO.Enabled = B300JEL.Checked
        B300IGEV.Enabled = B300JEL.Checked
        B300IGHO.Enabled = B300JEL.Checked
        B300IGNAP.Enabled = B300JEL.Checked
        UpdateButtonText()
    End Sub

    ''' <summary>
    ''' The checklist option is only offered while the sick-pay report is selected.
    ''' </summary>
    Private Sub TPJEL_CheckedChanged(sender As Object, e As EventArgs) Handles TPJEL.CheckedChanged
        TPEV.Enabled = TPJEL.Checked
        TPHET.Enabled = TPJEL.Checked
        TP_ELL.Enabled = TPJEL.Checked
        UpdateButtonText()
    End Sub

    ''' <summary>
    ''' With no report checked, the button only logs in. Otherwise it produces the reports and sends
    ''' them. The StartsWith("B") test switches the text from the login wording to the sending
    ''' wording only once.
    ''' </summary>
    Private Sub UpdateButtonText()
        If BKJEL.Checked = False And B300JEL.Checked = False And TPJEL.Checked = False And EUJEL.Checked = False And AMBJEL.Checked = False Then
            B_EJEL.Text = "Belépés az eJelentés rendszerbe"
        ElseIf B_EJEL.Text.StartsWith("B") Then
            B_EJEL.Text = "Jelentések feladása az eJelentés rendszeren"
        End If
    End Sub

    Private Sub B_EJEL_Click(sender As Object, e As EventArgs) Handles B_EJEL.Click

        ' An already open eJelentés form is just restored, and no report is produced.
        If Not NucleusApp.AppForms.EJelentes Is Nothing AndAlso Not NucleusApp.AppForms.EJelentes.IsDisposed Then
            NucleusApp.AppForms.EJelentes.WindowState = FormWindowState.Normal
        ElseIf BKJEL.Checked = False And B300JEL.Checked = False And TPJEL.Checked = False And EUJEL.Checked = False And AMBJEL.Checked = False Then
            NucleusApp.OpenEjelentesForm(Nothing, EJELUser, EJELPwd)
            DialogResult = System.Windows.Forms.DialogResult.OK
            Call Close()
        ElseIf KimenetiFolder.Text = "" Then
            MsgBox("Állítsa be a jelentések kimeneti könyvtárát!", MsgBoxStyle.Information, "Jelentések")
            Return
        Else
            ' From here the chain ends in NextJelentes, which opens the eJelentés form with Files.
            WithEjel = True
            StartJelentesek()
        End If

    End Sub

    ''' <summary>
    ''' Disposes the last worker when the dialog closes.
    ''' </summary>
    Private Sub Jelentesek_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Not BGWorker Is Nothing Then
            BGWorker.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Checklist mode disables the other report boxes and the eJelentés button. A box that was
    ''' already checked stays checked, so its report still runs in the chain.
    ''' </summary>
    Private Sub TP_ELL_CheckedChanged(sender As Object, e As EventArgs) Handles TP_ELL.CheckedChanged
        BKJEL.Enabled = Not TP_ELL.Checked
        EUJEL.Enabled = Not TP_ELL.Checked
        B300JEL.Enabled = Not TP_ELL.Checked
        AMBJEL.Enabled = Not TP_ELL.Checked
        B_EJEL.Enabled = Not TP_ELL.Checked
        If TP_ELL.Checked Then
            OK_Button.Text = "Ellenőrző lista készítése"
        Else
            OK_Button.Text = "Jelentéskészítés lemezre"
        End If
    End Sub
End Class
