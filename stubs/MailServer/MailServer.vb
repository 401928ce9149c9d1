' Stand-in for the practice's mail server: SMTP takes messages into a folder mailbox, POP3 serves that mailbox.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace MailServer

    ''' <summary>
    ''' One mailbox (a folder of .eml files, oldest first) served on loopback: SMTP stores every message it
    ''' takes there, POP3 lists, reads and deletes them. Any user name and password are accepted.
    ''' </summary>
    Public Class MailServer
        Implements IDisposable

        Private ReadOnly _Listeners As New List(Of TcpListener)
        Private ReadOnly _Lock As New Object

        ''' <summary>The mailbox folder.</summary>
        Public ReadOnly Property Folder As String
        ''' <summary>The SMTP port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property SmtpPort As Integer
        ''' <summary>The POP3 port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Pop3Port As Integer

        ''' <summary>Starts both servers on 127.0.0.1; port 0 takes a free port.</summary>
        Public Sub New(folder As String, smtpPort As Integer, pop3Port As Integer)
            Me.Folder = folder
            Directory.CreateDirectory(folder)
            Me.SmtpPort = Listen(smtpPort, AddressOf Smtp)
            Me.Pop3Port = Listen(pop3Port, AddressOf Pop3)
        End Sub

        ''' <summary>The messages in the mailbox, oldest first.</summary>
        Public Function Messages() As String()
            SyncLock _Lock
                Return Directory.GetFiles(Folder, "*.eml").OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
            End SyncLock
        End Function

        Private Function Listen(port As Integer, session As Action(Of StreamReader, StreamWriter)) As Integer
            Dim l As New TcpListener(IPAddress.Loopback, port)
            l.Start()
            _Listeners.Add(l)
            Dim t As New Thread(
                Sub()
                    Try
                        Do
                            Dim c = l.AcceptTcpClient()
                            Dim s As New Thread(
                                Sub()
                                    Try
                                        Using c
                                            Dim ns = c.GetStream()
                                            Dim r As New StreamReader(ns, New UTF8Encoding(False))
                                            Dim w As New StreamWriter(ns, New UTF8Encoding(False)) With {.NewLine = vbCrLf}
                                            w.AutoFlush = True
                                            session(r, w)
                                        End Using
                                    Catch ex As Exception
                                    End Try
                                End Sub) With {.IsBackground = True}
                            s.Start()
                        Loop
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            t.Start()
            Return CType(l.LocalEndpoint, IPEndPoint).Port
        End Function

        Private Sub Smtp(r As StreamReader, w As StreamWriter)
            w.WriteLine("220 localhost stand-in mail server")
            Dim rcpt As Boolean = False, from As String = Nothing
            Do
                Dim line = r.ReadLine()
                If line Is Nothing Then Return
                Dim cmd = line.ToUpperInvariant()
                If cmd.StartsWith("EHLO") Then
                    w.WriteLine("250-localhost" & vbCrLf & "250 AUTH LOGIN")
                ElseIf cmd.StartsWith("HELO") OrElse cmd.StartsWith("NOOP") Then
                    w.WriteLine("250 OK")
                ElseIf cmd.StartsWith("AUTH LOGIN") Then
                    ' Both credential lines are read and ignored, and the answer is always 235,
                    ' unlike a real SMTP server, which checks the login and answers 535 when it is
                    ' wrong.
                    w.WriteLine("334 VXNlcm5hbWU6")
                    r.ReadLine()
                    w.WriteLine("334 UGFzc3dvcmQ6")
                    r.ReadLine()
                    w.WriteLine("235 Authentication successful")
                ElseIf cmd.StartsWith("MAIL FROM:") Then
                    from = line.Substring(10).Trim()
                    rcpt = False
                    w.WriteLine("250 OK")
                ElseIf cmd.StartsWith("RCPT TO:") Then
                    rcpt = from IsNot Nothing
                    w.WriteLine(If(rcpt, "250 OK", "503 MAIL first"))
                ElseIf cmd.StartsWith("RSET") Then
                    from = Nothing
                    rcpt = False
                    w.WriteLine("250 OK")
                ElseIf cmd.StartsWith("DATA") Then
                    If Not rcpt Then
                        w.WriteLine("503 RCPT first")
                        Continue Do
                    End If
                    w.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim msg As New StringBuilder
                    Do
                        Dim l = r.ReadLine()
                        If l Is Nothing Then Return
                        If l = "." Then Exit Do
                        If l.StartsWith(".") Then l = l.Substring(1)
                        msg.Append(l).Append(vbCrLf)
                    Loop
                    SyncLock _Lock
                        ' The message is stored exactly as received, with no Received trace header
                        ' added, unlike a real SMTP server, which must insert one on taking a
                        ' message.
                        File.WriteAllText(Path.Combine(Folder, Date.UtcNow.ToString("yyyyMMddHHmmssfffffff") & ".eml"), msg.ToString())
                    End SyncLock
                    from = Nothing
                    rcpt = False
                    w.WriteLine("250 OK queued")
                ElseIf cmd.StartsWith("QUIT") Then
                    w.WriteLine("221 Bye")
                    Return
                Else
                    w.WriteLine("502 Command not implemented")
                End If
            Loop
        End Sub

        Private Sub Pop3(r As StreamReader, w As StreamWriter)
            w.WriteLine("+OK stand-in POP3 server ready")
            Dim box As String() = Nothing
            Dim deleted As New HashSet(Of Integer)
            Do
                Dim line = r.ReadLine()
                If line Is Nothing Then Return
                Dim args = line.Split(" "c)
                Dim cmd = args(0).ToUpperInvariant()
                Dim n As Integer = 0
                If args.Length > 1 Then Integer.TryParse(args(1), n)
                Dim valid = box IsNot Nothing AndAlso n >= 1 AndAlso n <= box.Length AndAlso Not deleted.Contains(n)
                Select Case cmd
                    ' USER and PASS accept any value, and PASS works even without a USER before
                    ' it, unlike an RFC 1939 server, which needs USER first and rejects a wrong
                    ' password.
                    Case "USER" : w.WriteLine("+OK")
                    Case "PASS"
                        box = Messages()
                        w.WriteLine("+OK " & box.Length & " messages")
                    Case "QUIT"
                        If box IsNot Nothing Then
                            SyncLock _Lock
                                For Each i In deleted
                                    File.Delete(box(i - 1))
                                Next
                            End SyncLock
                        End If
                        w.WriteLine("+OK Bye")
                        Return
                    Case "NOOP" : w.WriteLine(If(box Is Nothing, "-ERR not logged in", "+OK"))
                    Case "STAT", "LIST", "UIDL"
                        If box Is Nothing Then
                            w.WriteLine("-ERR not logged in")
                        ElseIf cmd = "STAT" Then
                            Dim live = Enumerable.Range(1, box.Length).Where(Function(i) Not deleted.Contains(i))
                            w.WriteLine("+OK " & live.Count() & " " & live.Sum(Function(i) New FileInfo(box(i - 1)).Length))
                        ElseIf args.Length > 1 Then
                            w.WriteLine(If(valid, "+OK " & n & " " & Info(cmd, box(n - 1)), "-ERR no such message"))
                        Else
                            w.WriteLine("+OK")
                            For i = 1 To box.Length
                                If Not deleted.Contains(i) Then w.WriteLine(i & " " & Info(cmd, box(i - 1)))
                            Next
                            w.WriteLine(".")
                        End If
                    Case "RETR", "TOP"
                        If Not valid Then
                            w.WriteLine("-ERR no such message")
                        Else
                            Dim text = File.ReadAllText(box(n - 1))
                            If cmd = "TOP" Then
                                Dim lines As Integer = 0
                                ' A TOP without its line count is treated here as 0 lines, whereas
                                ' RFC 1939 makes that count a required argument.
                                If args.Length > 2 Then Integer.TryParse(args(2), lines)
                                Dim body = text.IndexOf(vbCrLf & vbCrLf)
                                If body >= 0 Then
                                    Dim bodyLines = text.Substring(body + 4).Split({vbCrLf}, StringSplitOptions.None)
                                    text = text.Substring(0, body + 4) & String.Concat(bodyLines.Take(lines).Select(Function(l) l & vbCrLf))
                                End If
                            End If
                            w.WriteLine("+OK")
                            If text.EndsWith(vbCrLf) Then text = text.Substring(0, text.Length - 2)
                            For Each l In text.Split({vbCrLf}, StringSplitOptions.None)
                                w.WriteLine(If(l.StartsWith("."), "." & l, l))
                            Next
                            w.WriteLine(".")
                        End If
                    Case "DELE"
                        If valid Then deleted.Add(n)
                        w.WriteLine(If(valid, "+OK deleted", "-ERR no such message"))
                    Case "RSET"
                        deleted.Clear()
                        w.WriteLine("+OK")
                    Case Else
                        w.WriteLine("-ERR unknown command")
                End Select
            Loop
        End Sub

        Private Shared Function Info(cmd As String, file As String) As String
            Return If(cmd = "UIDL", Path.GetFileNameWithoutExtension(file), New FileInfo(file).Length.ToString())
        End Function

        ''' <summary>Stops both servers.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each l In _Listeners
                l.Stop()
            Next
        End Sub
    End Class

    ''' <summary>Runs the stand-in: MailServer.exe [folder] [smtp port] [pop3 port] (defaults ./mailbox, 2525, 1110).</summary>
    Public Module Program
        Public Sub Main(args As String())
            Dim folder = If(args.Length > 0, args(0), "mailbox")
            Using s As New MailServer(Path.GetFullPath(folder), If(args.Length > 1, CInt(args(1)), 2525), If(args.Length > 2, CInt(args(2)), 1110))
                Console.WriteLine("SMTP 127.0.0.1:" & s.SmtpPort & ", POP3 127.0.0.1:" & s.Pop3Port & ", mailbox " & s.Folder & " (Ctrl+C stops)")
                Thread.Sleep(Timeout.Infinite)
            End Using
        End Sub
    End Module

End Namespace
