Imports System.Text

Namespace telroZo.Nucleus.Common.MailSupport

    ''' <summary>
    ''' A POP3 client (RFC 1939) for the communicator's mailbox: login with USER/PASS, message count,
    ''' headers (TOP n 0), whole messages (RETR) with deletion (DELE, done at QUIT).
    ''' </summary>
    Public Class POP3Client
        Inherits MailConnection

        ''' <summary>The mailbox on <paramref name="server"/>:<paramref name="port"/> (TLS when <paramref name="ssl"/>).</summary>
        Public Sub New(server As String, port As Integer, ssl As Boolean, user As String, password As String)
            MyBase.New(server, port, ssl, user, password)
        End Sub

        ''' <summary>Connects and logs in; true when already connected. False with ErrMsg on failure.</summary>
        Public Function Connect() As Boolean
            If IsConnected Then Return True
            ErrMsg = ""
            If Not Open() Then Return False
            If Answer(ReadLine()) IsNot Nothing AndAlso Command("USER " & User) IsNot Nothing AndAlso Command("PASS " & Password) IsNot Nothing Then
                Return True
            End If
            Close()
            Return False
        End Function

        ''' <summary>Ends the session (QUIT, which carries out the deletions) and closes the connection.</summary>
        Public Sub DisConnect()
            If IsConnected Then Command("QUIT")
            Close()
        End Sub

        ''' <summary>The number of messages in the mailbox (STAT); -1 on error.</summary>
        Public Function GetMailCount() As Integer
            Dim line = Command("STAT")
            If line Is Nothing Then Return -1
            Dim parts = line.Split(" "c)
            Dim n As Integer
            If parts.Length > 1 AndAlso Integer.TryParse(parts(1), n) Then Return n
            ErrMsg = line
            Return -1
        End Function

        ''' <summary>The headers of every message, message 1 first; empty on error.</summary>
        Public Function GetMailHeaders() As MailHeader()
            Dim result As New List(Of MailHeader)
            Dim n = GetMailCount()
            For i = 1 To n
                If Command("TOP " & i & " 0") Is Nothing Then Return New MailHeader() {}
                Dim text = ReadMultiLine()
                If text Is Nothing Then Return New MailHeader() {}
                result.Add(DecodeHeader(text))
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Message <paramref name="index"/> (1-based) as it came, headers and body, lines ended by CRLF;
        ''' marked for deletion when <paramref name="delete"/>. Nothing on error (ErrMsg).
        ''' </summary>
        Public Function GetMail(index As Integer, delete As Boolean) As String
            If Command("RETR " & index) Is Nothing Then Return Nothing
            Dim text = ReadMultiLine()
            If text IsNot Nothing AndAlso delete AndAlso Command("DELE " & index) Is Nothing Then Return Nothing
            Return text
        End Function

        ''' <summary>Decodes a message's header block: sender address, subject, date and multipart boundary.</summary>
        Public Shared Function DecodeHeader(header As String) As MailHeader
            Dim result As New MailHeader
            For Each f In Mime.HeaderFields(header)
                Select Case f.Key
                    Case "from" : result.From = Mime.Address(f.Value)
                    Case "subject" : result.Subject = Mime.DecodeEncodedWords(f.Value)
                    Case "date" : result.Date = Mime.ParseDate(f.Value)
                    Case "content-type" : result.Boundary = Mime.Parameter(f.Value, "boundary")
                End Select
            Next
            If result.Date = Date.MinValue Then result.Date = Date.Now
            Return result
        End Function

        ''' <summary>Decodes the header lines of one part of a multipart message: its name and file name.</summary>
        Public Shared Function DecodePart(prelude As String) As MailPart
            Dim result As New MailPart
            For Each f In Mime.HeaderFields(prelude)
                Select Case f.Key
                    Case "content-type" : result.Name = Mime.Parameter(f.Value, "name")
                    Case "content-disposition" : result.FileName = Mime.Parameter(f.Value, "filename")
                End Select
            Next
            Return result
        End Function

        ''' <summary>Sends a command; the "+OK" line, or Nothing with the server's answer in ErrMsg.</summary>
        Private Function Command(cmd As String) As String
            If Not IsConnected Then
                ErrMsg = "Nincs kapcsolat a levelezőszerverrel."
                Return Nothing
            End If
            If Not Write(cmd & vbCrLf) Then Return Nothing
            Return Answer(ReadLine())
        End Function

        Private Function Answer(line As String) As String
            If line Is Nothing Then Return Nothing
            If line.StartsWith("+OK") Then Return line
            ErrMsg = line
            Return Nothing
        End Function

        ''' <summary>Reads a multi-line answer up to the lone dot, removing the dot-stuffing.</summary>
        Private Function ReadMultiLine() As String
            Dim sb As New StringBuilder
            Do
                Dim line = ReadLine()
                If line Is Nothing Then Return Nothing
                If line = "." Then Exit Do
                If line.StartsWith(".") Then line = line.Substring(1)
                sb.Append(line).Append(vbCrLf)
            Loop
            Return sb.ToString()
        End Function
    End Class

End Namespace
