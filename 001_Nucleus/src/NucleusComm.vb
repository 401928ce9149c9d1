' Runs a form that exchanges mail-based messages with a communicator server. A background worker
' pulls POP3 messages into the Communicator table, and UI handlers then list them, show them, and
' file them into patient archives or lab records. The "CommClientType" config selects between two
' setups: "M" and "N". CheckCommunicator must succeed on activation before any handler that uses
' the mail clients is enabled, and only "N" enables the buttons that send practice lists, lab
' requests and document requests by SMTP. Received rows carry a Status that the processors set and
' ShowDocs displays: 0 new, 1 no TAJ found, 2 TAJ not in the database, 3 attachment failure. Rows
' are deleted once they are filed. The shared _HasNew flag links the worker to PreProcessDocs and
' the list refreshes, which run on the UI thread after completion or on the next activation.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Base
Imports telroZo.Nucleus.Common.MailSupport
Imports telroZo.Nucleus.Common.XmlFunctions
Imports telroZo.Common.nedForms
Imports System.Data.SqlClient
Imports System.IO
Imports telroZo.Nucleus.Common
Imports System.Threading
Imports telroZo.Nucleus.nedRecept

Public Class NucleusComm

    ''' <summary>
    ''' Shared application object that supplies the database connection, provider and doctor data,
    ''' dialogs, and the patient-search form used throughout.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp

    ''' <summary>
    ''' Executes Communicate off the UI thread; its completed and progress events run back on the UI
    ''' thread, and IsBusy guards every start and the closing of the form.
    ''' </summary>
    Private BGWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Root of the patient chosen with B_SearchPatient; ShowDownloadable filters on it when the
    ''' per-patient option is selected, and it is 0 until a patient is picked.
    ''' </summary>
    Private Pid As Long = 0
    ''' <summary>
    ''' Created by CheckCommunicator and kept for the form's lifetime; each use connects and
    ''' disconnects around itself, and FormClosing disposes it.
    ''' </summary>
    Private POP3Clnt As POP3Client = Nothing
    ''' <summary>
    ''' Only the "N" setup creates this client, so the send handlers depend on their buttons being
    ''' enabled only after a successful check in that setup.
    ''' </summary>
    Private MailClnt As SMTPClient = Nothing
    ''' <summary>
    ''' Value of the "CommClientType" config read on activation; "M" and "N" select the config
    ''' layout in CheckCommunicator and the processing route in B_ProcDoc_Click and B_DelDoc_Click.
    ''' </summary>
    Private _CommType As String
    ''' <summary>
    ''' Server mailbox taken from the sixth CommClient field in the "N" setup; every outgoing
    ''' message is addressed to it.
    ''' </summary>
    Private _CommServerBox As String
    ''' <summary>
    ''' Set once CheckCommunicator succeeds, so later activations stop rechecking the connection.
    ''' </summary>
    Private _Valid As Boolean = False
    ''' <summary>
    ''' Set only when the "N" POP3 connection fails; after that, activation neither rechecks nor
    ''' processes new rows for this form instance.
    ''' </summary>
    Private _ConnError As Boolean = False
    ''' <summary>
    ''' Written on the worker thread when at least one message is read, and read on the UI thread to
    ''' trigger PreProcessDocs and the refreshes; it is cleared once those have run.
    ''' </summary>
    Private _HasNew As Boolean = False
    ''' <summary>
    ''' Makes the first manual receive also fill both document lists once before the worker starts.
    ''' </summary>
    Private _FirstRun As Boolean = True
    ''' <summary>
    ''' Set when the user closes the form during a receive; CommCompleted then calls Close again
    ''' after the worker has stopped.
    ''' </summary>
    Private _CloseAfterComm As Boolean = False
    ''' <summary>
    ''' Cache from lab test code to display name, filled from Lists on first use by
    ''' ProcessDoc_MedSol and extended with codes it has not seen.
    ''' </summary>
    Private _MedSolLab As Dictionary(Of String, String) = Nothing

    Public Sub New()

        InitializeComponent()

        ' The worker is created in code, so its three events are attached here rather than by the
        ' designer.
        AddHandler BGWorker.RunWorkerCompleted, AddressOf CommCompleted
        AddHandler BGWorker.ProgressChanged, AddressOf DisplayProgress
        AddHandler BGWorker.DoWork, AddressOf Communicate
    End Sub

    ''' <summary>
    ''' Loads the MedSolLab entries of Lists into the cache. The dictionary is created before the
    ''' null check, so a query returning Nothing leaves an empty cache, and every code then gets
    ''' added as unknown. Dictionary.Add throws if the list holds the same Code twice.
    ''' </summary>
    Private Sub InitMedSolLabKodok()
        Dim rs As DataTable
        Dim row As DataRow

        rs = NucleusApp.DBConn.RunSqlToTable("SELECT Code, Value FROM Lists WHERE Name='MedSolLab'")
        _MedSolLab = New Dictionary(Of String, String)
        If rs IsNot Nothing Then
            For Each row In rs.Rows
                _MedSolLab.Add(row(0), row(1))
            Next
            rs.Clear()
            rs.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Column widths are fractions of each list's width at load time. ID columns get width 0 so
    ''' that they carry the database key invisibly. Handlers read SubItems by position: in
    ''' ReceivedDocs, 1 is the ID, 2 the received time, 3 the type and 4 the title.
    ''' </summary>
    Private Sub NucleusComm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ReceivedDocs.EnableSortOnColumnClick()
        ReceivedDocs.Columns.Add("*", CInt(ReceivedDocs.Width * 0.04), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("ID", 0, HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Fogadva", CInt(ReceivedDocs.Width * 0.18), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Típus", CInt(ReceivedDocs.Width * 0.14), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Dokumentum címe", CInt(ReceivedDocs.Width * 0.5), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Státusz", CInt(ReceivedDocs.Width * 0.1), HorizontalAlignment.Left)

        LabRequests.EnableSortOnColumnClick()
        LabRequests.Columns.Add("*", CInt(LabRequests.Width * 0.063), HorizontalAlignment.Left)
        LabRequests.Columns.Add("ID", 0, HorizontalAlignment.Left)
        LabRequests.Columns.Add("Név (Szül.idő)", CInt(LabRequests.Width * 0.47), HorizontalAlignment.Left)
        LabRequests.Columns.Add("Dátum", CInt(LabRequests.Width * 0.21), HorizontalAlignment.Left)
        LabRequests.Columns.Add("Státusz", CInt(LabRequests.Width * 0.2), HorizontalAlignment.Left)

        DownloadableDocs.EnableSortOnColumnClick()
        DownloadableDocs.Columns.Add("ID", 0, HorizontalAlignment.Left)
        DownloadableDocs.Columns.Add("Dátum", CInt(DownloadableDocs.Width * 0.11), HorizontalAlignment.Left)
        DownloadableDocs.Columns.Add("Név (Szül.idő)", CInt(DownloadableDocs.Width * 0.28), HorizontalAlignment.Left)
        DownloadableDocs.Columns.Add("Dokumentum tipusa", CInt(DownloadableDocs.Width * 0.17), HorizontalAlignment.Left)
        DownloadableDocs.Columns.Add("Dokumentum címe", CInt(DownloadableDocs.Width * 0.4), HorizontalAlignment.Left)

        ' The last-action timestamps live in config and are shown in these labels. The label text
        ' then acts as state: SendPraxis parses LastSendPrax.Text, and B_AddPaci is enabled only
        ' when that text is non-empty.
        LastSendPrax.Text = NucleusApp.DBConn.GetConfig("LastSendPrax")
        LastSendLab.Text = NucleusApp.DBConn.GetConfig("LastSendLab")
        LastReqPacDoc.Text = NucleusApp.DBConn.GetConfig("LastReqPacDoc")
        LastGetDocs.Text = NucleusApp.DBConn.GetConfig("LastGetDocs")

    End Sub

    ''' <summary>
    ''' Sends a full list when no earlier send is recorded, otherwise a change list since the
    ''' recorded send.
    ''' </summary>
    Private Sub B_SendPrax_Click(sender As System.Object, e As System.EventArgs) Handles B_SendPrax.Click
        Dim sends As String
        Dim sendevent As String

        If NucleusApplication.ShowYesNoQuestion("Praxis lista szinkronizálása",
                                                "Biztos, hogy elíndítja a praxis paciens lista szinkornizálását?",
                                                Me) Then

            If LastSendPrax.Text = "" Then
                sendevent = "ZNDF"
                sends = ""
            Else
                sendevent = "ZNDR"
                ' LastSendPrax holds "yyyy.MM.dd HH:mm", so characters 0-3, 5-6 and 8-9 join into
                ' yyyyMMdd; SendPraxis recomputes the same value itself when root is 0.
                sends = LastSendPrax.Text.Substring(0, 4) + LastSendPrax.Text.Substring(5, 2) + LastSendPrax.Text.Substring(8, 2)
            End If
            SendPraxis(sendevent, sends, 0)
        End If
    End Sub

    ''' <summary>
    ''' Builds an XML patient list and mails it to the server mailbox with subject "PacList". "ZNDF"
    ''' selects every card with Status 1. Otherwise, a positive root selects the cards of one
    ''' patient (used by B_AddPaci_Click), and root 0 selects cards opened or closed since the
    ''' recorded last send. Only a successful send moves the recorded timestamp, so a failed change
    ''' list is rebuilt from the same point next time.
    ''' </summary>
    Private Sub SendPraxis(msgtype As String, changedate As String, root As Long)
        Dim sqlQry As String = "SELECT T.TAJ, K.DateOpen, K.DateClose, K.Status FROM Taj T INNER JOIN Kartonok K ON T.ROOT=K.Root AND K.Type Like 'Törzskarton%' WHERE "
        Dim rs As DataTable
        Dim TAJ, eventTime, eventType As String
        Dim outxml As New System.Text.StringBuilder(256)

        If msgtype = "ZNDF" Then
            sqlQry += "K.Status=1"
        Else
            If root > 0 Then
                sqlQry += "K.Root=" + root.ToString
            Else
                changedate = LastSendPrax.Text.Substring(0, 4) + LastSendPrax.Text.Substring(5, 2) + LastSendPrax.Text.Substring(8, 2)
                ' The OR is not bracketed, so in this branch the whole WHERE is the two date
                ' comparisons.
                sqlQry += "K.DateOpen>='" + changedate + "' OR K.DateClose>='" + changedate + "'"
            End If
        End If

        ' A Nothing result is reported as "nothing to send" and no mail goes out; the form is
        ' disabled only while the message is built and sent.
        rs = NucleusApp.DBConn.RunSqlToTable(sqlQry)
        If rs Is Nothing Then
            CommStatus.Text = "Nincs küldendő adat"
        Else
            Me.Enabled = False
            Cursor.Current = Cursors.WaitCursor

            ' The XML declares windows-1250; the provider name passes through StrToXmlStr, while
            ' the other attributes are inserted as they are.
            outxml.Append("<?xml version=""1.0"" encoding=""windows-1250""?>" +
                          "<Praxis PRAXIS_AZON=""" + NucleusApp.SzolgaltatoAdatok.Azonosito + """ PRAXIS_NEV=""" + StrToXmlStr(NucleusApp.SzolgaltatoAdatok.Nev) +
                          """ ORVOS_PECSET=""" + GP.OrvosAdatok.PecsetSzam + """ ORVOS_NEV=""" + GP.OrvosAdatok.Nev +
                          """ EVENT=""" + msgtype + """>")

            For Each row As DataRow In rs.Rows
                ' A full list marks every patient as joining ("I"). In a change list, Status 0 or
                ' 1 gives "I" and any other status gives "O", and that choice also decides whether
                ' DateOpen or DateClose becomes the event time.
                If msgtype = "ZNDF" Then
                    eventType = "I"
                Else
                    If row(3).ToString = "0" Then
                        eventType = "I"
                    Else
                        If row(3).ToString = "1" Then
                            eventType = "I"
                        Else
                            eventType = "O"
                        End If
                    End If
                End If
                If eventType <> "-" Then
                    TAJ = CStr(row(0))
                    ' TAJ values are stored as "ddd ddd ddd"; joining characters 0-2, 4-6 and 8-10
                    ' drops the separators, so "123 456 789" becomes "123456789".
                    TAJ = TAJ.Substring(0, 3) + TAJ.Substring(4, 3) + TAJ.Substring(8, 3)
                    If eventType = "I" Then
                        eventTime = row(1).ToString
                    Else
                        eventTime = row(2).ToString
                    End If
                    outxml.Append("<Patient TAJ=""" + TAJ + """ EGYEB_AZON="""" VALT_TIP=""" + eventType + """ DATE=""" + eventTime + """ />")
                End If
            Next
            outxml.Append("</Praxis>")
            rs.Clear()
            rs.Dispose()

            ' The mail client receives the text as a Char array; the builder is emptied straight
            ' after the copy.
            Dim mailchars As Char() = outxml.ToString.ToCharArray
            outxml.Remove(0, outxml.Length)

            MailClnt.Connect()
            Dim sent As Boolean = MailClnt.SendMail(_CommServerBox, "PacList", mailchars)
            MailClnt.DisConnect()
            If sent Then
                LastSendPrax.Text = Now.ToString("yyyy.MM.dd HH:mm")
                NucleusApp.DBConn.SetConfig("LastSendPrax", LastSendPrax.Text)
                CommStatus.Text = "Üzenet elküldve"
            Else
                CommStatus.Text = "Hiba az üzenet elküldsése közben"
            End If

            Cursor.Current = Cursors.Arrow
            Me.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' A running receive cannot simply be dropped. The close is cancelled and cancellation is
    ''' requested, and CommCompleted reissues Close when the worker ends. That second pass finds
    ''' IsBusy false and releases the worker and both clients.
    ''' </summary>
    Private Sub NucleusComm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        If BGWorker.IsBusy Then
            BGWorker.CancelAsync()
            _CloseAfterComm = True
            e.Cancel = True
            Return
        End If
        BGWorker.Dispose()
        If MailClnt IsNot Nothing Then
            MailClnt.DisConnect()
            MailClnt.Dispose()
        End If
        If POP3Clnt IsNot Nothing Then
            POP3Clnt.DisConnect()
            POP3Clnt.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Creates and tests the mail clients from the pipe-separated "CommClient" config and returns
    ''' whether the setup is usable; on failure it writes the error text to CommStatus. A test
    ''' passes when a connection can fetch a mail count of zero or more. Both clients are left
    ''' disconnected on return, so each later use must call Connect.
    ''' </summary>
    Private Function CheckCommunicator() As Boolean
        Dim Good As Boolean = False
        Dim cfg As String()
        Dim mailcount As Integer
        Dim errmsg As String = "Az kommunikátor szerver beállításai nem megfelelőek!"

        Select Case _CommType
            ' "M" needs exactly five fields with the first four non-empty. Field 1 is parsed as
            ' the integer argument, and "+" in field 4 turns on the SSL flag; a non-numeric field
            ' 1 makes CInt throw.
            Case "M"
                If POP3Clnt Is Nothing Then
                    cfg = NucleusApp.DBConn.GetConfig("CommClient").Split("|")
                    If cfg.Length = 5 AndAlso cfg(0) <> "" AndAlso cfg(1) <> "" AndAlso cfg(2) <> "" AndAlso cfg(3) <> "" Then
                        Dim portno As Integer
                        Dim ssl As Boolean = False

                        If cfg(4) = "+" Then ssl = True
                        POP3Clnt = New POP3Client(cfg(0), CInt(cfg(1)), ssl, cfg(2), cfg(3))
                        ' Here portno holds the mail count; it stays -1 when Connect fails, which
                        ' is what marks the test as failed.
                        portno = -1
                        Me.Enabled = False
                        Cursor.Current = Cursors.WaitCursor
                        If POP3Clnt.Connect Then portno = POP3Clnt.GetMailCount()

                        If portno > -1 Then
                            Good = True
                        Else
                            errmsg = POP3Clnt.ErrMsg
                            If POP3Clnt.IsConnected Then POP3Clnt.DisConnect()
                            POP3Clnt.Dispose()
                            POP3Clnt = Nothing
                        End If
                        Cursor.Current = Cursors.Arrow
                        Me.Enabled = True
                    End If
                Else
                    Good = True
                End If
                If POP3Clnt IsNot Nothing AndAlso POP3Clnt.IsConnected Then POP3Clnt.DisConnect()
            ' "N" needs exactly six non-empty fields. Field 1 feeds the POP3 client and field 2
            ' the SMTP client as integers, fields 3 and 4 go to both clients, and field 5 is the
            ' server mailbox. The config is reread on each check, so the mailbox follows config
            ' changes even when the clients already exist.
            Case "N"
                mailcount = -1
                cfg = NucleusApp.DBConn.GetConfig("CommClient").Split("|")
                If cfg.Length = 6 AndAlso cfg(0) <> "" AndAlso cfg(1) <> "" AndAlso cfg(2) <> "" AndAlso cfg(3) <> "" AndAlso cfg(4) <> "" AndAlso cfg(5) <> "" Then
                    _CommServerBox = cfg(5)
                    If POP3Clnt Is Nothing Then
                        POP3Clnt = New POP3Client(cfg(0), CInt(cfg(1)), False, cfg(3), cfg(4))
                    End If
                    Me.Enabled = False
                    Cursor.Current = Cursors.WaitCursor
                    If POP3Clnt.Connect Then
                        mailcount = POP3Clnt.GetMailCount()
                    Else
                        ' This is the only place _ConnError is set, which stops further automatic
                        ' checks in NucleusComm_Activated.
                        _ConnError = True
                    End If

                    ' A failed POP3 test drops that client so Good stays false, but the SMTP test
                    ' still runs and overwrites errmsg if it also fails.
                    If mailcount = -1 Then
                        errmsg = POP3Clnt.ErrMsg
                        If POP3Clnt.IsConnected Then POP3Clnt.DisConnect()
                        POP3Clnt.Dispose()
                        POP3Clnt = Nothing
                    End If

                    Cursor.Current = Cursors.Arrow
                    Me.Enabled = True

                    If MailClnt Is Nothing Then
                        MailClnt = New SMTPClient(cfg(0), CInt(cfg(2)), False, cfg(3), cfg(4), cfg(3))
                    End If
                    If Not MailClnt.Connect Then
                        errmsg = "Csatlakozás a Nucleus kommunikátor szerverhez nem sikerült."
                        MailClnt.Dispose()
                        MailClnt = Nothing
                    End If
                End If
                If POP3Clnt IsNot Nothing AndAlso POP3Clnt.IsConnected Then POP3Clnt.DisConnect()
                If MailClnt IsNot Nothing AndAlso MailClnt.IsConnected Then MailClnt.DisConnect()
                ' "N" is usable only when both clients survived their tests.
                If MailClnt IsNot Nothing AndAlso POP3Clnt IsNot Nothing Then Good = True
            Case Else
        End Select
        If Not Good Then
            CommStatus.Text = errmsg
        End If

        Return Good
    End Function

    ''' <summary>
    ''' Runs the connection check on each activation until it succeeds, then enables the buttons for
    ''' the setup; the sending buttons are enabled only for "N". It also processes messages the
    ''' worker fetched while another window was active, because CommCompleted leaves _HasNew set in
    ''' that case.
    ''' </summary>
    Private Sub NucleusComm_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated

        If Not _Valid AndAlso Not _ConnError Then
            CommStatus.Text = "Kapcsolat ellenőrzése..."
            _CommType = NucleusApp.DBConn.GetConfig("CommClientType")
            If CheckCommunicator() Then
                _Valid = True
                CommStatus.Text = "Kapcsolat rendben"
                B_GetDocs.Enabled = True
                If _CommType = "N" Then
                    B_SendPrax.Enabled = True
                    B_AddPaci.Enabled = (LastSendPrax.Text <> "")
                    B_SendLab.Enabled = True
                    B_ReqPacDoc.Enabled = True
                End If
            End If
        End If
        ' Skipped while a receive is running, since CommCompleted will handle the new rows itself.
        If Not _ConnError AndAlso _HasNew AndAlso Not BGWorker.IsBusy Then
            Cursor.Current = Cursors.WaitCursor
            PreProcessDocs()
            ShowDocs()
            ShowDownloadable()
            _HasNew = False
            Cursor.Current = Cursors.Arrow
        End If

    End Sub

    ''' <summary>
    ''' This button and Timer1_Tick start the same receive. CommandPanel stays disabled until
    ''' CommCompleted enables it again, which prevents processing or deleting while rows are being
    ''' inserted.
    ''' </summary>
    Private Sub B_GetDocs_Click(sender As System.Object, e As System.EventArgs) Handles B_GetDocs.Click

        If _FirstRun Then
            ShowDocs()
            ShowDownloadable()
            _FirstRun = False
        End If
        If Not BGWorker.IsBusy Then
            DocPanel.Visible = True
            LaborPanel.Visible = False
            CommandPanel.Enabled = False
            CommStatus.Text = "Adatok fogadása..."

            BGWorker.WorkerReportsProgress = True
            BGWorker.WorkerSupportsCancellation = True
            CommProgress.Value = 0
            BGWorker.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It reads the POP3 messages from the highest number down to 1 and
    ''' inserts each one as a Communicator row with Status 0 for later processing. The UI is reached
    ''' only through ReportProgress. e.Result carries a status text that CommCompleted shows; the
    ''' exact success text also updates LastGetDocs.
    ''' </summary>
    Private Sub Communicate(ByVal sender As System.ComponentModel.BackgroundWorker, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim Mailcount, i, pos, progr As Integer
        Dim MailUID, msgsubject, sendtype, sender_email As String
        Dim hdr As MailHeader
        Dim abort As Boolean = False
        Dim sendstr As String

        _HasNew = False

        If Not POP3Clnt Is Nothing Then

            ' The Source value later tells ShowDocs whether to parse the subject as a structured
            ' "LAB|" or "DOC|" code or to show it as it is.
            If _CommType = "N" Then
                sendstr = "NucleusCom"
            Else
                sendstr = "Mail"
            End If

            If POP3Clnt.Connect() Then
                Mailcount = POP3Clnt.GetMailCount()
            Else
                e.Result = POP3Clnt.ErrMsg
                abort = True
            End If

            ' When Connect fails, Mailcount stays 0 and abort is set, so the loop body does not
            ' run.
            i = Mailcount
            Do While Not sender.CancellationPending AndAlso i > 0 AndAlso Not abort
                ' Set on the first message, before any read check, so even a failed read leads to
                ' preprocessing and a refresh afterwards.
                _HasNew = True
                ' CancellationPending was just tested by the loop condition, so this branch runs
                ' only if cancellation arrives between the two checks.
                If sender.CancellationPending Then
                    e.Cancel = True
                    POP3Clnt.DisConnect()
                Else
                    ' Percentage of messages handled so far; with 3 messages, i = 3, 2, 1 gives
                    ' 33, 67 (66.67 rounded by CInt) and 100.
                    progr = CInt(((Mailcount - i + 1) * 100) / Mailcount)

                    MailUID = POP3Clnt.GetMail(i, True)

                    If MailUID.Length > 1000000 Then ' Kell egy biztonsági korlátot jelentő méretet definiálni. Ez aktuálisan 1 MByte.
                        MailUID = MailUID.Substring(0, 1000000)
                    End If

                    If String.IsNullOrEmpty(MailUID) Then
                        e.Result = POP3Clnt.ErrMsg
                        abort = True
                    Else
                        ' The first blank line separates headers from body. The header text passed
                        ' to DecodeHeader runs to one character past that point, and the stored
                        ' body starts after the four CR/LF characters.
                        pos = MailUID.IndexOf(vbCrLf + vbCrLf)
                        If pos = -1 Then
                            e.Result = "Hibás mail formátum!"
                            abort = True
                        Else
                            hdr = POP3Client.DecodeHeader(MailUID.Substring(0, pos + 1))
                            sender_email = hdr.From.Replace("<", "").Replace(">", "")
                            ' The sender address, with angle brackets removed, selects the type
                            ' code. One fixed address maps to "LAB", another to "PLB", and any
                            ' other sender to "???". These codes later choose the processor in
                            ' B_ProcDoc_Click and the viewer in ReceivedDoc_MouseDoubleClick.
                            If sender_email = "results@lab-one.example" Then
                                sendtype = "LAB"
                            Else
                                If sender_email = "results@lab-two.example" Then
                                    sendtype = "PLB"
                                Else
                                    sendtype = "???" ' Nem kezelt típusú email érkezett
                                End If
                            End If

                            msgsubject = hdr.Subject

                            ' Time records the moment of receipt, not the mail's own date;
                            ' processors that get a date from the list use the first ten
                            ' characters of this value.
                            NucleusApp.DBConn.RunParametricSql(
                                "INSERT INTO Communicator (Source,Time,Type,Status,Subject,Message) Values(@Source,@Time,@Type,@Status,@Subject,@Message)",
                                "@Source", sendstr, "@Time", Date.Now, "@Type", sendtype, "@Status", 0, "@Subject", msgsubject, "@Message", MailUID.Substring(pos + 4))
                        End If
                    End If

                    BGWorker.ReportProgress(progr, Nothing)
                    i -= 1
                End If
            Loop

            POP3Clnt.DisConnect()

            ' A read error earlier has already put the client's error text into e.Result, and that
            ' text is kept.
            If Not abort Then e.Result = "Adatok fogadása kész"
        Else
            e.Result = "Kommunikátor nincs konfigurálva"
        End If

    End Sub

    ''' <summary>
    ''' Lists lab request documents that do not yet have bit 16 set, oldest first. Bit 16 is set by
    ''' manual sending, by removal, and by ProcessDoc_MedSol once results arrive. Bits 2, 4 and 8
    ''' hold the send state: 0 new, 2 sending, 6 confirmed, 14 failed. For example, a request at 2
    ''' that gets a non-"AA" acknowledgement becomes 2 | 12 = 14.
    ''' </summary>
    Private Sub ShowLabs()
        Dim rs As DataTable
        Dim row As DataRow
        Dim LabRecord As String()
        Dim li As ListViewItem
        Dim i As Integer
        Const sqlstr As String = "SELECT D.ReportRecordID, D2.RecordKey, D.Created, D.Status " &
                                  "FROM Dokumentumok D INNER JOIN Data D2 ON D.Root = D2.Root AND D2.RecordType='SzemAdatok' " &
                                  "WHERE ReportName='NKKLabkeroUj' AND Status & 16 = 0 ORDER BY D.Created"

        Cursor.Current = Cursors.WaitCursor

        rs = NucleusApp.DBConn.RunSqlToTable(sqlstr)

        If rs IsNot Nothing Then
            LabRequests.BeginUpdate()
            LabRequests.Items.Clear()
            ReDim LabRecord(4)
            For Each row In rs.Rows
                i = 0
                LabRecord(0) = ""
                LabRecord(1) = CStr(row("ReportRecordID"))
                LabRecord(2) = CStr(row("RecordKey"))
                LabRecord(3) = DirectCast(row("Created"), DateTime).ToString("yyyy.MM.dd")
                ' The colour index follows the state: grey while sending, green when confirmed,
                ' red when failed, and default for new rows.
                Select Case DirectCast(row("Status"), Int32) And 14
                    Case 0
                        LabRecord(4) = "Új"
                    Case 2
                        LabRecord(4) = "Feladás alatt"
                        i = 1
                    Case 6
                        LabRecord(4) = "Feladva"
                        i = 2
                    Case 14
                        LabRecord(4) = "Sikertelen feladás"
                        i = 3
                    Case Else
                        LabRecord(4) = " "
                End Select
                li = New ListViewItem(LabRecord)
                If i = 1 Then
                    li.ForeColor = Color.DarkGray
                End If

                If i = 2 Then
                    li.ForeColor = Color.Green
                End If

                If i = 3 Then
                    li.ForeColor = Color.Red
                End If

                LabRequests.Items.Add(li)
            Next
            LabRequests.EndUpdate()
            rs.Clear()
            rs.Dispose()
        Else
            LabRequests.Items.Clear()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Fills ReceivedDocs with Communicator rows whose Status is below 9, excluding type RSS, in
    ''' order of receipt. For "NucleusCom" rows the structured subject is turned into a readable
    ''' type and title. For other sources the subject becomes the title and the type column keeps
    ''' the raw "LAB", "PLB" or "???" code, which ReceivedDoc_MouseDoubleClick, B_ProcDoc_Click and
    ''' B_AddToPac_Click all test.
    ''' </summary>
    Private Sub ShowDocs()
        Dim rs As DataTable
        Dim row As DataRow
        Dim DocRecord As String()
        Dim DocStr As String
        Dim li As ListViewItem
        Const sqlstr As String = "SELECT [ID],[Source],[Time],[Type],[Status],[Subject] FROM Communicator WHERE Type<>'RSS' AND STATUS<9 ORDER BY [Time]"

        rs = NucleusApp.DBConn.RunSqlToTable(sqlstr)

        ReDim DocRecord(5)
        If rs IsNot Nothing Then
            ReceivedDocs.BeginUpdate()
            ReceivedDocs.Items.Clear()

            For Each row In rs.Rows
                DocRecord(0) = ""
                DocRecord(1) = CStr(row("ID"))
                DocRecord(2) = DirectCast(row("Time"), DateTime).ToString("yyyy.MM.dd HH:mm")

                If row("Source").ToString = "NucleusCom" Then
                    Dim kezd As String
                    Dim taj11 As String
                    Dim subjParts As String()
                    Dim intezm As String

                    DocStr = Nothing
                    Select Case Strings.Left(row("Subject").ToString, 3)
                        ' A "LAB|<id>" subject carries the Data ID of the original request; that
                        ' ID leads to the patient's SzemAdatok RecordKey, which is shown as the
                        ' title.
                        Case "LAB"
                            DocRecord(3) = "Laboreredmény"

                            subjParts = row("Subject").ToString.Split("|")
                            If subjParts.Length > 1 Then
                                DocStr = CStr(NucleusApp.DBConn.RunScalarQry("SELECT D2.RecordKey FROM Data D1 INNER JOIN Data D2 ON D1.Root=D2.Root AND D2.RecordType='SzemAdatok' WHERE D1.ID=" + Val(subjParts(1)).ToString))
                            End If

                        ' A "DOC|<TAJ>|<institution code>|<title>|..." subject shows the patient
                        ' key and institution name. The first two characters of the document title
                        ' choose the class, and titles of two characters or fewer show "?".
                        Case "DOC"
                            subjParts = row("Subject").ToString.Split("|")
                            If subjParts.Length > 3 Then
                                taj11 = TAJ.ToTaj11(subjParts(1))
                                kezd = CStr(NucleusApp.DBConn.RunScalarQry("SELECT D.RecordKey FROM TAJ T INNER JOIN Data D ON T.Root=D.Root AND D.RecordType='SzemAdatok' WHERE T.TAJ='" + taj11.Replace("'", "''") + "'"))

                                intezm = CStr(NucleusApp.DBConn.RunScalarQry("SELECT INTEZMENY+', '+KGY_NEV FROM Intezmenyek WHERE KGY_KOD='" + subjParts(2).Replace("'", "''") + "'"))

                                DocStr = kezd + " - " + intezm

                                If subjParts(3).Length > 2 Then
                                    Select Case subjParts(3).Substring(0, 2)
                                        Case "CS"
                                            DocRecord(3) = "Ambulánslap"
                                        Case "C1"
                                            DocRecord(3) = "Adatlap"
                                        Case "C5"
                                            DocRecord(3) = "Kórlap"
                                        Case "DL"
                                            DocRecord(3) = "Zárójelentés"
                                        Case "RS"
                                            DocRecord(3) = "Lelet"
                                        Case Else
                                            DocRecord(3) = "?"
                                    End Select
                                Else
                                    DocRecord(3) = "?"
                                End If
                            Else
                                ' A "DOC" subject with fewer than four fields gets the generic
                                ' class and, with DocStr still Nothing, an empty title.
                                DocRecord(3) = "Egyéb dokumentum"
                            End If

                        Case Else
                            DocRecord(3) = "?"

                    End Select
                    DocRecord(4) = DocStr
                Else
                    DocRecord(4) = CStr(row("Subject"))
                    ' Subjects starting with this prefix are shown as lab results, matching the
                    ' prefix that B_ProcDoc_Click and the double-click handler send to
                    ' ProcessDoc_IxLabor.
                    If DocRecord(4).StartsWith("infomIx Ixnet") Then
                        DocRecord(3) = "Laborlelet"
                    Else
                        DocRecord(3) = CStr(row("Type"))
                    End If
                End If

                ' Status codes come from the processors: 0 new, 1 no TAJ found in the message, 2
                ' TAJ found but not in the database, 3 attachment missing or not decodable.
                Select Case DirectCast(row("Status"), Integer)
                    Case 0
                        DocRecord(5) = "Új"
                    Case 1
                        DocRecord(5) = "TAJ nem található"
                    Case 2
                        DocRecord(5) = "Ismeretlen TAJ"
                    Case 3
                        DocRecord(5) = "Csatolmány hiba"
                    Case Else
                        DocRecord(5) = " "
                End Select
                li = New ListViewItem(DocRecord)
                ReceivedDocs.Items.Add(li)
            Next

            ReceivedDocs.EndUpdate()
            rs.Clear()
            rs.Dispose()
        Else
            ReceivedDocs.Items.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Lists Eletut entries created from communicator notices (Source 'Comm', Type 'DOC'). In "new"
    ''' mode it shows those dated within the last seven days, otherwise those belonging to patient
    ''' Pid. The hidden column 0 holds the Title, which DownloadableDocs_DoubleClick sends as the
    ''' request key. Entries whose Type was changed to '_DOC' by filing or deleting drop out of this
    ''' list.
    ''' </summary>
    Private Sub ShowDownloadable()
        Dim sqlQry As String = "SELECT E.FromDt, E.ToDt, D.RecordKey, E.Title, E.Int_nev " & _
                               "FROM Data D INNER JOIN Eletut E ON D.Root = E.Root AND D.RecordType='SzemAdatok' " & _
                               "WHERE E.Source='Comm' AND Type='DOC'"
        Dim rs As DataTable
        Dim row As DataRow
        Dim DocRecord(4) As String
        Dim li As ListViewItem

        If RB_UJ.Checked Then
            sqlQry += " AND FromDt>DateAdd(d,-7,GetDate())"
        Else
            sqlQry += " AND E.Root=" + Pid.ToString
        End If

        sqlQry += " ORDER BY E.FromDt DESC"
        rs = NucleusApp.DBConn.RunSqlToTable(sqlQry)

        If rs IsNot Nothing Then
            DownloadableDocs.BeginUpdate()
            DownloadableDocs.Items.Clear()

            For Each row In rs.Rows

                ' Entries lacking a Title or an institution name are skipped; the first two
                ' characters of the title choose the document class as in ShowDocs.
                If Not IsDBNull(row("Title")) And Not IsDBNull(row("Int_nev")) Then
                    DocRecord(0) = CStr(row("Title"))
                    DocRecord(1) = DirectCast(row("FromDt"), DateTime).ToString("yyyy.MM.dd")
                    DocRecord(2) = CStr(row("RecordKey"))
                    Select Case row("Title").ToString.Substring(0, 2)
                        Case "CS"
                            DocRecord(3) = "Ambulánslap"
                        Case "C1"
                            DocRecord(3) = "Adatlap"
                        Case "C5"
                            DocRecord(3) = "Kórlap"
                        Case "DL"
                            DocRecord(3) = "Zárójelentés"
                        Case "RS"
                            DocRecord(3) = "Lelet"
                        Case Else
                            DocRecord(3) = "???"
                    End Select

                    DocRecord(4) = CStr(row("Int_nev"))
                    li = New ListViewItem(DocRecord)
                    ' A set ToDt means the document has already been requested, matching the grey
                    ' that DownloadableDocs_DoubleClick applies right after a request.
                    If Not IsDBNull(row("ToDt")) Then
                        li.BackColor = Color.LightGray
                    End If
                    DownloadableDocs.Items.Add(li)
                End If

            Next
            DownloadableDocs.EndUpdate()
            rs.Clear()
            rs.Dispose()
        Else
            DownloadableDocs.Items.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Removes every CRLF CRLF "." sequence and then all remaining CRLFs, so a line-wrapped base64
    ''' mail body decodes as one string. Any exception yields "", which callers then split into a
    ''' single empty field.
    ''' </summary>
    Private Function DecodeBase64(base64string As String, enc As System.Text.Encoding) As String
        Dim decoded As String
        Try
            Dim retbytes() As Byte = Convert.FromBase64String(base64string.Replace(vbCrLf + vbCrLf + ".", "").Replace(vbCrLf, ""))
            decoded = enc.GetString(retbytes)
        Catch oe As Exception
            decoded = ""
        End Try
        Return decoded
    End Function

    ''' <summary>
    ''' Keeps only the part of an attachment name after the last backslash, slash or colon, so
    ''' "..\dir\lab.pdf" becomes "lab.pdf" in the temp folder. A null name, or one made only of
    ''' spaces and dots, becomes "", giving the bare temp folder path, to which callers append
    ''' ".pdf".
    ''' </summary>
    Private Shared Function TempFilePath(attachmentName As String) As String
        Dim name As String = If(attachmentName, "")
        Dim cut As Integer = name.LastIndexOfAny(New Char() {"\"c, "/"c, ":"c})
        If cut >= 0 Then name = name.Substring(cut + 1)
        If name.Trim(" "c, "."c) = "" Then name = ""
        Return IO.Path.GetTempPath + name
    End Function

    ''' <summary>
    ''' Returns False when decoding or creating the file throws. Decoding happens first, so a decode
    ''' failure creates no file. The bytes are written only when both steps succeeded, and
    ''' FileMode.Create replaces any earlier file with the same name.
    ''' </summary>
    Private Function DecodeBase64ToFile(base64string As String, filename As String) As Boolean
        Dim fs As System.IO.FileStream = Nothing
        Dim decoded As Byte() = Nothing
        Dim retval As Boolean = True
        Try
            decoded = Convert.FromBase64String(base64string.Replace(vbCrLf + vbCrLf + ".", "").Replace(vbCrLf, ""))
            fs = New System.IO.FileStream(filename, IO.FileMode.Create)
        Catch oe As Exception
            retval = False
        End Try
        If Not fs Is Nothing AndAlso Not decoded Is Nothing Then
            fs.Write(decoded, 0, decoded.Length)
            fs.Flush()
            fs.Close()
            fs.Dispose()
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Raised through ReportProgress on the UI thread, so the progress bar can be set directly.
    ''' </summary>
    Private Sub DisplayProgress(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        CommProgress.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Runs on the UI thread when the worker finishes. A pending close takes priority over
    ''' everything else. Otherwise it shows the outcome and re-enables the command panel.
    ''' </summary>
    Private Sub CommCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If _CloseAfterComm Then
            Close()
            Return
        End If
        If e.Cancelled Then
            CommStatus.Text = "Végrehajtás leállítva"
        ElseIf e.Error IsNot Nothing Then
            CommStatus.Text = e.Error.Message
        Else
            CommStatus.Text = e.Result.ToString
            ' Only Communicate's exact success text advances LastGetDocs, so error texts leave the
            ' recorded time unchanged.
            If CStr(e.Result) = "Adatok fogadása kész" Then
                LastGetDocs.Text = Now.ToString("yyyy.MM.dd HH:mm")
                NucleusApp.DBConn.SetConfig("LastGetDocs", LastGetDocs.Text)
            End If
        End If
        ' New rows are processed straight away only when this form is active. Otherwise a desktop
        ' alert is shown and _HasNew stays set for NucleusComm_Activated to handle later.
        If _HasNew Then
            If Form.ActiveForm Is Me Then
                Cursor.Current = Cursors.WaitCursor
                PreProcessDocs()
                ShowDocs()
                ShowDownloadable()
                _HasNew = False
                Cursor.Current = Cursors.Arrow
            Else
                NucleusApplication.ShowDesktopAlert("Új értesítések vagy dokumentumok érkeztek.", NucleusApplication.AlertImage.InfoRound, CType(9, DevComponents.DotNetBar.Controls.eDesktopAlertColor))
            End If
        End If
        CommandPanel.Enabled = True
    End Sub

    ''' <summary>
    ''' Keeps the marker column at its load-time fraction and the ID column hidden when the user
    ''' drags column borders.
    ''' </summary>
    Private Sub ReceivedDoc_ColumnWidthChanging(sender As Object, e As System.Windows.Forms.ColumnWidthChangingEventArgs) Handles ReceivedDocs.ColumnWidthChanging
        If e.ColumnIndex = 0 Then
            e.NewWidth = ReceivedDocs.Width * 0.04
        End If
        If e.ColumnIndex = 1 Then
            e.NewWidth = 0
        End If
    End Sub

    Private Sub B_SelectAllDocs_Click(sender As System.Object, e As System.EventArgs) Handles B_SelectAllDocs.Click
        For Each i As ListViewItem In ReceivedDocs.Items
            i.Checked = True
        Next
    End Sub

    ''' <summary>
    ''' Shows or opens the selected received document according to its type column. "???" rows show
    ''' their raw text, and "LAB" and "PLB" rows open their PDF through the processors in display
    ''' mode. "NucleusCom" rows, whose type column holds a translated label, fall to the default
    ''' branch: a "DOC" subject shows its decoded text, and the lab prefix opens its PDF.
    ''' </summary>
    Private Sub ReceivedDoc_MouseDoubleClick(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles ReceivedDocs.MouseDoubleClick
        Dim dummy2 As String
        Dim msg As String
        Dim msgid As String

        If ReceivedDocs.SelectedItems.Count > 0 Then
            msgid = ReceivedDocs.SelectedItems(0).SubItems(1).Text
            msg = Nothing
            If ReceivedDocs.SelectedItems.Count > 0 Then
                Cursor.Current = Cursors.WaitCursor
                Select Case ReceivedDocs.SelectedItems(0).SubItems(3).Text
                    Case "???"
                        msg = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + msgid))
                    Case "LAB"
                        ProcessDoc_NagyatLabor(msgid, "", True)
                    Case "PLB"
                        ProcessDoc_EEIPecsLabor(msgid, "", True)
                    Case Else
                        dummy2 = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Subject FROM Communicator WHERE ID=" + msgid))
                        If dummy2.Substring(0, 3) = "DOC" Then
                            ' A "DOC" body decodes to "|"-separated text whose field 1 is the
                            ' document, with literal "\n" sequences turned into line feeds. Any
                            ' failure, including a missing field 1, shows an error and leaves msg
                            ' empty.
                            Try
                                msg = DecodeBase64(CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + msgid)), System.Text.Encoding.UTF8).Split("|")(1).Replace("\n", ControlChars.Lf)
                            Catch ex As Exception
                                msg = ""
                                NucleusApplication.ShowError("Kommunikátor hiba", "A dokumentum nem tölthető be!", Me)
                            End Try
                        Else
                            If dummy2.StartsWith("infomIx Ixnet") Then
                                ProcessDoc_IxLabor(msgid, "", True)
                            End If

                        End If
                End Select

                If Not String.IsNullOrEmpty(msg) Then
                    ' Minimum and maximum size are set equal, which fixes the popup size; the
                    ' fixed size is scaled by the display DPI.
                    Dim popupBox As New RichTextBox With {.MaximumSize = New Size(700F * NucleusApp.GUI.DPIScale, 400F * NucleusApp.GUI.DPIScale),
                                                     .Font = New Font("Courier New", 8),
                                                     .Text = msg,
                                                     .BorderStyle = BorderStyle.None}
                    popupBox.MinimumSize = popupBox.MaximumSize
                    NucleusApplication.ShowPopup(popupBox, sender, New Point(e.X, e.Y - 8), ToolStripDropDownDirection.AboveRight)
                End If
                Cursor.Current = Cursors.Arrow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Files every checked received row, counting them first so progress can be a percentage. In
    ''' the "N" setup every row goes to ProcessDoc_MedSol, which reads the subject itself. Otherwise
    ''' the subject prefix and the raw type code pick the processor, and anything unrecognised is
    ''' treated as a text report for ProcessDoc_Sio1. The lists are reloaded once at the end, which
    ''' removes rows that were filed and deleted.
    ''' </summary>
    Private Sub B_ProcDoc_Click(sender As System.Object, e As System.EventArgs) Handles B_ProcDoc.Click
        Dim SelNum As Integer = 0
        Dim ActNum As Integer = 0

        If NucleusApplication.ShowYesNoQuestion("Adatok feldolgozása",
                                                "Biztos, hogy elíndítja a kiválasztott adatok feldolgozását?",
                                                Me) Then
            For Each LI As ListViewItem In ReceivedDocs.Items
                If LI.Checked Then SelNum += 1
            Next
            If SelNum > 0 Then
                CommProgress.Value = 0
                CommStatus.Text = "Adatok feldogozása..."
                For Each LI As ListViewItem In ReceivedDocs.Items
                    If LI.Checked Then
                        If _CommType = "N" Then
                            ProcessDoc_MedSol(LI.SubItems(1).Text)
                        Else
                            If LI.SubItems(4).Text.StartsWith("infomIx Ixnet") Then
                                ProcessDoc_IxLabor(LI.SubItems(1).Text, LI.SubItems(2).Text, False)
                            Else
                                Select Case LI.SubItems(3).Text
                                    Case "LAB"
                                        ProcessDoc_NagyatLabor(LI.SubItems(1).Text, LI.SubItems(2).Text, False)
                                    Case "PLB"
                                        ProcessDoc_EEIPecsLabor(LI.SubItems(1).Text, LI.SubItems(2).Text, False)
                                    Case Else
                                        ProcessDoc_Sio1(LI.SubItems(1).Text, LI.SubItems(4).Text, LI.SubItems(2).Text)
                                End Select
                            End If
                        End If

                        ActNum += 1
                        ' With 3 checked rows, progress goes 33, 67 (66.67 rounded by CInt), 100.
                        CommProgress.Value = CInt((ActNum * 100) / SelNum)
                    End If
                Next
                ShowDocs()
                ShowDownloadable()
                CommStatus.Text = "Adatok feldogozása befejeződött"
            Else
                NucleusApplication.ShowWarrning("Nincs kijelölve egy dokumentum sem!", Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes every checked row from Communicator. In the "N" setup, a subject with more than
    ''' three "|" fields is a "DOC" notice, and its Eletut entry with that title is switched to
    ''' '_DOC' first, so it also leaves the downloadable list.
    ''' </summary>
    Private Sub B_DelDoc_Click(sender As System.Object, e As System.EventArgs) Handles B_DelDoc.Click
        Dim dummy As String
        Dim dummy2 As String()

        If NucleusApplication.ShowYesNoQuestion("Törlés", "Biztos, hogy törölni akarja a kiválasztott adatokat?", Me) Then
            For Each LI As ListViewItem In ReceivedDocs.Items
                If LI.Checked Then
                    If _CommType = "N" Then
                        dummy = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Subject FROM Communicator WHERE ID=" + LI.SubItems(1).Text))
                        If Not String.IsNullOrEmpty(dummy) Then
                            dummy2 = dummy.Split("|")
                            If dummy2.Length > 3 Then 'Dokumentum import esetén
                                NucleusApp.DBConn.RunSqlCmd("UPDATE Eletut SET Type='_DOC' WHERE Title='" + dummy2(3).Replace("'", "''") + "'")
                            End If
                        End If
                    End If
                    NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + LI.SubItems(1).Text)
                End If
            Next
            ShowDocs()
            If _CommType = "N" Then
                ShowDownloadable()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Consumes service messages before the list is shown: rows with subject "ACK" or "DLS" are
    ''' applied and then deleted, whatever their content. Both bodies are base64 UTF-8 text with one
    ''' record per LF-separated line.
    ''' </summary>
    Private Sub PreProcessDocs()
        Dim rs As DataTable
        Dim row As DataRow
        Dim docs As String()
        Dim doc As String()
        Dim j As Integer
        Dim msgdate As String
        Dim orvint As String

        CommStatus.Text = CommStatus.Text + " - Új üzenetek érkeztek."

        rs = NucleusApp.DBConn.RunSqlToTable("SELECT ID, Message FROM Communicator WHERE Subject='ACK'")

        If rs IsNot Nothing Then
            ' ACK lines are "<ReportRecordID>|<code>" and lines without exactly two fields are
            ' ignored. "AA" ORs 6 into the request status and any other code ORs 12. Combined with
            ' the 2 set when sending, these give 6 (confirmed) or 14 (failed) in ShowLabs.
            For Each row In rs.Rows
                docs = DecodeBase64(CStr(row("Message")), System.Text.Encoding.UTF8).Split(ControlChars.Lf)
                For j = 0 To docs.Length - 1
                    doc = docs(j).Split("|")
                    If doc.Length = 2 Then
                        If doc(1) = "AA" Then
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status = Status | 6 WHERE ReportRecordID=" + Val(doc(0)).ToString)
                        Else
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status = Status | 12 WHERE ReportRecordID=" + Val(doc(0)).ToString)
                        End If
                    End If
                Next
                NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + row("ID").ToString)
            Next
            rs.Clear()
            rs.Dispose()
        End If

        ' DLS lines need at least seven fields: 0 TAJ, 1 kind, 2 institution code, 3 date as
        ' yyyyMMdd, 5 document title. Lines whose TAJ is not in the database are skipped. The
        ' title works as the key of the Eletut entry across all communicator code.
        rs = NucleusApp.DBConn.RunSqlToTable("SELECT ID, Message FROM Communicator WHERE Subject='DLS'")
        If rs IsNot Nothing Then
            For Each row In rs.Rows
                docs = DecodeBase64(CStr(row("Message")), System.Text.Encoding.UTF8).Split(ControlChars.Lf)
                For j = 0 To docs.Length - 1
                    doc = docs(j).Split("|")
                    If doc.Length > 6 Then
                        Dim taj_11 = TAJ.ToTaj11(doc(0))
                        Dim root = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" + taj_11.Replace("'", "''") + "'")
                        If root IsNot Nothing Then
                            ' yyyyMMdd is rewritten as "yyyy.MM.dd" for Convert.ToDateTime, which
                            ' parses with the current culture.
                            msgdate = doc(3).Substring(0, 4) & "." & doc(3).Substring(4, 2) & "." & doc(3).Substring(6, 2)
                            orvint = CStr(NucleusApp.DBConn.RunScalarQry("SELECT INTEZMENY+', '+KGY_NEV FROM Intezmenyek WHERE KGY_KOD='" + doc(2).Replace("'", "''") + "'"))
                            ' A new title creates a 'DOC' entry for the patient. An existing one
                            ' is reset to 'DOC' with ToDt cleared only for kind "DOC_DATA", which
                            ' brings it back into ShowDownloadable as not yet requested.
                            If NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Eletut WHERE Title='" + doc(5).Replace("'", "''") + "'") Is Nothing Then
                                NucleusApp.DBConn.RunParametricSql(
                                    "INSERT INTO Eletut (Root, Source, Type, FromDt, Title, Int_nev) Values(@Root,@Source,@Type,@FromDt,@Title,@Int_nev)",
                                     "@Root", Convert.ToInt64(root), "@Source", "Comm", "@Type", "DOC", "@FromDt", Convert.ToDateTime(msgdate), "@Title", doc(5), "@Int_nev", orvint)
                            Else
                                If doc(1) = "DOC_DATA" Then
                                    NucleusApp.DBConn.RunSqlCmd("UPDATE Eletut SET Type='DOC', ToDt=NULL WHERE Title='" + doc(5).Replace("'", "''") + "'")
                                End If
                            End If
                        End If
                    End If
                Next
                NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + row("ID").ToString)
            Next
            rs.Clear()
            rs.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Files a plain-text message as an RTF document. The TAJ is found by one of four labels, and
    ''' each label fixes both the read offset and the document class. For example,
    ''' "TAJ......:123-456-789" yields "123 456 789", the stored TAJ form. descr is the list title,
    ''' and dt is the received-time column, whose first ten characters "yyyy.MM.dd" become the
    ''' document date.
    ''' </summary>
    Private Sub ProcessDoc_Sio1(ByVal id As String, ByVal descr As String, dt As String)

        Dim MsgStr As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + id))
        Dim TAJ11 As String = Nothing
        Dim pos As Integer
        Dim root As Object
        Dim linkroot As Long
        Dim act As String = ""
        Dim filename As String

        pos = MsgStr.IndexOf("TAJ szám :")
        ' The test is pos > 0, so a label at the very start of the message counts as not found.
        If pos > 0 Then
            TAJ11 = TAJ.ToTaj11(MsgStr.Substring(pos + 11, 9))
            act = "Laborlelet"
        Else
            pos = MsgStr.IndexOf("TAJ......:")
            If pos > 0 Then
                TAJ11 = MsgStr.Substring(pos + 10, 11).Replace("-", " ")
                act = "Ambulánslap"
            Else
                pos = MsgStr.IndexOf("TAJ.....:")
                If pos > 0 Then
                    TAJ11 = MsgStr.Substring(pos + 9, 11).Replace("-", " ")
                    act = "Lelet"
                Else
                    pos = MsgStr.IndexOf("TAJ.......:")
                    If pos > 0 Then
                        TAJ11 = MsgStr.Substring(pos + 11, 11).Replace("-", " ")
                        act = "Zárójelentés"
                    End If
                End If
            End If
        End If
        If TAJ11 IsNot Nothing Then
            root = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" + TAJ11.Replace("'", "''") + "'")

            If root IsNot Nothing Then
                linkroot = CLng(root)
                RTB.Visible = True
                ' RTB is used only to write the text as RTF to a random temp file; it is hidden
                ' again at the end.
                filename = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName & ".rtf")
                RTB.Text = MsgStr
                RTB.SaveFile(filename)
                ' A positive archive result counts as success, and only then is the Communicator
                ' row deleted; the temp file is removed either way.
                If NucleusApp.AddFileToArchive(linkroot, 0, filename, act, descr, dt.Substring(0, 10), Document.DocStates.Scanned) > 0 Then
                    NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + id)
                End If
                File.Delete(filename)
            Else
                ' Status 2: a TAJ was read but matches no patient.
                NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=2 WHERE ID=" + id)
            End If
        Else
            ' Status 1: none of the labels was found.
            NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=1 WHERE ID=" + id)
        End If

        RTB.Visible = False

    End Sub

    ''' <summary>
    ''' Handles a PDF attachment whose name begins with the patient's TAJ. A 15-character name holds
    ''' it with dashes in its first 11 characters; any other name holds the nine digits at its
    ''' start. The base64 body starts after the first blank line following the name line and ends
    ''' before the "----" boundary. Display mode opens the file instead of filing it.
    ''' </summary>
    Private Sub ProcessDoc_IxLabor(ByVal id As String, ByVal dt As String, ByVal display As Boolean)

        Dim MsgStr As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + id))
        Dim TAJ11 As String
        Dim pos, pos2 As Integer
        Dim root As Object
        Dim linkroot As Long
        Dim filename As String
        Dim dummy As String

        pos = MsgStr.IndexOf("name=")
        If pos > 0 Then
            pos2 = MsgStr.IndexOf(vbCrLf, pos)
            dummy = MsgStr.Substring(pos + 5, pos2 - pos - 5)
            If dummy.Length = 15 Then
                TAJ11 = dummy.Substring(0, 11).Replace("-", " ")
            Else
                TAJ11 = TAJ.ToTaj11(dummy.Substring(0, 9))
            End If
            root = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" + TAJ11.Replace("'", "''") + "'")
            If root IsNot Nothing Then
                filename = TempFilePath(dummy)
                If Not filename.EndsWith("pdf") Then filename += ".pdf"
                linkroot = CLng(root)
                ' IndexOf returns -1 when no blank line follows, which makes pos 1, so pos > 1 is
                ' the "found" test. Otherwise pos lands after the first CRLF, and
                ' DecodeBase64ToFile strips the rest.
                pos = MsgStr.IndexOf(vbCrLf + vbCrLf, pos2) + 2
                If pos > 1 Then
                    MsgStr = MsgStr.Substring(pos)
                    pos = MsgStr.IndexOf("----")
                    If pos > 0 Then
                        MsgStr = MsgStr.Substring(0, pos)
                    End If

                    If DecodeBase64ToFile(MsgStr, filename) Then
                        ' The shell opens the PDF with the default viewer and the file is kept in
                        ' the temp folder; in filing mode it is deleted after archiving.
                        If display Then
                            System.Diagnostics.Process.Start(filename)
                        Else
                            If NucleusApp.AddFileToArchive(linkroot, 0, filename, "Laborlelet", "infomIx laboreredmény", dt.Substring(0, 10), Document.DocStates.Scanned) > 0 Then
                                NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + id)
                            End If
                            File.Delete(filename)
                        End If
                    Else
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=3 WHERE ID=" + id)
                    End If
                End If
            Else
                NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=2 WHERE ID=" + id)
            End If
        Else
            NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=1 WHERE ID=" + id)
        End If
        RTB.Visible = False

    End Sub

    ''' <summary>
    ''' Reads the TAJ from the text after "TAJ:", skipping one character and taking nine digits. The
    ''' attachment name, with quotes removed, names the temp PDF, and the body ends before "--PHP".
    ''' Status goes to 1 for a missing TAJ label, 3 for a missing attachment name or decode failure,
    ''' and 2 for an unknown TAJ.
    ''' </summary>
    Private Sub ProcessDoc_NagyatLabor(ByVal id As String, ByVal dt As String, ByVal display As Boolean)

        Dim MsgStr As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + id))
        Dim TAJ11 As String
        Dim pos, pos2 As Integer
        Dim root As Object
        Dim linkroot As Long
        Dim filename As String
        Dim dummy As String

        pos = MsgStr.IndexOf("TAJ:")
        If pos > 0 Then
            TAJ11 = TAJ.ToTaj11(MsgStr.Substring(pos + 5, 9))

            pos = MsgStr.IndexOf("name=")
            If pos > 0 Then
                pos2 = MsgStr.IndexOf(vbCrLf, pos)
                dummy = MsgStr.Substring(pos + 5, pos2 - pos - 5).Replace("""", "")

                root = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" + TAJ11.Replace("'", "''") + "'")
                If root IsNot Nothing Then
                    filename = TempFilePath(dummy)
                    If Not filename.EndsWith("pdf") Then filename += ".pdf"
                    linkroot = CLng(root)
                    pos = MsgStr.IndexOf(vbCrLf + vbCrLf, pos2) + 2
                    If pos > 1 Then
                        MsgStr = MsgStr.Substring(pos)
                        pos = MsgStr.IndexOf("--PHP")
                        If pos > 0 Then
                            MsgStr = MsgStr.Substring(0, pos)
                        End If

                        If DecodeBase64ToFile(MsgStr, filename) Then
                            If display Then
                                System.Diagnostics.Process.Start(filename)
                            Else
                                If NucleusApp.AddFileToArchive(linkroot, 0, filename, "Laborlelet", "Laboreredmény Nagyatád", dt.Substring(0, 10), Document.DocStates.Scanned) > 0 Then
                                    NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + id)
                                End If
                                File.Delete(filename)
                            End If
                        Else
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=3 WHERE ID=" + id)
                        End If
                    End If
                Else
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=2 WHERE ID=" + id)
                End If
            Else
                NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=3 WHERE ID=" + id)
            End If
        Else
            NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=1 WHERE ID=" + id)
        End If
        RTB.Visible = False

    End Sub

    ''' <summary>
    ''' The TAJ here is not in the mail but inside the PDF, so the attachment is decoded and its
    ''' text extracted before any patient lookup. Display mode opens it before that lookup, which
    ''' lets unmatched messages still be viewed and then filed by hand through B_AddToPac_Click.
    ''' </summary>
    Private Sub ProcessDoc_EEIPecsLabor(ByVal id As String, ByVal dt As String, ByVal display As Boolean)

        Dim MsgStr As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + id))
        Dim TAJ11 As String
        Dim pos, pos2 As Integer
        Dim root As Object
        Dim linkroot As Long
        Dim filename As String = ""

        pos = MsgStr.IndexOf("name=")
        If pos > 0 Then
            pos2 = MsgStr.IndexOf(vbCrLf, pos)
            ' The "name=" value loses its quotes and any ": ", MIME encoded words are decoded, and
            ' TempFilePath keeps only the final path part.
            filename = TempFilePath(Common.MailSupport.Mime.DecodeEncodedWords(((MsgStr.Substring(pos + 5, pos2 - pos - 5).Replace("""", "")).Replace(": ", ""))))
            If Not filename.EndsWith("pdf") Then filename += ".pdf"
        Else
            ' Without a named attachment, an "inline" part gets a random PDF name. pos2 just past
            ' the keyword makes the blank-line search start after it.
            pos = MsgStr.IndexOf("inline")
            If pos > 0 Then
                filename = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName & ".pdf")
                pos2 = pos + 1
            End If
        End If
        If pos > 0 Then
            pos = MsgStr.IndexOf(vbCrLf + vbCrLf, pos2) + 2
            If pos > 1 Then
                MsgStr = MsgStr.Substring(pos)
                ' The base64 body ends before the first "--", the start of the next MIME boundary.
                pos = MsgStr.IndexOf("--")
                If pos > 0 Then
                    MsgStr = MsgStr.Substring(0, pos)
                End If

                If DecodeBase64ToFile(MsgStr, filename) Then
                    If display Then
                        System.Diagnostics.Process.Start(filename)
                    Else
                        Dim t As String = PdfToText.ReadAllToText(ReceivedDocs, filename)

                        ' Two text layouts are handled. In the first, "TAJ: " is followed by nine
                        ' digits. In the second, "TAJ" ends a line and the value starts six
                        ' characters after the label (three for the label, two for CRLF, one
                        ' more). Up to 15 characters are then taken, tabs turned to spaces and
                        ' line breaks removed, and the result cut to 11.
                        pos = t.IndexOf("TAJ: ")
                        If pos > 0 Then
                            TAJ11 = TAJ.ToTaj11(t.Substring(pos + 5, 9))
                        Else
                            pos = t.IndexOf("TAJ" & vbCrLf)
                            If pos > 0 Then
                                TAJ11 = t.Substring(pos + 6, 15).Replace(vbTab, " ").Replace(vbCrLf, "")
                                If TAJ11.Length > 11 Then TAJ11 = TAJ11.Substring(0, 11)
                            Else
                                TAJ11 = ""
                            End If
                        End If

                        If TAJ11 <> "" Then
                            root = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" + TAJ11.Replace("'", "''") + "'")
                            If root IsNot Nothing Then
                                Dim ldatum As Date
                                linkroot = CLng(root)
                                ' Three labelled dates are tried in order, each at its own offset
                                ' and length, and the first that Date.TryParse accepts under the
                                ' current culture wins. If none parses, today's date is used.
                                pos = t.IndexOf("Laborbaérkezés:")
                                If pos <= 0 OrElse Not Date.TryParse(t.Substring(pos + 16, 10), ldatum) Then
                                    pos = t.IndexOf("Laborba érkezés:")
                                    If pos <= 0 OrElse Not Date.TryParse(t.Substring(pos + 19, 16).Replace(vbTab, "").Replace(vbCrLf, ""), ldatum) Then
                                        pos = t.IndexOf("Nyomtatva:")
                                        If pos <= 0 OrElse Not Date.TryParse(t.Substring(pos + 11, 10), ldatum) Then
                                            ldatum = Date.Today
                                        End If
                                    End If
                                End If
                                If NucleusApp.AddFileToArchive(linkroot, 0, filename, "Laborlelet", "Laboreredmény Pécs", ldatum.ToString("yyyy.MM.dd"), Document.DocStates.Scanned) > 0 Then
                                    NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + id)
                                End If
                                File.Delete(filename)
                            Else
                                NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=2 WHERE ID=" + id)
                            End If
                        Else
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=1 WHERE ID=" + id)
                        End If
                    End If
                Else
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=3 WHERE ID=" + id)
                End If
            End If
        Else
            NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=3 WHERE ID=" + id)
        End If
        RTB.Visible = False

    End Sub

    ''' <summary>
    ''' Handles the two "N" subject forms. "LAB|&lt;id&gt;" is a lab result answering a request from
    ''' B_SendLabRequest_Click, where &lt;id&gt; is the ReportRecordID that request carried; the
    ''' result is stored as a Labor data record. Any other subject is handled as a "DOC|..." image
    ''' document filed into the archive.
    ''' </summary>
    Private Sub ProcessDoc_MedSol(ByVal id As String)

        Dim docs As String()
        Dim msg As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Subject FROM Communicator WHERE ID=" + id))
        Dim doc As String()
        Dim taj11 As String
        Dim docclass As String
        Dim labtext As String
        Dim msgdate As String
        Dim orvint As String
        Dim filename As String
        Dim root As Object
        Dim context As Object = Nothing
        Dim sb As System.Text.StringBuilder
        ' The current culture's decimal separator replaces "." in result values, so a value of 4.5
        ' becomes 4,5 where the culture uses a comma.
        Dim decSep As String = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat().CurrencyDecimalSeparator
        Dim vizsgdat As String = Nothing
        Dim ocode As String
        Dim vizsgNev As String

        If msg.Substring(0, 3) = "LAB" Then

            If _MedSolLab Is Nothing Then
                InitMedSolLabKodok()
            End If
            ' The decoded body is split on CR into segments, and the first three characters of
            ' each segment give its kind.
            docs = DecodeBase64(CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + id)), System.Text.Encoding.UTF8).Split(ControlChars.Cr)
            ' The request's Data row supplies the patient root. If that row no longer exists,
            ' nothing is written and the message stays listed.
            context = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM DATA WHERE ID=" + Val(msg.Substring(4)).ToString)
            If context IsNot Nothing Then

                sb = New System.Text.StringBuilder(256)
                sb.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
                sb.Append("<Record LABOR="""">")

                sb.Append("<List Name=""LABORLIST"">")

                For Each dummy As String In docs
                    ' The first OBR segment supplies field 22 as yyyyMMdd, rewritten to
                    ' "yyyy.MM.dd". OBX segments that come before it are ignored, because vizsgdat
                    ' is still Nothing.
                    If vizsgdat Is Nothing AndAlso dummy.Substring(0, 3) = "OBR" Then
                        vizsgdat = dummy.Split("|")(22)
                        vizsgdat = vizsgdat.Substring(0, 4) & "." & vizsgdat.Substring(4, 2) & "." & vizsgdat.Substring(6, 2)
                    Else
                        If vizsgdat IsNot Nothing AndAlso dummy.Length > 10 AndAlso dummy.Substring(0, 3) = "OBX" Then
                            doc = dummy.Split("|")
                            ' Field 3 up to "^" is the test code, field 5 the value and field 6
                            ' the unit.
                            ocode = doc(3).Split("^")(0)
                            ' An unseen code is stored as "?"+code in both the cache and Lists, so
                            ' later messages find it and the label shows it as unnamed.
                            If Not _MedSolLab.TryGetValue(ocode, vizsgNev) Then
                                vizsgNev = "?" + ocode
                                _MedSolLab.Add(ocode, vizsgNev)
                                NucleusApp.DBConn.RunSqlCmd("INSERT INTO [Lists] ([Name],[ListType],[Code],[Value]) VALUES('MedSolLab','Dictionary','" + ocode.Replace("'", "''") + "','" + vizsgNev.Replace("'", "''") + "')")
                            End If
                            sb.Append("<ListItem VIZSGALAT=""" + vizsgNev + """ ERTEK=""" + StrToXmlStr(doc(5).Replace(".", decSep)) +
                                      """ MEGYS=""" + doc(6) + """ />")
                        End If
                    End If
                Next
                sb.Append("</List></Record>")

                labtext = sb.ToString
                sb.Remove(0, sb.Length)

                ' One Labor record per patient and date: an existing record with the same date key
                ' is overwritten, otherwise a new one is added.
                root = NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE RecordType='Labor' AND RecordKey='" + vizsgdat.Replace("'", "''") + "' AND Root=" + context.ToString)
                If root Is Nothing Then
                    NucleusApp.DBConn.RunSqlAddRecord("Labor", 1, vizsgdat, Convert.ToInt64(context), 0, labtext)
                Else
                    NucleusApp.DBConn.RunSqlUpdtRecord(Convert.ToInt64(root), "Labor", 1, vizsgdat, Convert.ToInt64(context), 0, labtext)
                End If
                ' Bit 16 removes the answered request from ShowLabs.
                NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status = Status | 16 WHERE ReportRecordID=" + Val(msg.Substring(4)).ToString)
                NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + id)
            End If
        Else

            ' A document body is "|"-separated, with field 3 holding the base64 image; bodies with
            ' four or fewer fields are left untouched.
            docs = DecodeBase64(CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + id)), System.Text.Encoding.UTF8).Split("|")
            If docs.Length > 3 Then
                vizsgNev = ""
                ' GetTempFileName creates an empty file, which is deleted at once so that only the
                ' fresh name, extended with ".tiff", is used.
                filename = IO.Path.GetTempFileName
                File.Delete(filename)
                filename &= ".tiff"
                If DecodeBase64ToFile(docs(3), filename) Then
                    ' Subject fields are 1 TAJ, 2 institution code, 3 document title and 4 date as
                    ' yyyyMMdd. With five or fewer fields, context stays Nothing and the row is
                    ' marked 2.
                    doc = msg.ToString.Split("|")
                    If doc.Length > 4 Then
                        taj11 = TAJ.ToTaj11(doc(1))
                        context = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ T WHERE TAJ='" + taj11.Replace("'", "''") + "'")
                        orvint = CStr(NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM Intezmenyek WHERE KGY_KOD='" + doc(2).Replace("'", "''") + "'"))
                        If String.IsNullOrEmpty(orvint) Then orvint = "Ismeretlen fogadott dokumentum"
                        If doc(4).Length > 7 Then
                            msgdate = doc(4).Substring(0, 4) & "." & doc(4).Substring(4, 2) & "." & doc(4).Substring(6, 2)
                        Else
                            msgdate = Today.ToString("yyyy.MM.dd")
                        End If
                        vizsgNev = doc(3)
                        If vizsgNev.Length > 0 Then
                            Select Case vizsgNev.Substring(0, 2)
                                Case "CS"
                                    docclass = "Ambulánslap"
                                Case "C1"
                                    docclass = "Adatlap"
                                Case "C5"
                                    docclass = "Kórlap"
                                Case "DL"
                                    docclass = "Zárójelentés"
                                Case "RS"
                                    docclass = "Lelet"
                                Case Else
                                    docclass = "?"
                            End Select
                        Else
                            docclass = "Egyéb dokumentum"
                        End If
                    Else
                        docclass = "Egyéb dokumentum"
                        orvint = "Ismeretlen fogadott dokumentum"
                        msgdate = Today.ToString("yyyy.MM.dd")
                    End If
                    If context IsNot Nothing Then

                        If NucleusApp.AddFileToArchive(Convert.ToInt64(context), 0, filename, docclass, orvint, msgdate, Document.DocStates.Scanned) > 0 Then
                            NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + id)
                            ' After filing, the title's Eletut entry becomes '_DOC', which takes
                            ' it out of ShowDownloadable.
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Eletut SET Type='_DOC' WHERE Title='" + vizsgNev.Replace("'", "''") + "'")
                        End If
                        File.Delete(filename)
                    Else
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=2 WHERE ID=" + id)
                        File.Delete(filename)
                    End If
                Else
                    ' Status 3: the image in field 3 could not be decoded.
                    NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=3 WHERE ID=" + id)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the lab panel in place of the document panel and reloads the request list.
    ''' </summary>
    Private Sub B_SendLab_Click(sender As System.Object, e As System.EventArgs) Handles B_SendLab.Click
        DocPanel.Visible = False
        LaborPanel.Visible = True
        ShowLabs()
    End Sub

    ''' <summary>
    ''' Selects only new requests; sent or failed ones have to be checked one by one.
    ''' </summary>
    Private Sub B_SelectAllLab_Click(sender As Object, e As EventArgs) Handles B_SelectAllLab.Click

        For Each li As ListViewItem In LabRequests.Items
            If li.SubItems(4).Text = "Új" Then
                li.Checked = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends all checked lab requests as one LF-separated text with subject "LabReq". The first
    ''' line is the practice header; each request adds a line of patient, address, log number,
    ''' request ID and chosen tests, all separated by "|". After a successful send, checked rows get
    ''' (status &amp; 247) | 2, which clears bit 8 and sets bit 2, so a new request at 0 becomes 2,
    ''' shown as sending.
    ''' </summary>
    Private Sub B_SendLabRequest_Click(sender As System.Object, e As System.EventArgs) Handles B_SendLabRequest.Click
        Dim SelNum As Integer = 0
        Dim ActNum As Integer = 0
        Dim mailrow As Object()
        Dim attribs As Hashtable
        Dim actsex As String
        Dim acttaj As String
        Dim taj11num As String
        Dim sb As New System.Text.StringBuilder(256)

        If NucleusApplication.ShowYesNoQuestion("Labor kérések feladása",
                                                "Biztos, hogy elküldi a kiválasztott kéréseket a labor felé?",
                                                Me) Then
            For Each LI As ListViewItem In LabRequests.Items
                If LI.Checked Then SelNum += 1
            Next

            If SelNum > 0 Then
                CommProgress.Value = 0
                CommStatus.Text = "Laborkérések feldogozása..."
                Cursor.Current = Cursors.WaitCursor

                sb.Append(NucleusApp.SzolgaltatoAdatok.Azonosito + "|" + NucleusApp.SzolgaltatoAdatok.Nev + "|" + GP.OrvosAdatok.PecsetSzam + "|" +
                          GP.OrvosAdatok.Nev + ControlChars.Lf)

                For Each LI As ListViewItem In LabRequests.Items
                    If LI.Checked Then

                        ' Joins, by Root, the request record, the personal data and the record
                        ' keyed 'Állandó lakcím'; a patient lacking any of them yields no row and
                        ' gets no line in the message.
                        mailrow = NucleusApp.DBConn.RunSqlToRow("SELECT D1.Xml, D2.Xml, D3.Xml FROM Data D1 INNER JOIN Data D2 ON D1.Root=D2.Root AND D2.RecordType='SzemAdatok' INNER JOIN Data D3 ON D1.Root=D3.Root AND D3.RecordKey='Állandó lakcím' WHERE D1.ID=" + LI.SubItems(1).Text)
                        If mailrow IsNot Nothing Then
                            attribs = GetXMLAttributes(CStr(mailrow(1)), "Record")

                            ' Sex is "F" only for the exact value "2 - Nő"; any other value gives
                            ' "M".
                            If attribs("NEM").ToString = "2 - Nő" Then
                                actsex = "F"
                            Else
                                actsex = "M"
                            End If
                            acttaj = CStr(attribs("TAJSZAM"))
                            ' Same separator removal as in SendPraxis: "123 456 789" becomes
                            ' "123456789".
                            taj11num = acttaj.Substring(0, 3) + acttaj.Substring(4, 3) + acttaj.Substring(8, 3)

                            sb.Append(attribs("CSALADI_NEV").ToString + "|" + attribs("KERESZTNEV").ToString + "|" + attribs("SZUL_IDO").ToString + "|" + actsex + "|" + taj11num)

                            attribs = GetXMLAttributes(CStr(mailrow(2)), "Record")
                            sb.Append("|HUN|" + attribs("IR_SZAM").ToString + "|" + attribs("HELYSEG").ToString + "|" + attribs("CIMSOR1").ToString)

                            attribs = GetXMLAttributes(CStr(mailrow(0)), "Record")
                            ' The log number loses its first character. The request ID comes back
                            ' in the "LAB|<id>" subject that ProcessDoc_MedSol handles.
                            sb.Append("|" + attribs("NAPLOSZAM").ToString.Substring(1) + "|" + LI.SubItems(1).Text)

                            ' Each attribute whose value is "X" adds its key as a requested test,
                            ' in Hashtable enumeration order rather than XML order.
                            For Each attr As DictionaryEntry In attribs
                                If attr.Value.ToString = "X" Then
                                    sb.Append("|" + attr.Key.ToString)
                                End If
                            Next

                            sb.Append(ControlChars.Lf)
                            ActNum += 1
                            CommProgress.Value = CInt((ActNum * 100) / SelNum)
                        End If
                    End If
                Next

                Dim mailmessage As String = sb.ToString
                sb.Remove(0, sb.Length)
                MailClnt.Connect()
                Dim sent As Boolean = MailClnt.SendMail(_CommServerBox, "LabReq", mailmessage)
                MailClnt.DisConnect()
                If sent Then
                    For Each LI As ListViewItem In LabRequests.Items
                        If LI.Checked Then
                            NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status= (status & 247) | 2 WHERE ReportRecordID=" + LI.SubItems(1).Text)
                        End If
                    Next
                    LastSendLab.Text = Now.ToString("yyyy.MM.dd HH:mm")
                    NucleusApp.DBConn.SetConfig("LastSendLab", LastSendLab.Text)
                    CommStatus.Text = "Laborkérések elküldve"
                Else
                    CommStatus.Text = "Hiba a laborkérések elküldsése közben"
                End If
                ShowLabs()

                Cursor.Current = Cursors.Arrow
            Else
                NucleusApplication.ShowWarrning("Nincs kijelölve egy laborkérés sem!", Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the server for the document list of one chosen patient, sending "&lt;provider
    ''' id&gt;|&lt;nine-digit TAJ&gt;" with subject "DocListReq". ret keeps its default False when
    ''' no patient is picked or the TAJ is empty, so those cases show the error text.
    ''' </summary>
    Private Sub B_ReqPacDoc_Click(sender As System.Object, e As System.EventArgs) Handles B_ReqPacDoc.Click
        Dim id As Long
        Dim taj As String
        Dim ret As Boolean

        If NucleusApplication.ShowOkCancelDialog("Betegadatok lekérése",
                                                 "A következő ablakban válassza ki a pacienst, akinek a dokumentum listáját " +
                                                 "le szeretné kérdezni a kórházi rendszerből!<br/>" +
                                                 "Csak a saját betegeinek az adatait tudja lekérdezni!" +
                                                 "<br/><br/>" +
                                                 "A lekérdezés eredménye 5 percen belül meg fog érkezni, amit az adatok fogadásával tud majd megnézni.",
                                                 "Betegadatok lekérése",
                                                 Me) Then
            id = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
            If id > 0 Then
                taj = CStr(NucleusApp.DBConn.RunScalarQry("SELECT TAJ FROM TAJ WHERE Root=" + id.ToString))
                If Not String.IsNullOrEmpty(taj) Then
                    MailClnt.Connect()
                    ret = MailClnt.SendMail(_CommServerBox, "DocListReq", NucleusApp.SzolgaltatoAdatok.Azonosito + "|" + taj.Substring(0, 3) + taj.Substring(4, 3) + taj.Substring(8, 3))
                    MailClnt.DisConnect()
                End If
            End If
            If ret Then
                LastReqPacDoc.Text = Now.ToString("yyyy.MM.dd HH:mm")
                NucleusApp.DBConn.SetConfig("LastReqPacDoc", LastReqPacDoc.Text)
                CommStatus.Text = "Lekérdezés elküldve"
            Else
                CommStatus.Text = "Hiba a lekérdezés elküldése közben"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Prevents checking rows whose status begins with "Felad" (sending or confirmed), which keeps
    ''' them out of sending, manual marking and select-all; unchecking stays possible.
    ''' </summary>
    Private Sub LabRequests_ItemCheck(sender As Object, e As System.Windows.Forms.ItemCheckEventArgs) Handles LabRequests.ItemCheck

        If Strings.Left(DirectCast(sender, ListView).Items(e.Index).SubItems(4).Text, 5) = "Felad" AndAlso
            e.NewValue = CheckState.Checked Then e.NewValue = CheckState.Unchecked
    End Sub

    ''' <summary>
    ''' Marks checked requests as handled manually by setting bit 16, which removes them from
    ''' ShowLabs on the reload.
    ''' </summary>
    Private Sub B_ManualSend_Click(sender As System.Object, e As System.EventArgs) Handles B_ManualSend.Click
        Dim SelNum As Integer = 0
        Dim ActNum As Integer = 0

        If NucleusApplication.ShowYesNoQuestion("Kézi feladás",
                                                "Biztos, hogy átállítja a kiválasztott kéréseket kézi feladásúnak?",
                                                Me) Then
            For Each LI As ListViewItem In LabRequests.Items
                If LI.Checked Then SelNum += 1
            Next

            If SelNum > 0 Then
                CommProgress.Value = 0
                CommStatus.Text = "Laborkérések kézire állítása..."
                Cursor.Current = Cursors.WaitCursor

                For Each LI As ListViewItem In LabRequests.Items
                    If LI.Checked Then
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status = Status | 16 WHERE ReportRecordID=" + LI.SubItems(1).Text)
                        ActNum += 1
                        CommProgress.Value = CInt((ActNum * 100) / SelNum)
                    End If
                Next
                CommStatus.Text = "Laborkérések kézire állítva"
            Else
                NucleusApplication.ShowWarrning("Nincs kijelölve egy laborkérés sem!", Me)
            End If
            ShowLabs()
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Requests the selected document from the server by sending its hidden Title with subject
    ''' "DocReq". On success it stamps ToDt and greys the row, the same state ShowDownloadable shows
    ''' on a reload.
    ''' </summary>
    Private Sub DownloadableDocs_DoubleClick(sender As Object, e As EventArgs) Handles DownloadableDocs.DoubleClick
        Dim bres As Boolean

        If DownloadableDocs.SelectedItems.Count > 0 Then
            If NucleusApplication.ShowYesNoQuestion("Dokumentumok lekérése",
                                                    "Biztos, hogy elíndítja a kiválasztott dokumentum lekérését?",
                                                    Me) Then

                MailClnt.Connect()
                bres = MailClnt.SendMail(_CommServerBox, "DocReq", DownloadableDocs.SelectedItems(0).SubItems(0).Text)
                MailClnt.DisConnect()
            End If
        End If

        If bres Then
            NucleusApp.DBConn.RunSqlCmd("UPDATE Eletut SET ToDt=GetDate() WHERE Title='" +
                                        DownloadableDocs.SelectedItems(0).SubItems(0).Text.Replace("'", "''") + "'")
            DownloadableDocs.SelectedItems(0).BackColor = Color.LightGray
            CommStatus.Text = "Dokumentum lekérés elküldve, eredmény 5 percen belül várható"
        Else
            CommStatus.Text = "Hiba a lekérés elküldése közben"
        End If

    End Sub

    ''' <summary>
    ''' Pid drives the per-patient mode of ShowDownloadable; a cancelled search leaves the earlier
    ''' patient in place.
    ''' </summary>
    Private Sub B_SearchPatient_Click(sender As System.Object, e As System.EventArgs) Handles B_SearchPatient.Click

        Pid = NucleusApp.AppForms.BetegKereso.ShowDlg(False)

        If Pid > 0 Then
            PacName.Text = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM DATA WHERE Root=" + Pid.ToString + " AND RecordType='SzemAdatok'"))
            ShowDownloadable()
        End If
    End Sub

    ''' <summary>
    ''' The search button works only in per-patient mode, and the list reloads for the newly
    ''' selected mode.
    ''' </summary>
    Private Sub RB_BETEG_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RB_BETEG.CheckedChanged
        B_SearchPatient.Enabled = RB_BETEG.Checked
        ShowDownloadable()
    End Sub

    ''' <summary>
    ''' Starts the same receive as B_GetDocs_Click, without its first-run list fill, and skips ticks
    ''' while a receive is still running.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick

        If Not BGWorker.IsBusy Then
            DocPanel.Visible = True
            LaborPanel.Visible = False
            CommandPanel.Enabled = False
            CommStatus.Text = "Adatok fogadása..."

            BGWorker.WorkerReportsProgress = True
            BGWorker.WorkerSupportsCancellation = True
            CommProgress.Value = 0
            BGWorker.RunWorkerAsync()
        End If
    End Sub

    Private Sub CB_CheckMessages_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CB_CheckMessages.CheckedChanged
        ' Automatic checking fires every 30 seconds while the box is checked.
        If CB_CheckMessages.Checked Then
            Timer1.Start()
            Timer1.Interval = 30000
        Else
            Timer1.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Setting bit 16 hides the request from ShowLabs for good, so the item is removed locally
    ''' without reloading.
    ''' </summary>
    Private Sub LabRequests_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles LabRequests.KeyDown
        If e.KeyCode = Keys.Delete AndAlso LabRequests.SelectedItems.Count > 0 Then
            If NucleusApplication.ShowYesNoQuestion("Bejegyzés törlése",
                                                "Biztos, hogy eltávolítja a laborkérést a listából?",
                                                    Me) Then
                NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok SET Status = Status | 16 WHERE ReportRecordID=" + LabRequests.SelectedItems(0).SubItems(1).Text)
                LabRequests.Items.Remove(LabRequests.SelectedItems(0))
            End If
        End If
    End Sub

    Private Sub HelpBtn_Click(sender As Object, e As EventArgs) Handles HelpBtn.Click
        NucleusApp.ShowHelp(False, My.Resources.WebResources +
                            "help/nucleuscomm.html", "Nucleus felhasználói segédlet", "Nucleus Kommunikátor használata", True)
    End Sub

    Private Sub B_Refresh_Click(sender As Object, e As EventArgs) Handles B_Refresh.Click
        ShowDocs()
        ShowDownloadable()
    End Sub

    ''' <summary>
    ''' Files a "PLB" lab PDF for a patient the user picks, for messages whose TAJ could not be
    ''' matched. Attachment extraction is the same as in ProcessDoc_EEIPecsLabor. The date is the
    ''' first ten characters of the received-time column, and the row leaves the list once decoding
    ''' succeeds.
    ''' </summary>
    Private Sub B_AddToPac_Click(sender As Object, e As EventArgs) Handles B_AddToPac.Click
        Dim li As ListViewItem
        Dim patid As Long
        Dim msgid As String
        Dim message As String
        Dim pos As Integer
        Dim pos2 As Integer
        Dim atchname As String = ""
        Dim base64str As String
        Dim laborder As String

        If ReceivedDocs.SelectedItems.Count > 0 Then
            li = ReceivedDocs.SelectedItems(0)
            If li.SubItems(3).Text = "PLB" Then
                patid = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If patid > 0 Then
                    msgid = li.SubItems(1).Text

                    message = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" + msgid))

                    pos = message.IndexOf("name=")
                    If pos > 0 Then
                        pos2 = message.IndexOf(vbCrLf, pos)
                        atchname = TempFilePath(Common.MailSupport.Mime.DecodeEncodedWords(((message.Substring(pos + 5, pos2 - pos - 5).Replace("""", "")).Replace(": ", ""))))
                        If Not atchname.EndsWith("pdf") Then atchname += ".pdf"
                    Else
                        pos = message.IndexOf("inline")
                        If pos > 0 Then
                            atchname = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName & ".pdf")
                            pos2 = pos + 1
                        End If
                    End If
                    If pos > 0 Then
                        pos = message.IndexOf(vbCrLf + vbCrLf, pos2) + 2
                        If pos > 1 Then
                            base64str = message.Substring(pos)
                            pos = base64str.IndexOf("--")
                            If pos > 0 Then
                                base64str = base64str.Substring(0, pos)
                            End If

                            If DecodeBase64ToFile(base64str, atchname) Then
                                laborder = li.SubItems(2).Text.Substring(0, 10)
                                If NucleusApp.AddFileToArchive(patid, 0, atchname, "Laborlelet", "Laboreredmény Pécs", laborder, Document.DocStates.Scanned) > 0 Then
                                    NucleusApp.DBConn.RunSqlCmd("DELETE FROM Communicator WHERE ID=" + msgid)
                                End If
                                File.Delete(atchname)
                                ReceivedDocs.Items.Remove(li)
                            Else
                                NucleusApp.DBConn.RunSqlCmd("UPDATE Communicator SET STATUS=3 WHERE ID=" + msgid)
                            End If
                        End If
                    End If
                End If
            Else
                NucleusApplication.ShowWarrning("A kijelelölt üzenethez ez a funkció nem használható!", Me)
            End If
        Else
            NucleusApplication.ShowWarrning("Nincs dokumentum kiválasztva!", Me)
        End If
    End Sub

    ''' <summary>
    ''' Sends a single-patient change list to the server, and only for patients who have a
    ''' 'Törzskarton' card; SendPraxis then selects that patient's cards by root.
    ''' </summary>
    Private Sub B_AddPaci_Click(sender As Object, e As EventArgs) Handles B_AddPaci.Click
        Dim patid As Long

        If NucleusApplication.ShowOkCancelDialog("Beteg praxishoz rendelése",
                                                 "A következő ablakban válassza ki a pacienst, akit hozzá kíván rendelni a praxishoz a kórházi rendszerben!<br/>" +
                                                 "Ez a funkció a hiányzó összerendelések kézi korrigálására szolgál, és csak a saját betegek esetében használható!",
                                                 "Beteg praxishoz rendelése",
                                                 Me) Then
            patid = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
            If patid > 0 Then
                If NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM KARTONOK WHERE Root=" + patid.ToString + " AND TYPE LIKE 'Törzskarton%'") Is Nothing Then
                    NucleusApplication.ShowWarrning("Ez a funkció a hiányzó összerendelések kézi korrigálására szolgál, és csak a saját betegek esetében " +
                                                    "használható!", Me)
                Else
                    SendPraxis("ZNDR", "", patid)
                End If
            End If
        End If

    End Sub

End Class
