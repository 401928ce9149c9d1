''' <summary>
''' GP job 31 behind the licence gate: the Nucleus communicator opens from its menu item, receives
''' the hospital's mails from the practice's mailbox and files a discharge report in the archive of
''' the patient whose TAJ it names; a report of an unknown patient stays listed.
''' </summary>
Public Class GPAdminCommTests

    <Fact>
    Public Sub GP31_Communicator_FilesTheReceivedReport()
        Dialogs.Reset()
        Using mail As New MailServer.MailServer(Path.Combine(Path.GetTempPath(), $"mail-{Guid.NewGuid():N}"), 0, 0)
            Dim gp = BeginGP("NucleusCOMMEnabled=true", "CommClientType=M", $"CommClient=127.0.0.1|{mail.Pop3Port}|rendelo|titok|-")
            Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            card.Close()
            Using smtp As New Net.Mail.SmtpClient("127.0.0.1", mail.SmtpPort)
                smtp.Send("korhaz@example.hu", "rendelo@example.hu", "Zárójelentés Minta Mária", "Belgyogyaszati osztaly" & vbCrLf & "TAJ.......:111-111-110" & vbCrLf & "Diagnozis: I10")
                smtp.Send("korhaz@example.hu", "rendelo@example.hu", "Zárójelentés Ismeretlen", "Sebeszeti osztaly" & vbCrLf & "TAJ.......:123-456-788" & vbCrLf & "Diagnozis: K35")
            End Using
            Click(gp.MainMenu, "NUCKOMM")
            Dim comm = CType(App.AppForms.NucleusKomm, Form)
            Activate(comm)
            Dim status = comm.Controls.Find("StatusStrip1", True).OfType(Of StatusStrip)().Single().Items("CommStatus")
            Assert.Equal("Kapcsolat rendben", status.Text)
            comm.Controls.Find("B_GetDocs", True).OfType(Of Button)().Single().PerformClick()
            Assert.True(Dialogs.WaitFor(Function() status.Text = "Adatok fogadása kész"))
            Activate(comm)
            Dim list = comm.Controls.Find("ReceivedDocs", True).OfType(Of ListView)().Single()
            Assert.Equal({"Zárójelentés Ismeretlen", "Zárójelentés Minta Mária"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(4).Text).OrderBy(Function(s) s))
            For Each i As ListViewItem In list.Items
                i.Checked = True
            Next
            Dialogs.Answer(DialogResult.Yes)      ' process them?
            comm.Controls.Find("B_ProcDoc", True).OfType(Of Button)().Single().PerformClick()
            Assert.Equal({"Zárójelentés", "Zárójelentés Minta Mária"}, App.DBConn.RunSqlToRow($"SELECT DocType, Description FROM Dokumentumok WHERE Root={card.ExtraID}").Select(Function(v) CStr(v)))
            Assert.Equal({"Zárójelentés Ismeretlen"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(4).Text))
            comm.Close()
        End Using
    End Sub

End Class
