Imports System.Text

Namespace telroZo.Nucleus.Common.MailSupport

    ''' <summary>
    ''' An SMTP client (RFC 5321) for the communicator's messages: EHLO, AUTH LOGIN when the server offers
    ''' it and a user is given, then MAIL FROM, RCPT TO and DATA for each message.
    ''' </summary>
    Public Class SMTPClient
        Inherits MailConnection

        Private ReadOnly _From As String

        ''' <summary>
        ''' The server <paramref name="server"/>:<paramref name="port"/> (TLS when <paramref name="ssl"/>),
        ''' logging in as <paramref name="user"/>, sending from the address <paramref name="from"/>.
        ''' </summary>
        Public Sub New(server As String, port As Integer, ssl As Boolean, user As String, password As String, from As String)
            MyBase.New(server, port, ssl, user, password)
            _From = from
        End Sub

        ''' <summary>Connects, greets and logs in; true when already connected. False with ErrMsg on failure.</summary>
        Public Function Connect() As Boolean
            If IsConnected Then Return True
            ErrMsg = ""
            If Not Open() Then Return False
            Dim ehlo As String = Nothing
            If Reply(Nothing, 220) IsNot Nothing Then
                ehlo = Reply("EHLO " & Environment.MachineName, 250)
                If ehlo IsNot Nothing AndAlso Not String.IsNullOrEmpty(User) AndAlso ehlo.ToUpperInvariant().Contains("AUTH") Then
                    If Reply("AUTH LOGIN", 334) Is Nothing OrElse Reply(Base64(User), 334) Is Nothing OrElse Reply(Base64(Password), 235) Is Nothing Then
                        ehlo = Nothing
                    End If
                End If
            End If
            If ehlo IsNot Nothing Then Return True
            Close()
            Return False
        End Function

        ''' <summary>Ends the session (QUIT) and closes the connection.</summary>
        Public Sub DisConnect()
            If IsConnected Then Reply("QUIT", 221)
            Close()
        End Sub

        ''' <summary>Sends a plain-text message to <paramref name="[to]"/>; false with ErrMsg when the server refuses it.</summary>
        Public Function SendMail([to] As String, subject As String, body As String) As Boolean
            If Reply("MAIL FROM:<" & _From & ">", 250) Is Nothing OrElse Reply("RCPT TO:<" & [to] & ">", 250) Is Nothing OrElse
               Reply("DATA", 354) Is Nothing Then
                Return False
            End If
            Dim msg As New StringBuilder
            msg.Append("From: <").Append(_From).Append(">" & vbCrLf)
            msg.Append("To: <").Append([to]).Append(">" & vbCrLf)
            msg.Append("Subject: ").Append(subject).Append(vbCrLf)
            msg.Append("Date: ").Append(DateTimeOffset.Now.ToString("ddd, d MMM yyyy HH:mm:ss ", Globalization.CultureInfo.InvariantCulture)).Append(DateTimeOffset.Now.ToString("zzz").Replace(":", "")).Append(vbCrLf)
            msg.Append("MIME-Version: 1.0" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf)
            Dim b64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(If(body, "")))
            For i = 0 To b64.Length - 1 Step 76
                msg.Append(b64.Substring(i, Math.Min(76, b64.Length - i))).Append(vbCrLf)
            Next
            msg.Append("." & vbCrLf)
            If Not Write(msg.ToString()) Then Return False
            Return Reply(Nothing, 250) IsNot Nothing
        End Function

        ''' <summary>
        ''' Sends a command (none when Nothing) and reads the whole reply; the reply's lines, or Nothing with
        ''' the reply in ErrMsg when its code is not <paramref name="expected"/> (251 passes for 250).
        ''' </summary>
        Private Function Reply(cmd As String, expected As Integer) As String
            If Not IsConnected Then
                ErrMsg = "Nincs kapcsolat a levelezőszerverrel."
                Return Nothing
            End If
            If cmd IsNot Nothing AndAlso Not Write(cmd & vbCrLf) Then Return Nothing
            Dim sb As New StringBuilder
            Dim line As String
            Do
                line = ReadLine()
                If line Is Nothing Then Return Nothing
                sb.AppendLine(line)
            Loop While line.Length > 3 AndAlso line(3) = "-"c
            Dim code As Integer
            Integer.TryParse(Left(line, 3), code)
            If code = expected OrElse (expected = 250 AndAlso code = 251) Then Return sb.ToString()
            ErrMsg = sb.ToString().Trim()
            Return Nothing
        End Function

        Private Shared Function Base64(text As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
        End Function
    End Class

End Namespace
