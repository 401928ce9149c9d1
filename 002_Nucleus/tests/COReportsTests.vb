Imports Nucleus

''' <summary>
''' The monthly NEAK reports window (MD job 74, CO job 41: 002's Jelentesek with its patient log EllNaplo), opened
''' from MD's Kimutatások menu (Jelentések).
''' </summary>
Public Class COReportsTests

    <Fact>
    Public Sub CO41_MonthlyReports_PatientLogListsTheMonthsImagingExams()
        Dialogs.Reset()
        BeginMD("OJOTE_1=")
        Dim month = Today.AddMonths(-1)
        App.DBConn.RunSqlCmd("INSERT INTO OENO (OENO_KOD, OENO_NEV, [INDEX], JEL) VALUES ('34000', 'CT vizsgálat', '31', '')")
        For Each p In {(1, "Kiss Anna", "111 111 110"), (2, "Nagy Béla", "123 456 788")}
            Dim root = App.DBConn.RunSqlAddRecord("SzemAdatok", 1, p.Item2, 0, 0, $"<Record TAJSZAM=""{p.Item3}"" SZUL_IDO=""1960.01.0{p.Item1}"" />")
            App.DBConn.RunSqlCmd($"UPDATE Data SET Root={root} WHERE ID={root}")
            Dim card = App.DBConn.RunSqlAddRecord("CTMR", 1, p.Item2, root, root, "<Record />")
            App.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen, ExtraID) VALUES ({card}, {root}, 'CTMR', '{month:yyyyMM}1{p.Item1}', 1)")
            App.DBConn.RunSqlAddRecord("CTMRVizsg", 1, "", card, card, "<Record Modality=""CT"" VIZSGTIME=""10:30""><List Name=""OENOList""><ListItem OENO_KOD=""34000"" /></List></Record>")
            App.DBConn.RunSqlAddRecord("OEPFIN", 1, "", card, card, $"<Record _TERKAT=""1"" KEROORV=""12345"" NAPLOSZ=""{p.Item1}"" />")
        Next
        Dim shown As String() = Nothing
        Dim folder = Path.Combine(Path.GetTempPath(), $"neak-{Guid.NewGuid():N}")
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, $"cj5{month:MM}.txt")
        ' MD's menu opens the reports: the patient log lists the month's exams, and the CT/MR report is written.
        Dialogs.Answer(Sub(reports)
                           Dim r = CType(reports, Global.Nucleus.Jelentesek)
                           r.Szolgaltato.SelectedIndex = 0
                           Dialogs.Answer(Sub(f)
                                              Dim log = CType(f, EllNaplo)
                                              shown = log.EllNaploView.Rows.Cast(Of DataGridViewRow)().Select(Function(x) $"{x.Cells(1).Value}|{x.Cells(5).Value.ToString().Trim()}").ToArray()
                                              f.Close()
                                          End Sub)
                           Dialogs.Later(r, Sub() r.Lista_Button.PerformClick(),
                                         Sub()
                                             r.CTMRJEL.Checked = True
                                             r.KimenetiFolder.Text = folder
                                             r.OK_Button.PerformClick()
                                         End Sub,
                                         Sub() Dialogs.WaitFor(Function() IO.File.Exists(file) AndAlso r.Enabled),
                                         Sub() r.Close())
                       End Sub)
        Click(Program.MD.MainMenu, "Btn0108")
        Assert.Equal({"Kiss Anna|111111110", "Nagy Béla|123456788"}, shown.OrderBy(Function(s) s))
        Assert.True(IO.File.Exists(file), String.Join(" / ", Dialogs.Messages))
        Assert.Equal(2, IO.File.ReadAllLines(file).Count(Function(l) l.Contains("34000")))
    End Sub

End Class
