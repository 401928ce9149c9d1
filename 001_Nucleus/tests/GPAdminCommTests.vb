''' <summary>
''' GP job 31 behind the licence gate: the Nucleus communicator opens from its menu item, receives
''' the hospital's mails from the practice's mailbox and files a discharge report in the archive of
''' the patient whose TAJ it names; a report of an unknown patient stays listed. It lists the lab requests written
''' on visit sheets and mails them to the lab; the lab's answers (the requests taken, a result) file the result
''' in the patient's lab results under the tests' names, and its request leaves the list.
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

    <Fact>
    Public Sub GP31_Communicator_SendsTheLabRequestsWrittenOnSheetsAndFilesTheResult()
        Dialogs.Reset()
        Using mail As New MailServer.MailServer(Path.Combine(Path.GetTempPath(), $"mail-{Guid.NewGuid():N}"), 0, 0)
            Dim gp = BeginGP("NucleusCOMMEnabled=true", "CommClientType=N", $"CommClient=127.0.0.1|{mail.Pop3Port}|{mail.SmtpPort}|rendelo@example.hu|titok|labor@example.hu")
            Dim card = NewPatient(gp, "Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            card.Close()
            Dim naplo As New List(Of String)
            ' Two visits' lab requests: the first's tests kept as a lab template (with its note), which the second loads.
            For Each test In {"VERCUKOR", "VIZELET"}
                Dim sheet = SheetFor(gp, "Btn03")
                Press(sheet, "BtnSave")
                naplo.Add(sheet.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"))
                PickTemplate("Laborvizsgálat kérése")
                Press(sheet, "UjIrat")
                Dim req = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().Last()
                Dim mark = Sub(n As String) GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(req.GetReportElement(n), {EventArgs.Empty})
                mark(test)
                Press(req, "_LaborSablon")
                If naplo.Count = 1 Then
                    mark("VERKEP")
                    req.GetReportElement("MEGJ").Text = "éhgyomorra"
                    Dialogs.TypeIn("Alap")            ' the template's name
                Else
                    OpenPopup().Controls.OfType(Of ListView)().Single().Items.Cast(Of ListViewItem)().Last().Selected = True
                End If
                Run(OpenPopup(), "Pick")
                SaveDocument(req)
                req.Close()
                sheet.Close()
            Next
            Click(gp.MainMenu, "NUCKOMM")
            Dim comm = CType(App.AppForms.NucleusKomm, Form)
            Activate(comm)
            comm.Controls.Find("B_SendLab", True).OfType(Of Button)().Single().PerformClick()
            Dim list = comm.Controls.Find("LabRequests", True).OfType(Of ListView)().Single()
            Assert.Equal({"Új", "Új"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(4).Text))
            comm.Controls.Find("B_SelectAllLab", True).OfType(Of Button)().Single().PerformClick()
            Dialogs.Answer(DialogResult.Yes)      ' send them?
            comm.Controls.Find("B_SendLabRequest", True).OfType(Of Button)().Single().PerformClick()
            Assert.Equal({"Feladás alatt", "Feladás alatt"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(4).Text))
            ' The mail to the lab: a line a request, its visit's number (less the volume digit) and its tests.
            Dim eml = File.ReadAllText(mail.Messages().Single())
            Dim lines = Text.Encoding.UTF8.GetString(Convert.FromBase64String(eml.Substring(eml.IndexOf(vbCrLf & vbCrLf)))).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Select(Function(l) l.Split("|"c)).ToList()
            Assert.Equal({"Minta", "111111110", naplo(0).Substring(1), "VERCUKOR|VERKEP"}, {lines(0)(0), lines(0)(4), lines(0)(9), String.Join("|", lines(0).Skip(11).OrderBy(Function(t) t))})
            Assert.Equal({naplo(1).Substring(1), "VERCUKOR|VERKEP|VIZELET"}, {lines(1)(9), String.Join("|", lines(1).Skip(11).OrderBy(Function(t) t))})
            ' The lab takes the mail, answers that both requests were taken (ACK) and sends the first one's result (HL7, OBX-3 its test code).
            File.Delete(mail.Messages().Single())
            Dim b64 = Function(t As String) Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(t))
            Using smtp As New Net.Mail.SmtpClient("127.0.0.1", mail.SmtpPort)
                smtp.Send("labor@example.hu", "rendelo@example.hu", "ACK", b64($"{lines(0)(10)}|AA{vbLf}{lines(1)(10)}|AA"))
                smtp.Send("labor@example.hu", "rendelo@example.hu", $"LAB|{lines(0)(10)}", b64("MSH|^~\&|LAB|NKK|||20261210120000||ORU^R01|1|P|2.3" & vbCr & "PID|1||111111110" & vbCr &
                          "OBR|1|" & lines(0)(10) & "||VERKEP" & New String("|"c, 18) & "20261210120000" & vbCr & "OBX|1|NM|HGB^Hemoglobin||142|g/l" & vbCr & "OBX|2|NM|GLU^Glukoz||6.8|mmol/l" & vbCr))
            End Using
            comm.Controls.Find("B_GetDocs", True).OfType(Of Button)().Single().PerformClick()
            Dim status = comm.Controls.Find("StatusStrip1", True).OfType(Of StatusStrip)().Single().Items("CommStatus")
            Assert.True(Dialogs.WaitFor(Function() status.Text = "Adatok fogadása kész"))
            Activate(comm)
            Dim docs = comm.Controls.Find("ReceivedDocs", True).OfType(Of ListView)().Single()
            Assert.Equal({"Laboreredmény"}, docs.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(3).Text))
            docs.Items(0).Checked = True
            Dialogs.Answer(DialogResult.Yes)      ' process it?
            comm.Controls.Find("B_ProcDoc", True).OfType(Of Button)().Single().PerformClick()
            Dim labor = LaborForm.Results(card.ExtraID)
            Assert.Equal({"Hemoglobin|142 g/l", "Glükóz|6,8 mmol/l"}, labor.Rows.Cast(Of DataRow)().Select(Function(r) r(0) & "|" & r("2026.12.10")))
            ' The request of the result leaves the list; the other stays, sent and taken.
            comm.Controls.Find("B_SendLab", True).OfType(Of Button)().Single().PerformClick()
            Assert.Equal({lines(1)(10) & " Feladva"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text & " " & i.SubItems(4).Text))
            comm.Close()
        End Using
    End Sub

End Class
