' The first two tests are pure calculations: pregnancy dates, master card expiry, and Hadlock ages
' and ratios written into ListViews. Only the vaccination sheet needs a fresh test database with
' an OLTASOK schedule table and an Oltasok record. The first test uses NucleusApp without a new
' database.
Imports System.IO
Imports System.Windows.Forms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel
Imports Xunit

''' <summary>
''' The rules behind the application's lists: pregnancy dates, master card expiry, fetal
''' biometry and the vaccination sheet.
''' </summary>
<Collection("NucleusApp")>
Public Class ListsTests

    <Fact>
    Public Sub PregnancyDatesAndMasterCardExpiry()
        Dim app = NucleusApplication.NucleusApp
        Dim vizsg As New Date(2024, 5, 10)
        ' 59 days after the last menstruation: 8 weeks 3 days; delivery 280 days after it.
        Dim terh = NucleusApplication.CalcTerhHetNap("2024.03.12", vizsg)
        Assert.Equal(Tuple.Create(8, 3), terh)
        Assert.Equal("2024.12.17", app.CalcSzulIdo(vizsg, terh.Item1, terh.Item2))
        ' The string "08 hét 3 nap" is parsed to the same 8 weeks 3 days; a bare "8" means 8 weeks
        ' 0 days, which moves the date three days later, to 2024.12.20.
        Assert.Equal("2024.12.17", app.CalcSzulIdo(vizsg, "08 hét 3 nap"))
        Assert.Equal("2024.12.20", app.CalcSzulIdo(vizsg, "8"))
        ' An empty date gives 0 weeks 0 days instead of failing.
        Assert.Equal(Tuple.Create(0, 0), NucleusApplication.CalcTerhHetNap("", vizsg))

        ' A child's card runs to the 14th birthday; an adult's has no end; no birth date: Nothing.
        Assert.Equal("2024.03.01", NucleusApplication.CalcTorzskartErv("2023.09.01", "2010.03.01"))
        ' On 2023.09.01 the 14th birthday, 2024.03.01, is still ahead and is returned; from that
        ' day on the result is "".
        Assert.Equal("", NucleusApplication.CalcTorzskartErv("2024.03.01", "2010.03.01"))
        Assert.Null(NucleusApplication.CalcTorzskartErv("2024.03.01", ""))
    End Sub

    <Fact>
    Public Sub FetalBiometryGivesHadlockAgesAndRatios()
        Dim bio As New ListView
        For Each c In {"Paraméter", "Érték", "MET", "Hét"}
            bio.Columns.Add(c, c)
        Next
        bio.Items.Add(New ListViewItem({"CRL", "45", "HADLOCK", ""}))
        bio.Items.Add(New ListViewItem({"AC", "200", "HADLOCK", "x"}))
        bio.Items.Add(New ListViewItem({"FL", "40", "HADLOCK", ""}))
        bio.Items.Add(New ListViewItem({"NT", "1,5", "", "x"}))
        Dim calc As New ListView
        calc.Columns.Add("Paraméter", "Paraméter")
        calc.Columns.Add("Érték", "Érték")
        calc.Items.Add(New ListViewItem({"FL/AC", ""}))
        calc.Items.Add(New ListViewItem({"FL/BPD", "x"}))

        NucleusApplication.ProcessMBIOM(bio, calc)

        ' Only rows marked HADLOCK get a week; the "x" already in AC's column is overwritten, and
        ' NT, which has no method, is cleared.
        Assert.Equal({"11 hét 2 nap", "24 hét 4 nap", "22 hét 6 nap", ""}, bio.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(3).Text))
        ' FL/AC is 40 / 200 = 20 %, formatted with the current culture's decimal separator.
        Assert.Equal((20.0).ToString("0.0") & " %", calc.Items(0).SubItems(1).Text)
        ' There is no BPD row, so FL/BPD is cleared rather than left as "x".
        Assert.Equal("", calc.Items(1).SubItems(1).Text)
    End Sub

    <Fact>
    Public Sub VaccinationSheetMatchesDosesAndAges()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn
        Assert.True(db.RunSqlCmd("CREATE TABLE OLTASOK (ONEV NVARCHAR(100) NOT NULL, NEM NCHAR(1) NULL, KORCS NVARCHAR(20) NULL, KORTOL INT NULL, KORIG INT NULL, IDEGYS NVARCHAR(20) NULL)"))
        db.RunSqlCmd("INSERT INTO OLTASOK VALUES ('DTPa', NULL, '2 hónapos', 2, 3, 'H')")
        db.RunSqlCmd("INSERT INTO OLTASOK VALUES ('DTPa', NULL, '4 hónapos', 4, 5, 'H')")
        db.RunSqlCmd("INSERT INTO OLTASOK VALUES ('MMR', NULL, '15 hónapos', 15, NULL, 'H')")
        db.RunSqlCmd("INSERT INTO OLTASOK VALUES ('HPV', '2', '12 éves', 12, 13, 'E')")
        db.RunSqlCmd("INSERT INTO OLTASOK VALUES ('Bárányhimlő', '1', '1 éves', 1, 1, 'E')")
        ' One DTPa dose given: the first dose of the schedule is given, the second is missed.
        db.RunSqlAddRecord("Oltasok", 1, "Oltások", 7, 0, "<Record><List Name=""OLTASOK""><ListItem DATUM=""2024.03.01"" Oltóanyag=""DTPa (Infanrix)"" OLT_A_SZ=""A1"" Megjegyzés="""" /></List></Record>")
        ' The girl is 15 months and 3 days old: the 2- and 4-month DTPa doses are past, MMR at 15
        ' months is due, and HPV at 12 years lies ahead; Bárányhimlő is not listed for her.
        Dim girl As New Person With {.OldID = 7, .Nem = "2", .SzulIdo = Today.AddMonths(-15).AddDays(-3).ToString("yyyy.MM.dd")}

        Dim lap = app.CreateOltasiLap(girl, False)
        ' The single given dose is shown against the first DTPa line with its date, and the second
        ' DTPa line counts as missed.
        Assert.Equal({"DTPa 2024.03.01 Beadva", "DTPa  Elmaradt", "MMR  Esedékes", "HPV  "},
                     lap.Select(Function(i) $"{i.SubItems(2).Text} {i.SubItems(1).Text} {i.SubItems(3).Text}"))
        ' Tag holds the dose name only on missed and due lines, which are the ones the True call
        ' below returns.
        Assert.Equal({Nothing, "DTPa", "MMR", Nothing}, lap.Select(Function(i) CStr(i.Tag)))
        Assert.Equal({"DTPa", "MMR"}, app.CreateOltasiLap(girl, True).Select(Function(i) i.SubItems(2).Text))
    End Sub

End Class
