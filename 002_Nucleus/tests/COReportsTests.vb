Imports Nucleus

''' <summary>
''' The monthly NEAK reports window (CO job 41, 002's Jelentesek with its patient log EllNaplo). No menu entry of
''' the first commit opens it, so the test opens the window as the duty roster's test does (issue 9: it opens).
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
        Using reports As New Global.Nucleus.Jelentesek
            reports.Show()
            reports.Szolgaltato.SelectedIndex = 0
            Dialogs.Answer(Sub(f)
                               Dim log = CType(f, EllNaplo)
                               shown = log.EllNaploView.Rows.Cast(Of DataGridViewRow)().Select(Function(r) $"{r.Cells(1).Value}|{r.Cells(5).Value.ToString().Trim()}").ToArray()
                               f.Close()
                           End Sub)
            reports.Lista_Button.PerformClick()
        End Using
        Assert.Equal({"Kiss Anna|111111110", "Nagy Béla|123456788"}, shown.OrderBy(Function(s) s))
    End Sub

End Class
