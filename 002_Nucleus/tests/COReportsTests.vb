Imports Nucleus

''' <summary>
''' The monthly NEAK reports window (MD job 74, CO job 41: 002's Jelentesek with its patient log EllNaplo), opened
''' from MD's Kimutatások menu (Jelentések).
''' </summary>
Public Class COReportsTests

    <Fact>
    Public Sub MD74_CO41_MonthlyReports_WriteTheImagingAndEUReportsAndTheLogListsTheMonthsExams()
        Dialogs.Reset()
        Dim md = BeginMD("ProgramOptions=MECT")
        ' The provider's identifier in its nine characters, as NEAK gives it, and the practice chosen by it.
        App.SzolgaltatoAdatok.Azonosito = "E12345678"
        App.SavePraxisData("", md.OrvosAdatok)
        Click(md.MainMenu, "CHGREND")
        ' The doctor's OJOTE login, set as the TAJ check's password, is the practice's too.
        Dialogs.TypeIn("OBVN-12345USER", "titok")
        Click(md.MainMenu, "TAJELL_PWD")
        ' No OENO codes of the CT/MR report (INDEX 31) ship, none being at hand from a public source: the test enters one.
        App.DBConn.RunSqlCmd("INSERT INTO OENO (OENO_KOD, OENO_NEV, [INDEX], JEL) VALUES ('34000', 'CT vizsgálat', '31', '')")
        ' A Hungarian patient registered on the new-patient card (citizenship HUN by default) and an EU insured.
        Register(md, "Kiss", "Anna", "1960.01.01", "2 - Nő", "111 111 110")
        Patient("Müller", "Hans", "1970.05.06", "1 - Férfi", "000 000 000")
        ' The EU insured's card is recorded from his master card's e-card button, its country chosen from those offered.
        Choose("Müller")
        Click(md.MainMenu, "Btn02")
        Dialogs.Answer(Sub(f)
                           Dim grid = f.Controls.OfType(Of TableLayoutPanel)().Single()
                           For Each b In grid.Controls.OfType(Of TextBox)().Zip({"123456789", "Müller", "Hans", "AOK", "AOK Bayern", "80276001"}, Function(x, v) (x, v))
                               b.x.Text = b.v
                           Next
                           Dim country = grid.Controls.OfType(Of ComboBox)().Single()
                           country.SelectedItem = country.Items.Cast(Of String)().Single(Function(c) c.StartsWith("DE - "))
                           CType(f.AcceptButton, Button).PerformClick()
                       End Sub)
        Press(Card("Torzskarton"), "_ECARDBUTTON")
        Card("Torzskarton").Close()
        ' Each exam is recorded on the CT card, NEAK financed: the EU insured's in category 0E.
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each p In {("Kiss", "1"), ("Müller", "0E")}
            Choose(p.Item1)
            Click(md.MainMenu, "Btn0302")
            Dim ctmr = Card("CTMR")
            Assert.True(ctmr.FindPanel("ELLATASNAPLO").GetControl("OEPFIN").Visible)
            ctmr.SetControlValue("ELLATASNAPLO", "OEPFIN", "True")
            ctmr.SetControlValue("OEPFINA", "TERKAT", p.Item2)
            ctmr.SetControlValue("VIZSGADATOK", "VIZSGTIME", "10:30")
            Dim codes = CType(ctmr.FindPanel("VIZSGADATOK").GetControl("OENOList"), nedListView)
            GetType(Control).GetMethod("OnMouseUp", flags).Invoke(codes, {New MouseEventArgs(MouseButtons.Left, 1, 5, codes.Height - 5, 0)})
            codes.EditBox.Text = "34000"
            GetType(Control).GetMethod("OnKeyDown", flags).Invoke(codes.EditBox, {New KeyEventArgs(Keys.Enter)})
            Press(ctmr, "BtnSave")
            ctmr.Close()
        Next
        Dim shown As String() = Nothing
        Dim folder = Path.Combine(Path.GetTempPath(), $"neak-{Guid.NewGuid():N}")
        Directory.CreateDirectory(folder)
        Dim ctFile = Path.Combine(folder, $"cj5{Today:MM}.txt"), euFile = Path.Combine(folder, "TET5.INT")
        ' MD's menu opens the reports of this month: the patient log lists its exams, the CT/MR and EU reports are written.
        Dialogs.Answer(Sub(reports)
                           Dim r = CType(reports, Global.Nucleus.Jelentesek)
                           r.Szolgaltato.SelectedIndex = 0
                           r.CTMREV.Text = Today.ToString("yyyy") : r.CTMRHO.Text = Today.ToString("MM")
                           r.EUEV.Text = Today.ToString("yyyy") : r.EUHO.Text = Today.ToString("MM")
                           Dialogs.Answer(Sub(f)
                                              Dim log = CType(f, EllNaplo)
                                              shown = log.EllNaploView.Rows.Cast(Of DataGridViewRow)().Select(Function(x) $"{x.Cells(1).Value}|{x.Cells(5).Value.ToString().Trim()}").ToArray()
                                              f.Close()
                                          End Sub)
                           Dialogs.Later(r, Sub() r.Lista_Button.PerformClick(),
                                         Sub()
                                             r.CTMRJEL.Checked = True
                                             r.EUJEL.Checked = True
                                             r.KimenetiFolder.Text = folder
                                             r.OK_Button.PerformClick()
                                         End Sub,
                                         Sub() Dialogs.WaitFor(Function() IO.File.Exists(euFile) AndAlso r.Enabled),
                                         Sub() r.Close())
                       End Sub)
        Click(md.MainMenu, "Btn0108")
        Assert.Equal({"Kiss Anna (1960.01.01)|111111110", "Müller Hans (1970.05.06)|123456789"}, shown.OrderBy(Function(s) s))
        Dim ct = IO.File.ReadAllLines(ctFile, Text.Encoding.GetEncoding(852))
        Assert.Equal(2, ct.Count(Function(l) l.Contains("34000")))
        Assert.Contains(ct, Function(l) l.Contains("E34000") AndAlso l.Contains("123456789") AndAlso l.Contains("DEU"))
        Assert.Contains(ct, Function(l) l.Contains("134000") AndAlso l.Contains("111111110") AndAlso l.Contains("HUN"))
        Assert.Matches("EUCARD.*123456789.*Müller.*DE", IO.File.ReadAllLines(euFile, Text.Encoding.GetEncoding(852)).Single())
        ' Each report's cover sheet is shown to be printed.
        Dim covers = Application.OpenForms.OfType(Of telroZo.Common.nedReports.nedReportForm)().ToDictionary(Function(f) f.Title, Function(f) f.GetReportElement("TEXT1").Text)
        Assert.Contains("Teszt Háziorvosi Praxis", covers("Kisérőjegyzék"))
        Assert.Contains("TET5.INT", covers("Elszámoláson alapuló (EU kártyás) ellátások havijelentése"))
    End Sub

End Class
