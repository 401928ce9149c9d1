Imports Nucleus
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

''' <summary>
''' The communicator (MD job 36), opened from MD's menu: a lab's result mail is received from the mail server,
''' listed, and its PDF stored in the archive of the patient whose TAJ it names, as a user does it.
''' </summary>
Public Class NucleusCommTests

    ''' <summary>Lets the window work (and the mail thread report) until the condition holds, at most 30 s.</summary>
    Private Shared Sub PumpUntil(done As Func(Of Boolean))
        Dim sw = Stopwatch.StartNew()
        Do Until done() OrElse sw.Elapsed.TotalSeconds > 30
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub MD36_LabResultsByEMail_AreListedAndArchivedToThePatient()
        Dialogs.Reset()
        Dim md = BeginMD("NucleusCOMMEnabled=true")
        Dim app = NucleusApplication.NucleusApp
        Dim temp = Path.Combine(app.AppDataFolder, "comm")
        app.AppConfig.ArchFolder = temp & "-arch"
        app.SetArchiveFile()
        Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "123 456 788")

        ' The lab's one-page result sheet naming the patient's TAJ.
        Dim builder As New PdfDocumentBuilder
        Dim font = builder.AddStandard14Font(Standard14Font.Helvetica)
        Dim page = builder.AddPage(PageSize.A4)
        page.AddText("Centrum Labor - laborlelet", 14, New PdfPoint(50, 750), font)
        page.AddText("Beteg TAJ:123456788", 12, New PdfPoint(50, 720), font)
        Dim pdf = builder.Build()
        Dim attName = $"lelet_{Guid.NewGuid():N}.pdf"

        Using server As New MailServer.MailServer(temp & "-mail", 0, 0)
            app.DBConn.SetConfig("CommClient", $"127.0.0.1|{server.Pop3Port}|rendelo|titok|-")
            Using smtp As New Net.Mail.SmtpClient("127.0.0.1", server.SmtpPort), msg As New Net.Mail.MailMessage("eredmeny@centrumlab.hu", "rendelo@example.hu", "Laborlelet", "Mellékelve a lelet.")
                msg.Attachments.Add(New Net.Mail.Attachment(New MemoryStream(pdf), attName, "application/pdf"))
                smtp.Send(msg)
            End Using

            Click(md.MainMenu, "NUCKOMM")
            Using comm = CType(app.AppForms.NucleusKomm, NucleusComm)
                Activate(comm)
                Dim status = Find(Of StatusStrip)(comm, "StatusStrip1").Items("CommStatus")
                Dim list = Find(Of ListView)(comm, "ReceivedDocs")
                PumpUntil(Function() status.Text = "Inicializálva")
                Assert.Equal("Inicializálva", status.Text)
                Find(Of Button)(comm, "B_GetDocs").PerformClick()
                PumpUntil(Function() status.Text <> "Adatok fogadása...")
                Assert.Equal("Adatok fogadása kész", status.Text)
                ' Back in the window (it was not the active one when the mail came), the new result is listed.
                Activate(comm)
                Dim row = list.Items.Cast(Of ListViewItem).Single()
                Assert.Equal({"Laborlelet", attName, "Új"}, {row.SubItems(3).Text, row.SubItems(4).Text, row.SubItems(5).Text})
                Assert.Empty(server.Messages())

                ' The checked result is brought in after the question is answered with Yes.
                row.Checked = True
                Using answer As New Timer With {.Interval = 200}
                    AddHandler answer.Tick, Sub()
                                                ' The question's default button is Yes.
                                                For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot comm AndAlso x.Modal AndAlso TypeOf x.AcceptButton Is Button).ToList()
                                                    CType(f.AcceptButton, Button).PerformClick()
                                                Next
                                            End Sub
                    answer.Start()
                    Find(Of Button)(comm, "B_ProcDoc").PerformClick()
                End Using
                Assert.Empty(list.Items)
            End Using
        End Using

        CloseAll(md.MainMenu)
        app.AppConfig.ArchFolder = ""
        Dim doc = app.DBConn.RunSqlToRow($"SELECT DocType, Description, Status, ArchiveFile, ReportRecordID FROM Dokumentumok WHERE Root={root}")
        Assert.Equal({"Laborlelet", "laboreredmény", "128"}, {CStr(doc(0)), CStr(doc(1)), CStr(doc(2))})
        Assert.True(IsDBNull(doc(4)))
        Assert.Equal(pdf, File.ReadAllBytes(Path.Combine(app.ArchiveFolder, CStr(doc(3)).Replace("\"c, Path.DirectorySeparatorChar))))
        Assert.Equal(0L, CLng(app.DBConn.RunScalarQry("SELECT COUNT(*) FROM Communicator")))
    End Sub

End Class
