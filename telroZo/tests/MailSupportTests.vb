Imports System.IO
Imports System.Text
Imports telroZo.Nucleus.Common.MailSupport
Imports Xunit

''' <summary>
''' The mail clients against the mail server stand-in: a lab's mail with a PDF attachment read through
''' POP3 (headers, parts, deletion at QUIT) and a communicator message sent through SMTP with a login.
''' </summary>
Public Class MailSupportTests

    <Fact>
    Public Sub ClientsSpeakPop3AndSmtp()
        Dim folder = Path.Combine(Path.GetTempPath(), $"nucleus-mail-{Guid.NewGuid():N}")
        Using server As New MailServer.MailServer(folder, 0, 0)
            ' A lab system's mail, made by another mailer: Hungarian subject and attachment name, a body line starting with a dot.
            Using lab As New System.Net.Mail.SmtpClient("127.0.0.1", server.SmtpPort), msg As New Net.Mail.MailMessage(New Net.Mail.MailAddress("eredmeny@centrumlab.hu", "Centrum Labor"), New Net.Mail.MailAddress("rendelo@example.hu"))
                msg.Subject = "Laborlelet – Árvíztűrő"
                msg.Body = ".pont" & vbCrLf & "szoveg"
                msg.BodyEncoding = Encoding.ASCII
                msg.Attachments.Add(New Net.Mail.Attachment(New MemoryStream({1, 2, 3, 250}), "lelet_árvíz.pdf", "application/pdf"))
                lab.Send(msg)
            End Using

            Using pop As New POP3Client("127.0.0.1", server.Pop3Port, False, "rendelo", "titok")
                Assert.True(pop.Connect(), pop.ErrMsg)
                Assert.Equal(1, pop.GetMailCount())
                Dim hdr = pop.GetMailHeaders().Single()
                Assert.Equal("eredmeny@centrumlab.hu", hdr.From)
                Assert.Equal("Laborlelet – Árvíztűrő", hdr.Subject)
                Assert.InRange(hdr.Date, Date.Now.AddMinutes(-2), Date.Now.AddMinutes(1))
                Assert.False(String.IsNullOrEmpty(hdr.Boundary))

                ' Read without deleting, then with deleting: the message goes at QUIT.
                Dim text = pop.GetMail(1, False)
                Assert.Equal(text, pop.GetMail(1, True))
                Assert.Contains(vbCrLf & ".pont", text)
                Dim parts = text.Split({"--" & hdr.Boundary}, StringSplitOptions.None)
                Dim att = parts.Select(Function(p) POP3Client.DecodePart(p.Substring(0, p.IndexOf(vbCrLf & vbCrLf) + 2))).Where(Function(p) p.Name <> "" OrElse p.FileName <> "").Single()
                Assert.Equal("lelet_árvíz.pdf", If(att.FileName = "", att.Name, att.FileName))
                Assert.Equal(hdr.From, POP3Client.DecodeHeader(text.Substring(0, text.IndexOf(vbCrLf & vbCrLf) + 1)).From)
                pop.DisConnect()
                Assert.False(pop.IsConnected)
                pop.DisConnect()
                Assert.Empty(server.Messages())

                ' The communicator's own message, sent with a login, arrives whole.
                Using smtp As New SMTPClient("127.0.0.1", server.SmtpPort, False, "rendelo@example.hu", "titok", "rendelo@example.hu")
                    Assert.True(smtp.Connect(), smtp.ErrMsg)
                    Assert.True(smtp.SendMail("szerver@example.hu", "PacList", "<?xml version=""1.0""?><Praxis NEV=""Őz Ügyelet"" />"), smtp.ErrMsg)
                    smtp.DisConnect()
                End Using
                Assert.True(pop.Connect(), pop.ErrMsg)
                Dim sent = pop.GetMail(1, True)
                Dim body = sent.Substring(sent.IndexOf(vbCrLf & vbCrLf) + 4)
                Assert.Equal("<?xml version=""1.0""?><Praxis NEV=""Őz Ügyelet"" />", Encoding.UTF8.GetString(Convert.FromBase64String(body.Replace(vbCrLf, ""))))
                Assert.Equal("PacList", POP3Client.DecodeHeader(sent).Subject)
                pop.DisConnect()
            End Using

            ' A refused login leaves the client disconnected with the server's answer.
            Using bad As New POP3Client("127.0.0.1", server.SmtpPort, False, "x", "y")
                Assert.False(bad.Connect())
                Assert.False(bad.IsConnected)
                Assert.NotEqual("", bad.ErrMsg)
            End Using
        End Using
        Directory.Delete(folder, True)
    End Sub

End Class
