' Lets the user pick one of many statistics reports with radio buttons, set the period or other
' inputs for it, and run it with OK. The constructor can disable a fixed set of options in ugy
' mode, Load fills in default periods, and the shared CheckedChanged handler enables only the
' inputs of the checked option. OK_Button_Click calls the report method for the first checked
' option and shows a wait cursor while it runs. InfluHeti queries one week of visits and
' respiratory diagnoses, counts them by weekday and by age band through GetKorcsop, and passes an
' RTF report to ShowStat.
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common


Partial Public Class Statisztikak
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared application object; InfluHeti takes its database connection from it, and the
    ''' logged-in user's Praxis, which adds a Prx filter when it is not 0.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    ''' <summary>
    ''' False unless the constructor was called with ugy set; ReadOnly, so it can be assigned only
    ''' here or in the constructor.
    ''' </summary>
    Private ReadOnly UGYELET As Boolean = False

    ''' <summary>
    ''' Creates an instance of the class.
    ''' </summary>
    ''' <param name="ugy">Is "ugyeleti" mode selected?</param>
    Public Sub New(ugy As Boolean)

        ' Hivás a Tervezõ számára.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        If ugy Then
            ' These options are disabled before the form is shown, so they can't be checked.
            ' Options not listed, such as RB_Receptek, RB_ELLATAS, RB_FORG, RB_FORG2 and
            ' RB_COVOLT, stay selectable. B_BNO also stays disabled, because the CheckedChanged
            ' handler enables it only while RB_BNO is checked.
            RB_KARTYASZAM.Enabled = False
            RB_BNO.Enabled = False
            B_BNO.Enabled = False
            RB_GOND.Enabled = False
            RB_KARTYASZAM2.Enabled = False
            RB_NOVFORG.Enabled = False
            RB_BETGY.Enabled = False
            RB_BETFELN.Enabled = False
            OSAPXML.Enabled = False
            RB_Daganat.Enabled = False
            RB_InfluHeti.Enabled = False
            RB_HMAP.Enabled = False
            RB_ELLSZER.Enabled = False
            RB_InfluInf.Enabled = False
            RB_KARTYASZAM3.Enabled = False
            RB_ANAPLO.Enabled = False
            RB_OltasIgeny.Enabled = False
            RB_SZURELO.Enabled = False
            UGYELET = True
        End If

    End Sub

    ''' <summary>
    ''' Closes the form and returns Cancel as the dialog result without running a report.
    ''' </summary>
    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Statisztikak_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' The From pickers of the date-range reports default to yesterday; the To pickers keep
        ' whatever the designer set.
        Dim mdate As Date = DateAdd(DateInterval.Day, -1, Today)
        FROM_RCPT.Value = mdate
        FROM_ELL.Value = mdate
        FROM_FORG.Value = mdate
        FROM_NOV.Value = mdate
        FROM_FORG2.Value = mdate

        ' Four days back chooses the week to report. On a Monday this is the previous Thursday, so
        ' the previous week is chosen; on a Friday it is that week's Monday, so the current week
        ' is chosen.
        mdate = DateAdd(DateInterval.Day, -4, Today)
        INFL_EV.Text = mdate.Year.ToString
        ' Weeks start on Monday, and week 1 is the first week with at least four days in the new
        ' year. The number is padded to two digits, and InfluHeti later reads this text back as
        ' the week.
        INFL_HET.Text = DatePart(DateInterval.WeekOfYear, mdate, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays).ToString("00")

        ' One month back. On 15 March the fields show February of the same year, and in January
        ' they show December of the previous year.
        mdate = DateAdd(DateInterval.Month, -1, Today)
        ELLSZER_EV.Text = mdate.Year.ToString
        ' For DateInterval.Month the week arguments have no effect; the From and To months both
        ' start as the same previous month.
        ELLSZER_HO.Text = DatePart(DateInterval.Month, mdate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1).ToString("00")
        ELLSZER_HOIG.Text = DatePart(DateInterval.Month, mdate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1).ToString("00")

        ' The OLIG year defaults to the current year and the HMAP year to the previous one.
        OLIG_EV.Text = Today.Year.ToString
        HMAP_EV.Text = Today.AddYears(-1).Year.ToString

        ' mdate still holds the date one month back, so in January SZ_EV shows the previous year;
        ' SZ_HO is not set here.
        SZ_EV.Text = mdate.Year.ToString

    End Sub

    ''' <summary>
    ''' Runs for every option and recomputes each input's Enabled from its own radio button, so only
    ''' the inputs of the checked option can be edited. Options without inputs, such as RB_BETGY,
    ''' RB_Daganat or RB_COVOLT, only cause the others to be disabled. The handler gives the same
    ''' result each time, so running once for the unchecked button and once for the checked one is
    ''' harmless.
    ''' </summary>
    Private Sub Opcio_CheckedChanged(sender As Object, e As EventArgs) Handles RB_KARTYASZAM.CheckedChanged, RB_Receptek.CheckedChanged,
        RB_ELLATAS.CheckedChanged, RB_FORG.CheckedChanged, RB_BNO.CheckedChanged, RB_KARTYASZAM2.CheckedChanged, RB_NOVFORG.CheckedChanged,
        RB_BETGY.CheckedChanged, RB_BETFELN.CheckedChanged, RB_InfluHeti.CheckedChanged, RB_HMAP.CheckedChanged, RB_ELLSZER.CheckedChanged,
        RB_Daganat.CheckedChanged, RB_GOND.CheckedChanged, RB_InfluInf.CheckedChanged, RB_FORG2.CheckedChanged, RB_ANAPLO.CheckedChanged,
        RB_OltasIgeny.CheckedChanged, RB_SZURELO.CheckedChanged, RB_KARTYASZAM3.CheckedChanged, RB_COVOLT.CheckedChanged

        DT_KARTYAK.Enabled = RB_KARTYASZAM.Checked
        FROM_RCPT.Enabled = RB_Receptek.Checked
        TO_RCPT.Enabled = RB_Receptek.Checked
        FROM_ELL.Enabled = RB_ELLATAS.Checked
        TO_ELL.Enabled = RB_ELLATAS.Checked
        FROM_FORG.Enabled = RB_FORG.Checked
        TO_FORG.Enabled = RB_FORG.Checked

        B_BNO.Enabled = RB_BNO.Checked
        DT_KARTYAK2.Enabled = RB_KARTYASZAM2.Checked
        FROM_NOV.Enabled = RB_NOVFORG.Checked
        TO_NOV.Enabled = RB_NOVFORG.Checked
        INFL_EV.Enabled = RB_InfluHeti.Checked
        INFL_HET.Enabled = RB_InfluHeti.Checked
        HMAP_EV.Enabled = RB_HMAP.Checked
        ELLSZER_EV.Enabled = RB_ELLSZER.Checked
        ELLSZER_HO.Enabled = RB_ELLSZER.Checked
        ELLSZER_HOIG.Enabled = RB_ELLSZER.Checked
        FROM_FORG2.Enabled = RB_FORG2.Checked
        DT_KARTYAK3.Enabled = RB_KARTYASZAM3.Checked
        TO_FORG2.Enabled = RB_FORG2.Checked
        ANAPL_EV.Enabled = RB_ANAPLO.Checked
        ANAPL_HO.Enabled = RB_ANAPLO.Checked
        OLIG_EV.Enabled = RB_OltasIgeny.Checked
        OLIG_NEV.Enabled = RB_OltasIgeny.Checked
        CB_OLIG.Enabled = RB_OltasIgeny.Checked
        SZ_EV.Enabled = RB_SZURELO.Checked
        SZ_HO.Enabled = RB_SZURELO.Checked

    End Sub

    ''' <summary>
    ''' The first checked option in this order decides which report runs; if none is checked,
    ''' nothing runs.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click

        Cursor.Current = Cursors.WaitCursor

        If RB_KARTYASZAM.Checked Then
            KartyaStat1()
        ElseIf RB_Receptek.Checked Then
            ReceptStat1()
        ElseIf RB_ELLATAS.Checked Then
            Ellatasok1()
        ElseIf RB_FORG.Checked Then
            Forgalom1()
        ElseIf RB_FORG2.Checked Then
            Forgalom2()
        ElseIf RB_BNO.Checked Then
            ' BNOStat1 serves four options; the codes "0", "1", "2" and "3" belong to RB_BNO,
            ' RB_BETGY, RB_BETFELN and RB_InfluInf.
            BNOStat1("0")
        ElseIf RB_GOND.Checked Then
            Gondozasok()
        ElseIf RB_KARTYASZAM2.Checked Then
            KartyaStat2()
        ElseIf RB_NOVFORG.Checked Then
            NovForgalom()
        ElseIf RB_ANAPLO.Checked Then
            NovForgalom2()
        ElseIf RB_BETGY.Checked Then
            BNOStat1("1")
        ElseIf RB_BETFELN.Checked Then
            BNOStat1("2")
        ElseIf RB_InfluHeti.Checked Then
            InfluHeti()
        ElseIf RB_Daganat.Checked Then
            DaganatosMegbet()
        ElseIf RB_KARTYASZAM3.Checked Then
            KartyaStat3()
        ElseIf RB_HMAP.Checked Then
            KartyaStat4()
        ElseIf RB_ELLSZER.Checked Then
            Ellszerek()
        ElseIf RB_InfluInf.Checked Then
            BNOStat1("3")
        ElseIf RB_OltasIgeny.Checked Then
            ' With CB_OLIG checked the monthly variant runs, otherwise the plain one.
            If CB_OLIG.Checked Then
                OltasigenyHavi()
            Else
                Oltasigeny()
            End If
        ElseIf RB_SZURELO.Checked Then
            SzuresElojegyz()
        ElseIf RB_COVOLT.Checked Then
            CovOltStat()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Builds the weekly report for year INFL_EV and week INFL_HET. It counts all visits per day,
    ''' and new patients with diagnoses whose BNO code starts with J0, J1 or J2 or with J10 or J11,
    ''' per weekday and per age band.
    ''' </summary>
    Private Sub InfluHeti()
        Dim arrbetegek As New List(Of Long)
        ' DayOfWeek of 1 January (Sunday 0, moved to 7). Monday to Thursday get 7 added, because
        ' then 1 January lies in week 1, which starts on the Monday before it. The year text must
        ' convert with CDate as yyyy.01.01.
        Dim firstDayOfYear As Integer = CDate(String.Format("{0}.01.01", INFL_EV.Text)).DayOfWeek
        If firstDayOfYear = 0 Then firstDayOfYear = 7
        If firstDayOfYear <= 4 Then firstDayOfYear += 7
        ' Monday of the chosen week. For 2021, 1 January is a Friday (5), so week 1 gives 7-5+1 =
        ' 3 days after it, Monday 4 January. For 2020 it is a Wednesday (3+7 = 10), so 7-10+1 = -2
        ' gives Monday 30 December 2019.
        Dim mdate As Date = DateAdd(DateInterval.Day, CInt(INFL_HET.Text) * 7 - firstDayOfYear + 1, CDate(INFL_EV.Text & ".01.01"))
        ' A patient who had a matching diagnosis in the 30 days before the week is not counted as
        ' a new case.
        Dim prev30day As Date = DateAdd(DateInterval.Day, -30, mdate)
        Dim prev1day As Date = DateAdd(DateInterval.Day, -1, mdate)
        ' Day arrays: indexes 0-4 are Monday to Friday, 5 collects the weekend, 6 is never filled.
        ' Age arrays: GetKorcsop returns 1-11, so indexes 0 and 12 stay 0.
        Dim limCount = New Integer(6) {}
        Dim patCount = New Integer(6) {}
        Dim lunPatCount = New Integer(6) {}
        Dim korpCount As Integer() = New Integer(12) {}
        Dim lunKorpCount As Integer() = New Integer(12) {}
        Dim limSum As Integer = 0
        Dim patSum As Integer = 0
        Dim lunSum As Integer = 0

        ' Visits per day: records whose Type starts with Vizsg, opened Monday to Sunday of the
        ' week. DateOpen is compared as yyyyMMdd text.
        Dim dt1 As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT DateOpen,Count(1) MEGJ FROM KARTONOK WHERE [Type] Like 'Vizsg%' AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2} GROUP BY DateOpen", mdate, DateAdd(DateInterval.Day, 6, mdate).ToString("yyyyMMdd"), IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND Prx={0}", NucleusApp.LoggedInUser.Praxis))))
        ' Patients with a J0/J1/J2 diagnosis in the week, joined to their SzemAdatok XML for the
        ' birth date, less those with such a diagnosis in the prior 30 days. The Prx filter
        ' applies only to the outer query.
        Dim dt2 As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT K.Root,D1.XML,DateOpen FROM KARTONOK K INNER JOIN Data D1 ON K.Root=D1.Root AND D1.RecordType='SzemAdatok' INNER JOIN Data D2 ON K.RecordID=D2.Root AND D2.RecordType='Diagnozis' WHERE K.DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2} AND D2.XML Like '%BNO=""J[012]%' AND K.Root NOT IN (SELECT K.ROOT FROM KARTONOK K INNER JOIN Data D ON K.RecordID=D.Root AND D.RecordType='Diagnozis' WHERE K.DateOpen BETWEEN '{3:yyyyMMdd}' AND '{4:yyyyMMdd}' AND D.XML Like '%BNO=""J[012]%')", mdate, DateAdd(DateInterval.Day, 6, mdate).ToString("yyyyMMdd"), IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND Prx={0}", NucleusApp.LoggedInUser.Praxis)), prev30day, prev1day))
        ' The same query limited to J10 and J11.
        Dim dt2_2 As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT K.Root,D1.XML,DateOpen FROM KARTONOK K INNER JOIN Data D1 ON K.Root=D1.Root AND D1.RecordType='SzemAdatok' INNER JOIN Data D2 ON K.RecordID=D2.Root AND D2.RecordType='Diagnozis' WHERE K.DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2} AND D2.XML Like '%BNO=""J1[01]%' AND K.Root NOT IN (SELECT K.ROOT FROM KARTONOK K INNER JOIN Data D ON K.RecordID=D.Root AND D.RecordType='Diagnozis' WHERE K.DateOpen BETWEEN '{3:yyyyMMdd}' AND '{4:yyyyMMdd}' AND D.XML Like '%BNO=""J1[01]%')", mdate, DateAdd(DateInterval.Day, 6, mdate).ToString("yyyyMMdd"), IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND Prx={0}", NucleusApp.LoggedInUser.Praxis)), prev30day, prev1day))
        Dim i As Integer
        ' The diagnosis tables are read only inside this block, so when dt1 is Nothing all counts
        ' stay 0.
        If dt1 IsNot Nothing Then
            For Each dr As DataRow In dt1.Rows
                i = 0
                ' Finds the weekday offset of DateOpen from Monday. A Saturday row (mdate+5) or a
                ' Sunday row (mdate+6) matches nothing in 0-4 and leaves i at 5, the weekend slot.
                While i < 5
                    If DirectCast(dr("DateOpen"), String) = DateAdd(DateInterval.Day, i, mdate).ToString("yyyyMMdd") Then Exit While
                    i += 1
                End While
                limCount(i) += DirectCast(dr("MEGJ"), Integer)
                limSum += DirectCast(dr("MEGJ"), Integer)
            Next dr
            dt1.Clear()
            dt1.Dispose()
            If dt2_2 IsNot Nothing Then
                For Each dr As DataRow In dt2_2.Rows
                    ' Each patient (Root) is counted once. The first row returned for that patient
                    ' sets the day and age band, because the query has no ORDER BY.
                    If Not arrbetegek.Contains(DirectCast(dr("Root"), Long)) Then
                        arrbetegek.Add(DirectCast(dr("Root"), Long))
                        i = 0
                        While i < 5
                            If DirectCast(dr("DateOpen"), String) = DateAdd(DateInterval.Day, i, mdate).ToString("yyyyMMdd") Then Exit While
                            i += 1
                        End While
                        ' dr(1) is the SzemAdatok XML; its SZUL_IDO birth date is compared with
                        ' the week's Monday.
                        lunKorpCount(GetKorcsop(XmlFunctions.GetXMLAttribute(CStr(dr(1)), "SZUL_IDO"), mdate)) += 1
                        lunPatCount(i) += 1
                        lunSum += 1
                    End If
                Next dr
                dt2_2.Clear()
                dt2_2.Dispose()
            End If
            ' Cleared so the J0-J2 count is independent of the J10-J11 count; a patient can appear
            ' in both columns.
            arrbetegek.Clear()
            If dt2 IsNot Nothing Then
                For Each dr As DataRow In dt2.Rows
                    If Not arrbetegek.Contains(DirectCast(dr("Root"), Long)) Then
                        arrbetegek.Add(DirectCast(dr("Root"), Long))
                        i = 0
                        While i < 5
                            If DirectCast(dr("DateOpen"), String) = DateAdd(DateInterval.Day, i, mdate).ToString("yyyyMMdd") Then Exit While
                            i += 1
                        End While
                        korpCount(GetKorcsop(XmlFunctions.GetXMLAttribute(CStr(dr(1)), "SZUL_IDO"), mdate)) += 1
                        patCount(i) += 1
                        patSum += 1
                    End If
                Next dr
                dt2.Clear()
                dt2.Dispose()
            End If
        End If
        Cursor.Current = Cursors.Arrow

        ' The report is an A4 portrait RTF document in Hungarian, written in one paragraph; bold
        ' Calibri 11 headings, plain text for the rows.
        Dim rw As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
        Dim rpl As RtfWriter.RtfParagraph = rw.addParagraph
        Dim fl As RtfWriter.FontDescriptor = rw.createFont("Calibri")
        Dim tavsz = vbTab & vbTab
        Dim space As String = vbTab & vbTab & vbTab
        ' Column headings: visiting patients, acute respiratory (limCount / patCount),
        ' influenza-like (lunPatCount).
        rpl.AddText(String.Format("Heti forgalom:{0}{1}megjelent beteg{2}akut légúti tünetek{3}influenzaszerű betegszám:{4}{5}{6}(BNO: J00-J22){7}(BNO: J10-J11){8}", vbCrLf, vbTab, vbTab, vbTab, vbCrLf, tavsz, tavsz, tavsz, vbCrLf), fl, 11.0!, RtfWriter.FontStyleFlag.Bold)
        rpl.AddText(String.Format("Hétfő:{0}{1}{2}{3}{4}{5}{6}", tavsz, limCount(0), space, patCount(0), space, lunPatCount(0), vbCrLf))
        rpl.AddText(String.Format("Kedd:{0}{1}{2}{3}{4}{5}{6}", tavsz, limCount(1), space, patCount(1), space, lunPatCount(1), vbCrLf))
        rpl.AddText(String.Format("Szerda:{0}{1}{2}{3}{4}{5}{6}", tavsz, limCount(2), space, patCount(2), space, lunPatCount(2), vbCrLf))
        ' Longer labels get one tab instead of two so the numbers line up with the other rows.
        rpl.AddText(String.Format("Csütörtök:{0}{1}{2}{3}{4}{5}{6}", vbTab, limCount(3), space, patCount(3), space, lunPatCount(3), vbCrLf))
        rpl.AddText(String.Format("Péntek:{0}{1}{2}{3}{4}{5}{6}", tavsz, limCount(4), space, patCount(4), space, lunPatCount(4), vbCrLf))
        rpl.AddText(String.Format("Hétvége:{0}{1}{2}{3}{4}{5}{6}", vbTab, limCount(5), space, patCount(5), space, lunPatCount(5), vbCrLf))
        rpl.AddText(String.Format("{0}{1}", New String("-"c, 85), vbCrLf))
        ' Column totals. limSum comes from the visit counts and patSum and lunSum from the
        ' deduplicated patients, so each equals the sum of its column.
        rpl.AddText(String.Format("Összesen:{0}{1}{2}{3}{4}{5}{6}{7}", vbTab, limSum, space, patSum, space, lunSum, vbCrLf, vbCrLf))
        rpl.AddText(String.Format("Korcsoportos bontás:{0}{1}{2}akut légúti{3}influenzaszerű{4}", vbCrLf, vbTab, vbTab, vbTab, vbCrLf), fl, 11.0!, RtfWriter.FontStyleFlag.Bold)
        ' Rows read age bands 1-11 of korpCount and lunKorpCount in order; the row totals are the
        ' same patSum and lunSum.
        rpl.AddText(String.Format("0 - 1 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(1), tavsz, lunKorpCount(1), vbCrLf))
        rpl.AddText(String.Format("1 - 2 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(2), tavsz, lunKorpCount(2), vbCrLf))
        rpl.AddText(String.Format("3 - 5 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(3), tavsz, lunKorpCount(3), vbCrLf))
        rpl.AddText(String.Format("6 - 9 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(4), tavsz, lunKorpCount(4), vbCrLf))
        rpl.AddText(String.Format("10-14 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(5), tavsz, lunKorpCount(5), vbCrLf))
        rpl.AddText(String.Format("15-24 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(6), tavsz, lunKorpCount(6), vbCrLf))
        rpl.AddText(String.Format("25-34 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(7), tavsz, lunKorpCount(7), vbCrLf))
        rpl.AddText(String.Format("35-59 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(8), tavsz, lunKorpCount(8), vbCrLf))
        rpl.AddText(String.Format("60-64 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(9), tavsz, lunKorpCount(9), vbCrLf))
        rpl.AddText(String.Format("65-74 éves:{0}{1}{2}{3}{4}", tavsz, korpCount(10), tavsz, lunKorpCount(10), vbCrLf))
        rpl.AddText(String.Format("75-   éves:{0}{1}{2}{3}{4}", tavsz, korpCount(11), tavsz, lunKorpCount(11), vbCrLf))
        rpl.AddText(String.Format("{0}{1}", New String("-"c, 55), vbCrLf))
        rpl.AddText(String.Format("Összesen:{0}{1}{2}{3}{4}", tavsz, patSum, tavsz, lunSum, vbCrLf))
        ' The title includes the year and week text as entered; the rendered RTF string is the
        ' report body.
        ShowStat(String.Format("Influenza hetijelentés" & " ({0}/{1}. hét)", INFL_EV.Text, INFL_HET.Text), Nothing, rw.render, False)


    End Sub

    Private Function GetKorcsop(szulido As String, refdate As Date) As Integer
        ' The age in completed years on refdate: born 2020-06-30, on 2021-06-01 the age is 0.
        Dim korcs As Integer = DataModel.Person.CalcEletkor(CDate(szulido), refdate, DataModel.DateIntervals.Years)
        Dim ret As Integer
        ' Maps the age to band 1-11: 0 or less is 1, 1-2 is 2, 3-5 is 3, 6-9 is 4, 10-14 is 5,
        ' 15-24 is 6, 25-34 is 7, 35-59 is 8, 60-64 is 9, 65-74 is 10, older is 11. For example,
        ' someone born 15 March 1990 is 33 on 8 January 2024, which is band 7. szulido must
        ' convert with CDate.
        If korcs <= 0 Then
            ret = 1
        ElseIf korcs <= 2 Then
            ret = 2
        ElseIf korcs <= 5 Then
            ret = 3
        ElseIf korcs <= 9 Then
            ret = 4
        ElseIf korcs <= 14 Then
            ret = 5
        ElseIf korcs <= 24 Then
            ret = 6
        ElseIf korcs <= 34 Then
            ret = 7
        ElseIf korcs <= 59 Then
            ret = 8
        ElseIf korcs <= 64 Then
            ret = 9
        ElseIf korcs <= 74 Then
            ret = 10
        Else
            ret = 11
        End If
        Return ret
    End Function
End Class
