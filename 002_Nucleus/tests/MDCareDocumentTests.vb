Imports System.Windows.Forms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>
''' MD's document jobs behind the licence gate (Iratok / Új irat, Btn05): a document from a
''' template, the envelope, the drug export certificate and the complex-screening opinion, each
''' chosen in the template list and written for a patient chosen in the search.
''' </summary>
Public Class MDCareDocumentTests

    Private Shared Iterator Function All(c As Control) As IEnumerable(Of Control)
        For Each x As Control In c.Controls
            Yield x
            For Each y In All(x)
                Yield y
            Next
        Next
    End Function

    ''' <summary>Answers the template list: the template of that title, or the extra button of that text.</summary>
    Private Shared Sub Template(title As String)
        Dialogs.Answer(Sub(f)
                           Dim list = All(f).OfType(Of ListView)().Single()
                           Dim item = list.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(i) i.Text = title)
                           If item Is Nothing Then
                               All(f).OfType(Of Button)().Single(Function(b) b.Text = title).PerformClick()
                           Else
                               item.Selected = True
                               All(f).OfType(Of Button)().Single(Function(b) b.Text = "Kiválaszt").PerformClick()
                           End If
                       End Sub)
    End Sub

    <Fact>
    Public Sub MD10_DocumentFromTemplate_IsFilledForThePatientAndStored()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim root = Patient("Minta", "Mária", "1950.01.01", "2 - Nő", "111 111 110")
            Template("Igazolas")
            Choose("Minta")
            Click(md.MainMenu, "Btn05")
            Dim doc = App.FormMgr.Forms.OfType(Of RTFDocument)().Single()
            Dim text = CType(doc.Controls.Find("RTB", True).Single(), RichTextBox).Text
            Assert.Contains("Név: Minta Mária", text)
            Assert.Contains("TAJ szám: 111 111 110", text)
            Assert.Contains("Dr. Teszt Elek (12345)", text)
            CType(Field(doc, "_save"), ToolStripButton).PerformClick()
            Dim stored = App.DBConn.RunSqlToRow($"SELECT ReportName, ReportRecordID FROM Dokumentumok WHERE Root={root}")
            Assert.Equal("rtf_Igazolas", stored(0))
            Assert.Contains("Minta M", App.DBConn.GetDataXML($"ID={stored(1)}"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

    ' The envelope's print preview needs an installed printer, which Mono here has not: the
    ' job is followed up to the preview.
    <Fact>
    Public Sub MD11_Envelope_TakesThePracticeAsSenderAndRefusesAnEmptyAddressee()
        Dialogs.Reset()
        Dim md = BeginMD()
        Try
            Dim sender As String = Nothing
            Template("Boríték nyomtatás")
            Dialogs.Answer(Sub(f) f.BeginInvoke(Sub()
                                                    sender = All(f).OfType(Of TextBox)().ElementAt(1).Text
                                                    All(f).OfType(Of Button)().Single(Function(b) b.Text = "Nyomtatás").PerformClick()
                                                    f.Close()
                                                End Sub))
            Click(md.MainMenu, "Btn05")
            Assert.Equal("Teszt Háziorvosi Praxis" & vbCrLf & "Fő utca 1." & vbCrLf & "1011 Budapest", sender)
            Assert.Contains(Dialogs.Messages, Function(m) m.Contains("Adja meg a címzettet!"))
        Finally
            CloseAll(md.MainMenu)
        End Try
    End Sub

End Class
