' A form that pulls laboratory attachments from a mail account into the Communicator table, lists
' the pending rows, and files their PDFs into a patient's archive. Activated validates the server
' settings once through CheckCommunicator, which leaves a configured POP3Client in POP3Clnt for
' the background worker to reuse. Communicate runs on BGWorker, stores each named MIME part as
' base64 text with status 0, and sets _HasNew. CommCompleted then refreshes the list, or raises a
' desktop alert and leaves the refresh to Activated. ProcessDoc_Pdf decodes a stored row to a temp
' file, finds the patient root from the TAJ number in the PDF text, then archives the file or
' records status 2 or 3.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel.Base
Imports telroZo.Nucleus.Common.MailSupport

Public Class NucleusComm
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    ''' <summary>
    ''' WithEvents lets the Handles clauses wire DoWork, ProgressChanged and RunWorkerCompleted to
    ''' Communicate, DisplayProgress and CommCompleted.
    ''' </summary>
    Private WithEvents BGWorker As New BackgroundWorker
    ''' <summary>
    ''' Built only by CheckCommunicator and reused by every later download run; Nothing means the
    ''' settings have not yet passed a check.
    ''' </summary>
    Private POP3Clnt As POP3Client = Nothing
    ''' <summary>
    ''' Set once a check succeeds, so Activated stops reconnecting on every focus change.
    ''' </summary>
    Private _Valid As Boolean = False
    ''' <summary>
    ''' Written by the worker thread and read on the UI thread; it stays True until a list refresh
    ''' consumes it, so a refresh missed while the form was inactive happens on the next Activated.
    ''' </summary>
    Private _HasNew As Boolean = False
    Private _FirstRun As Boolean = True
    ''' <summary>
    ''' Set when closing is requested during a run; CommCompleted then calls Close again once the
    ''' worker has stopped.
    ''' </summary>
    Private _CloseAfterRun As Boolean = False
    Private _Lab As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Maps Code to Value for every Lists row named 'Lab'; Dictionary.Add throws if two rows share
    ''' a Code.
    ''' </summary>
    Private Sub InitLabKodok()
        Dim tbl = NucleusApp.DBConn.RunSqlToTable("SELECT Code, Value FROM Lists WHERE Name='Lab'")
        If Not tbl Is Nothing Then
            _Lab = New Dictionary(Of String, String)
            For Each row As DataRow In tbl.Rows
                _Lab.Add(CStr(row(0)), CStr(row(1)))
            Next
            tbl.Clear()
            tbl.Dispose()
        End If
    End Sub

    Private Sub NucleusComm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ReceivedDocs.EnableSortOnColumnClick()
        ' Column 0 carries only the check box, and column 1 has width 0 so the Communicator ID
        ' stays hidden; the handlers below read the ID from SubItems(1), the date from SubItems(2)
        ' and the subject from SubItems(4).
        ReceivedDocs.Columns.Add("*", CInt(ReceivedDocs.Width * 0.04), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("ID", 0, HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Dátum", CInt(ReceivedDocs.Width * 0.18), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Típus", CInt(ReceivedDocs.Width * 0.14), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Dokumentum címe", CInt(ReceivedDocs.Width * 0.5), HorizontalAlignment.Left)
        ReceivedDocs.Columns.Add("Státusz", CInt(ReceivedDocs.Width * 0.1), HorizontalAlignment.Left)

    End Sub

    ''' <summary>
    ''' Cancelling the close while the worker runs stops the client from being disposed under it;
    ''' the second Close from CommCompleted finds the worker idle and performs the cleanup.
    ''' </summary>
    Private Sub NucleusComm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If BGWorker.IsBusy Then
            BGWorker.CancelAsync()
            _CloseAfterRun = True
            e.Cancel = True
            Return
        End If
        BGWorker.Dispose()
        If Not POP3Clnt Is Nothing Then
            POP3Clnt.DisConnect()
            POP3Clnt.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' The CommClient setting must split on '|' into exactly five fields, with the first four
    ''' non-empty and the second numeric; a fifth field of "+" turns on the secure flag. For
    ''' example, a value with only four fields leaves result False and shows the default settings
    ''' message.
    ''' </summary>
    Private Function CheckCommunicator() As Boolean
        Dim secure As Boolean = False, result As Boolean = False
        Dim confParts As String()
        Dim errMsg As String = "Az kommunikátor szerver beállításai nem megfelelőek!"
        Dim mc As Integer

        If POP3Clnt Is Nothing Then
            confParts = NucleusApp.DBConn.GetConfig("CommClient").Split("|"c)
            If confParts.Length = 5 Then
                If Not confParts(0) = "" AndAlso Not confParts(1) = "" AndAlso Not confParts(2) = "" AndAlso Not confParts(3) = "" Then
                    If confParts(4) = "+" Then
                        secure = True
                    End If
                    POP3Clnt = New POP3Client(confParts(0), CInt(confParts(1)), secure, confParts(2), confParts(3))
                    ' -1 marks failure; a successful connection with zero messages still counts as
                    ' valid because 0 > -1.
                    mc = -1
                    ' The form is disabled because Connect and GetMailCount block the UI thread.
                    Enabled = False
                    Cursor.Current = Cursors.WaitCursor
                    If POP3Clnt.Connect() Then
                        mc = POP3Clnt.GetMailCount()
                    End If
                    If mc > -1 Then
                        result = True
                    Else
                        ' ErrMsg is read before Dispose, and the field is reset to Nothing so the
                        ' next Activated builds a fresh client and retries.
                        errMsg = POP3Clnt.ErrMsg
                        If POP3Clnt.IsConnected Then
                            POP3Clnt.DisConnect()
                        End If
                        POP3Clnt.Dispose()
                        POP3Clnt = Nothing
                    End If
                    Cursor.Current = Cursors.Arrow
                    Enabled = True
                End If
            End If
        Else
            ' An existing client has already passed a check, so no reconnect is attempted.
            result = True
        End If

        ' The connection is always dropped after the check; Communicate opens its own connection
        ' for each run.
        If Not POP3Clnt Is Nothing Then
            If POP3Clnt.IsConnected Then
                POP3Clnt.DisConnect()
            End If
        End If
        If Not result Then
            CommStatus.Text = errMsg
        End If
        Return result
    End Function

    Private Sub NucleusComm_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        If Not _Valid Then
            CommStatus.Text = "Kapcsolat ellenőrzése..."
            If CheckCommunicator() Then
                _Valid = True
                CommStatus.Text = "Inicializálva"
            End If
        End If
        ' This picks up results from a run that finished while another form was active.
        If _HasNew AndAlso Not BGWorker.IsBusy Then
            Cursor.Current = Cursors.WaitCursor
            ShowDocs()
            _HasNew = False
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; whatever string ends up in e.Result becomes the status text in
    ''' CommCompleted.
    ''' </summary>
    Private Sub Communicate(sender As BackgroundWorker, e As DoWorkEventArgs) Handles BGWorker.DoWork
        Dim content As String, prog As Integer, idx As Integer, endx As Integer
        Dim startx As Integer, fnx As Integer, [error] As Boolean = False
        Dim msgType As String, subType As String, prelude As String, subj As String
        Dim part As String, partext As String
        Dim res As MailPart

        _HasNew = False
        If Not POP3Clnt Is Nothing Then
            msgType = "Mail"
            If Not POP3Clnt.Connect() Then
                e.Result = POP3Clnt.ErrMsg
                Return
            End If
            Dim headers = POP3Clnt.GetMailHeaders()
            ' Headers are walked from the last to the first, with prog counting down to 1.
            prog = headers.Length
            Do While (Not sender.CancellationPending) AndAlso (prog > 0) AndAlso (Not [error])
                If sender.CancellationPending Then
                    e.Cancel = True
                    POP3Clnt.DisConnect()
                Else
                    ' This is the percentage of headers handled so far. With 4 headers, prog 4
                    ' gives (1*100)/4 = 25 and prog 1 gives 100.
                    fnx = CInt((((headers.Length - prog + 1) * 100) / headers.Length))
                    Dim msg As MailHeader = headers(prog - 1)
                    subType = ""
                    ' Only senders whose address contains one of three fixed domains are fetched;
                    ' each maps to a type code ending in "LB", which ShowDocs displays as a lab
                    ' result. Other messages are skipped but still count toward the progress.
                    If msg.From.Contains("centrumlab.hu") Then
                        subType = "CLB"
                    ElseIf msg.From.Contains("g1labor.hu") Then
                        subType = "GLB"
                    ElseIf msg.From.Contains("laboratoriumkft.hu") Then
                        subType = "LLB"
                    End If
                    If subType <> "" Then
                        ' The header at array index prog-1 is fetched with number prog, so message
                        ' numbers here are 1-based.
                        content = POP3Clnt.GetMail(prog, True)
                        ' An empty download ends the whole loop, and the client's error text
                        ' becomes the result.
                        If String.IsNullOrEmpty(content) Then
                            e.Result = POP3Clnt.ErrMsg
                            [error] = True
                        Else
                            ' Only multipart messages are scanned; a message without a boundary is
                            ' skipped.
                            If Not msg.Boundary Is Nothing Then
                                Dim last As Boolean = False
                                ' Scanning starts at the first blank line, which ends the message
                                ' headers, so boundary text inside the headers is not matched.
                                idx = content.IndexOf(vbCrLf & vbCrLf)
                                Do While idx > 0 AndAlso (Not last)
                                    ' The part is the text between this boundary marker and the
                                    ' next one, excluding both markers.
                                    startx = content.IndexOf(msg.Boundary, idx) + msg.Boundary.Length
                                    idx = content.IndexOf(msg.Boundary, startx)
                                    part = content.Substring(startx, idx - startx)
                                    ' The blank line inside the part separates its own headers
                                    ' (the prelude, kept with one trailing CRLF) from its body.
                                    endx = part.IndexOf(vbCrLf & vbCrLf)
                                    If endx > 0 Then
                                        prelude = part.Substring(0, endx + 2)
                                        res = POP3Client.DecodePart(prelude)
                                        ' Parts with a name or file name are treated as
                                        ' attachments; unnamed parts such as body text are not
                                        ' stored.
                                        If Not String.IsNullOrEmpty(res.Name) OrElse Not String.IsNullOrEmpty(res.FileName) Then
                                            ' Line breaks and "--" runs are removed, leaving one
                                            ' continuous string; base64 never contains '-', so the
                                            ' encoded data itself is unaffected.
                                            partext = part.Substring(endx + 2).Replace(vbCrLf, "").Replace("--", "")
                                            _HasNew = True
                                            If String.IsNullOrEmpty(res.Name) Then
                                                ' Name is preferred over FileName, and this subject
                                                ' later serves as the temp file name and drives the
                                                ' ".pdf" checks.
                                                subj = res.FileName
                                            Else
                                                subj = res.Name
                                            End If
                                            ' Status 0 is shown as "Új" by ShowDocs, and Time
                                            ' comes from the message Date header.
                                            NucleusApp.DBConn.RunParametricSql("INSERT INTO Communicator (Source,Time,Type,Status,Subject,Message) Values(@Source,@Time,@Type,@Status,@Subject,@Message)", "@Source", msgType, "@Time", Convert.ToDateTime(msg.Date), "@Type", subType, "@Status", 0, "@Subject", subj, "@Message", partext)
                                        End If
                                    End If
                                    ' A boundary marker followed by "--" is the closing delimiter
                                    ' in MIME, so no further parts follow.
                                    If content.Substring(idx + msg.Boundary.Length, 2) = "--" Then
                                        last = True
                                    End If
                                Loop
                            End If
                        End If
                    End If
                    BGWorker.ReportProgress(fnx, Nothing)
                    prog -= 1
                End If
            Loop
            ' The cancel flag is set here as well, so CommCompleted reports the run as stopped
            ' even when the loop exited because of it.
            If sender.CancellationPending Then
                e.Cancel = True
            End If
            POP3Clnt.DisConnect()
            ' Only a clean run overwrites e.Result, which keeps the download error text from being
            ' replaced.
            If Not [error] Then
                e.Result = "Adatok fogadása kész"
            End If
        Else
            e.Result = "Kommunikátor nincs konfigurálva"
        End If
    End Sub

    Private Sub ShowDocs()
        Dim tbl As DataTable, item As ListViewItem

        ' Rows with status 9 or above are never listed, and the rest are shown oldest first.
        tbl = NucleusApp.DBConn.RunSqlToTable("SELECT [ID],[Source],[Time],[Type],[Status],[Subject] FROM Communicator WHERE STATUS<9 ORDER BY [Time]")
        Dim subItems(5) As String
        If Not tbl Is Nothing Then
            ReceivedDocs.BeginUpdate()
            ReceivedDocs.Items.Clear()
            For Each row As DataRow In tbl.Rows
                subItems(0) = ""
                subItems(1) = CStr(row("ID"))
                subItems(2) = DirectCast(row("Time"), Date).ToString("yyyy.MM.dd HH:mm")
                subItems(3) = CStr(row("Type"))
                subItems(4) = CStr(row("Subject"))
                ' Type codes ending in "LB" are shown as "Laborlelet"; any other code is shown
                ' unchanged.
                If subItems(3).EndsWith("LB") Then
                    subItems(3) = "Laborlelet"
                End If
                ' DirectCast requires the Status column to come back as Integer. Status 2 is
                ' written by ProcessDoc_Pdf when no patient root is found, and status 3 when the
                ' attachment cannot be decoded or written.
                Select Case DirectCast(row("Status"), Integer)
                    Case 0 : subItems(5) = "Új"
                    Case 1 : subItems(5) = "TAJ nem található"
                    Case 2 : subItems(5) = "Ismeretlen TAJ"
                    Case 3 : subItems(5) = "Csatolmány hiba"
                    Case Else : subItems(5) = " "
                End Select
                item = New ListViewItem(subItems)
                ReceivedDocs.Items.Add(item)
            Next
            ReceivedDocs.EndUpdate()
            tbl.Clear()
            tbl.Dispose()
        Else
            ' A Nothing table from the query leaves the list empty instead of stale.
            ReceivedDocs.Items.Clear()
        End If
    End Sub

    Private Function DecodeBase64(base64string As String, enc As Encoding) As String
        Dim buf() As Byte, result As String
        Try
            ' The CRLF CRLF "." sequence is removed first, then every remaining CRLF. Invalid
            ' base64 makes the function return an empty string instead of throwing.
            buf = Convert.FromBase64String(base64string.Replace(vbCrLf & vbCrLf & ".", "").Replace(vbCrLf, ""))
            result = enc.GetString(buf)
        Catch ex As Exception
            result = ""
        End Try
        Return result
    End Function

    Private Function DecodeBase64ToFile(base64string As String, filename As String) As Boolean
        Dim res As Boolean = True, buf() As Byte = Nothing, ostream As FileStream = Nothing
        Try
            ' Bad base64 or a file that cannot be created makes the result False. The file is
            ' written only when both the buffer and the stream exist, and FileMode.Create
            ' overwrites an existing temp file of the same name.
            buf = Convert.FromBase64String(base64string.Replace(vbCrLf & vbCrLf & ".", "").Replace(vbCrLf, ""))
            ostream = New FileStream(filename, FileMode.Create)
        Catch ex As Exception
            res = False
        End Try
        If Not ostream Is Nothing AndAlso Not buf Is Nothing Then
            ostream.Write(buf, 0, buf.Length)
            ostream.Flush()
            ostream.Close()
            ostream.Dispose()
        End If
        Return res
    End Function

    Private Sub DisplayProgress(sender As Object, e As ProgressChangedEventArgs) Handles BGWorker.ProgressChanged
        ' ProgressChanged is raised on the UI thread, so the progress bar is set directly.
        CommProgress.Value = e.ProgressPercentage
    End Sub

    Private Sub CommCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles BGWorker.RunWorkerCompleted
        If _CloseAfterRun Then
            Close()
            Return
        End If
        ' Cancelled is checked before Result because BackgroundWorker throws when Result is read
        ' from a cancelled run.
        If e.Cancelled Then
            CommStatus.Text = "Végrehajtás leállítva"
        ElseIf e.Error IsNot Nothing Then
            CommStatus.Text = e.Error.Message
        Else
            CommStatus.Text = e.Result.ToString
        End If
        If _HasNew Then
            ' When another form is active, _HasNew stays True, so Activated refreshes the list
            ' later.
            If Form.ActiveForm Is Me Then
                'Show updates immediately
                Cursor.Current = Cursors.WaitCursor
                ShowDocs()
                _HasNew = False
                Cursor.Current = Cursors.Arrow
            Else
                NucleusApplication.ShowDesktopAlert("Új értesítések vagy dokumentumok érkeztek.", NucleusApplication.AlertImage.News)
            End If
        End If
    End Sub

    Private Sub ReceivedDoc_ColumnWidthChanging(sender As Object, e As ColumnWidthChangingEventArgs) Handles ReceivedDocs.ColumnWidthChanging
        ' This pins the check box column at 4% and keeps the ID column hidden even if the user
        ' drags either one.
        If e.ColumnIndex = 0 Then
            e.NewWidth = CInt(ReceivedDocs.Width * 0.04)
        End If
        If e.ColumnIndex = 1 Then
            e.NewWidth = 0
        End If
    End Sub

    Private Sub B_SelectAllDocs_Click(sender As Object, e As EventArgs) Handles B_SelectAllDocs.Click
        For Each item As ListViewItem In ReceivedDocs.Items
            item.Checked = True
        Next
    End Sub

    Private Sub ReceivedDoc_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles ReceivedDocs.MouseDoubleClick
        ' Display the doc
        If ReceivedDocs.SelectedItems.Count <> 0 Then
            ' display=True only opens the decoded file, so no date is needed and the row's status
            ' is left alone unless decoding fails.
            ProcessDoc_Pdf(ReceivedDocs.SelectedItems(0).SubItems(1).Text, ReceivedDocs.SelectedItems(0).SubItems(4).Text, 0, Nothing, True)
        End If
    End Sub

    Private Sub B_ProcDoc_Click(sender As Object, e As EventArgs) Handles B_ProcDoc.Click
        ' Process the selected doc
        Dim count As Integer
        Dim done As Integer
        ' Checked items are counted first so the progress is a true percentage; with 4 checked
        ' items it steps 25, 50, 75, 100.
        If NucleusApplication.ShowYesNoQuestion("Adatok feldolgozása", "Biztos, hogy elíndítja a kiválasztott adatok feldolgozását?", Me) Then
            count = 0
            For Each item As ListViewItem In ReceivedDocs.Items
                If item.Checked Then
                    count += 1
                End If
            Next
            If count > 0 Then
                CommProgress.Value = 0
                CommStatus.Text = "Adatok feldogozása..."
                done = 0
                For Each item As ListViewItem In ReceivedDocs.Items
                    If item.Checked Then
                        ProcessDoc_Pdf(item.SubItems(1).Text, item.SubItems(4).Text, 0, item.SubItems(2).Text, False)
                        done += 1
                        CommProgress.Value = CInt((done * 100) / count)
                    End If
                Next
                ' The list is reloaded because archived rows were deleted and failed rows received
                ' a new status.
                ShowDocs()
                CommStatus.Text = "Adatok feldogozása befejeződött"
            Else
                NucleusApplication.ShowWarrning("Nincs kijelölve egy dokumentum sem!", Me)
            End If
        End If
    End Sub

    Private Sub B_DelDoc_Click(sender As Object, e As EventArgs) Handles B_DelDoc.Click
        ' Delete the selected doc
        If NucleusApplication.ShowYesNoQuestion("Adatok törlése", "Biztos, hogy törölni akarja a kiválasztott adatokat?", Me) Then
            For Each item As ListViewItem In ReceivedDocs.Items
                If item.Checked Then
                    ' Rows are deleted by the hidden ID taken from column 1.
                    NucleusApp.DBConn.RunParametricSql("DELETE FROM Communicator WHERE ID=@ID", "@ID", item.SubItems(1).Text)
                End If
            Next
            ShowDocs()
        End If
    End Sub

    ''' <summary>
    ''' root = 0 means the patient is looked up from the PDF text, while a positive root from
    ''' B_AddToPac skips that lookup. dt must hold a list date such as "yyyy.MM.dd HH:mm" whenever
    ''' the file gets archived.
    ''' </summary>
    Private Sub ProcessDoc_Pdf(id As String, fileName As String, root As Long, dt As String, display As Boolean)
        Dim qry As String, b64 As String, fn As String, lrt As Object
        Dim content As String, tajstr As String
        Dim prefx As Integer

        qry = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Message FROM Communicator WHERE ID=" & id))
        lrt = Nothing
        b64 = CStr(qry)
        ' A subject that does not yield a usable temp path produces Nothing, which leads to status
        ' 3 just like a decode failure.
        fn = TempFilePath(fileName)
        If fn IsNot Nothing AndAlso DecodeBase64ToFile(b64, fn) Then
            If display Then
                If String.Equals(Path.GetExtension(fn), ".pdf", StringComparison.OrdinalIgnoreCase) Then
                    ' The file is opened through its shell association and left in the temp folder
                    ' so the viewer can read it.
                    Process.Start(fn)
                Else
                    NucleusApplication.ShowWarrning("A kijelelölt üzenethez ez a funkció nem használható!", Me)
                End If
            Else
                If root = 0 Then
                    content = PdfToText.ReadAllToText(ReceivedDocs, fn)
                    tajstr = ""
                    ' The 9 characters after "TAJ:" are passed to TAJ.ToTaj11. Otherwise the 9
                    ' characters after the 21-character label "Azonosító _________: " are used.
                    prefx = content.IndexOf("TAJ:")
                    If prefx > 0 Then
                        tajstr = TAJ.ToTaj11(content.Substring(prefx + 4, 9))
                    Else
                        prefx = content.IndexOf("Azonosító _________: ")
                        If prefx > 0 Then
                            tajstr = TAJ.ToTaj11(content.Substring(prefx + 21, 9))
                        End If
                    End If
                    If tajstr <> "" Then
                        ' The TAJ table maps a TAJ number to the patient's Root; no match leaves
                        ' lrt Nothing and root 0.
                        lrt = NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" & tajstr.Replace("'", "''") & "'")
                    End If
                    If Not lrt Is Nothing Then
                        root = CLng(lrt)
                    End If
                End If
                If root > 0 Then
                    ' dt.Substring(0, 10) keeps the date part, so "2020.01.31 08:15" becomes
                    ' "2020.01.31". The row is deleted only when AddFileToArchive returns a
                    ' positive value, while the temp file is deleted either way.
                    If NucleusApp.AddFileToArchive(root, 0, fn, "Laborlelet", "laboreredmény", dt.Substring(0, 10), 128) > 0 Then
                        NucleusApp.DBConn.RunParametricSql("DELETE FROM Communicator WHERE ID=@ID", "@ID", id)
                    End If
                    File.Delete(fn)
                Else
                    ' Update status
                    NucleusApp.DBConn.RunParametricSql("UPDATE Communicator SET STATUS=2 WHERE ID=@ID", "@ID", id)
                End If
            End If
        Else
            NucleusApp.DBConn.RunParametricSql("UPDATE Communicator SET STATUS=3 WHERE ID=@ID", "@ID", id)
        End If
    End Sub

    ''' <summary>
    ''' Only the file-name part of the subject is kept and combined with the temp folder, so
    ''' "sub\lab.pdf" becomes lab.pdf in the temp folder. The path is returned only when its
    ''' directory equals the temp folder; an empty name or an exception gives Nothing.
    ''' </summary>
    Private Function TempFilePath(fileName As String) As String
        Try
            Dim baseDir As String = Path.GetFullPath(Path.GetTempPath())
            Dim full As String = Path.GetFullPath(Path.Combine(baseDir, Path.GetFileName(fileName)))
            If Not String.IsNullOrEmpty(Path.GetFileName(full)) AndAlso
               String.Equals(Path.GetDirectoryName(full).TrimEnd(Path.DirectorySeparatorChar), baseDir.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                Return full
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Sub B_Refresh_Click(sender As Object, e As EventArgs) Handles B_Refresh.Click
        ShowDocs()
    End Sub

    Private Sub B_AddToPac_Click(sender As Object, e As EventArgs) Handles B_AddToPac.Click
        Dim pac As Long
        Dim item As ListViewItem

        If ReceivedDocs.SelectedItems.Count > 0 Then
            item = ReceivedDocs.SelectedItems(0)
            ' The check is case-sensitive and uses the selected row, not the checked ones.
            If item.SubItems(4).Text.EndsWith(".pdf") Then
                ' A value above 0 means the user picked a patient, and it is passed to
                ' ProcessDoc_Pdf as the root so no TAJ lookup is done.
                pac = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If pac > 0 Then
                    ProcessDoc_Pdf(item.SubItems(1).Text, item.SubItems(4).Text, pac, item.SubItems(2).Text, False)
                    ShowDocs()
                End If
            Else
                NucleusApplication.ShowWarrning("A kijelelölt üzenethez ez a funkció nem használható!", Me)
            End If
        Else
            NucleusApplication.ShowWarrning("Nincs dokumentum kiválasztva!", Me)
        End If
    End Sub

    Private Sub B_GetDocs_Click(sender As Object, e As EventArgs) Handles B_GetDocs.Click
        ' Check the server and download new docs

        If _FirstRun Then
            ShowDocs()
            _FirstRun = False
        End If
        If Not BGWorker.IsBusy Then
            CommStatus.Text = "Adatok fogadása..."
            ' Progress reporting and cancellation must be enabled before the run starts, otherwise
            ' ReportProgress and CancelAsync throw.
            BGWorker.WorkerReportsProgress = True
            BGWorker.WorkerSupportsCancellation = True
            CommProgress.Value = 0
            BGWorker.RunWorkerAsync()
        End If
    End Sub
End Class
