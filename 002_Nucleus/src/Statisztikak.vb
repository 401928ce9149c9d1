' A Windows Forms dialog that builds counting reports for a chosen year, half-year or single day
' from the application's database and hands each finished table on for display. Each option button
' enables its own period selector, and the OK handler dispatches to the one RUN_ method that
' belongs to the checked option. Each RUN_ method follows roughly the same path: it builds an SQL
' string from the selected period, loads rows through NucleusApp.DBConn, pulls XML attributes or
' list items out of each row, aggregates counts into an in-memory DataTable and wraps that table's
' DefaultView in an RTFTable. The result goes to ExtCallBackHandler, or, for the half-year
' headcount, into a report form. The CsakMegjelentek checkbox switches several of these queries
' between two rules for deciding which records belong to the period.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Common.nedReports
Imports telroZo.Common

''' <summary>
''' Holds no report state between runs apart from the cached application reference. Each RUN_ method
''' creates, fills and disposes its own tables, and the OK handler never closes the form, so reports
''' can be produced one after another without reopening the dialog.
''' </summary>
Public Class Statisztikak

    ''' <summary>
    ''' The shared application object is captured when the dialog is created. Its DBConn serves
    ''' every query below, its ExtCallBackHandler receives the finished tables, and DefaultValues
    ''' supplies the width argument passed to each RTFTable.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp

    ''' <summary>
    ''' InitializeComponent must run before Load, because Statisztikak_Load fills the
    ''' designer-created combo boxes and sets their text.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Closes the dialog without running any report. DialogResult is set before Close, so a caller
    ''' that opened the form with ShowDialog sees Cancel.
    ''' </summary>
    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click

        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()

    End Sub

    ''' <summary>
    ''' One handler serves every option button. Each period selector is enabled only while its own
    ''' option is checked, so the user can edit just the inputs the matching RUN_ method will read.
    ''' RB_LETSZAM_FELEV drives two controls, the year box and the half-year box. RB_LETSZAM_NAP
    ''' drives the date picker instead of a year box. RB_LETSZAM_EUCSOP drives CB_EUCSOP_EV.
    ''' CsakMegjelentek is not touched here, so it stays editable whichever option is chosen, even
    ''' for the reports that ignore it.
    ''' </summary>
    Private Sub Opcio_CheckedChanged(sender As Object, e As EventArgs) Handles RB_ALK.CheckedChanged, RB_EXPOZICIOK.CheckedChanged, RB_FOGLMEGBET.CheckedChanged, RB_ELLATASOK.CheckedChanged, RB_LETSZAM_TEAOR.CheckedChanged, RB_LETSZAM_NAP.CheckedChanged, RB_LETSZAM_MERET.CheckedChanged, RB_LETSZAM_FIZTERH.CheckedChanged, RB_LETSZAM_FELEV.CheckedChanged, RB_LETSZAM_EUCSOP.CheckedChanged, RB_JARVKIEM.CheckedChanged, RB_GONDOZASOK.CheckedChanged, RB_OLTASOK.CheckedChanged, RB_SZURESEK.CheckedChanged
        CB_ELLATASOK_EV.Enabled = RB_ELLATASOK.Checked
        CB_ALK_EV.Enabled = RB_ALK.Checked
        CB_EXP_EV.Enabled = RB_EXPOZICIOK.Checked
        CB_MERET_EV.Enabled = RB_LETSZAM_MERET.Checked
        CB_EUCSOP_EV.Enabled = RB_LETSZAM_EUCSOP.Checked
        CB_FIZTERH_EV.Enabled = RB_LETSZAM_FIZTERH.Checked
        CB_FOGLMEGBET_EV.Enabled = RB_FOGLMEGBET.Checked
        CB_GONDOZASOK_EV.Enabled = RB_GONDOZASOK.Checked
        CB_JARVKIEM_EV.Enabled = RB_JARVKIEM.Checked
        CB_LETSZ_EV.Enabled = RB_LETSZAM_FELEV.Checked
        CB_LETSZ_IDSZ.Enabled = RB_LETSZAM_FELEV.Checked
        CB_OLTASOK_EV.Enabled = RB_OLTASOK.Checked
        CB_SZURESEK_EV.Enabled = RB_SZURESEK.Checked
        CB_TEAOR_EV.Enabled = RB_LETSZAM_TEAOR.Checked
        DT_LETSZAM_NAP.Enabled = RB_LETSZAM_NAP.Checked
    End Sub

    ''' <summary>
    ''' Runs the report for the first checked option in this chain and leaves the dialog open. If
    ''' several options were checked, the earliest branch wins; if none is checked, nothing runs.
    ''' RB_LETSZAM_EUCSOP is served by RUN_RB_LETSZAM_EV, the only branch whose method name differs
    ''' from its button name.
    ''' </summary>
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        If RB_ELLATASOK.Checked Then
            RUN_RB_ELLATASOK()
        ElseIf RB_ALK.Checked Then
            RUN_RB_ALK()
        ElseIf RB_EXPOZICIOK.Checked Then
            RUN_RB_EXPOZICIOK()
        ElseIf RB_FOGLMEGBET.Checked Then
            RUN_RB_FOGLMEGBET()
        ElseIf RB_GONDOZASOK.Checked Then
            RUN_RB_GONDOZASOK()
        ElseIf RB_JARVKIEM.Checked Then
            RUN_RB_JARVKIEM()
        ElseIf RB_LETSZAM_FELEV.Checked Then
            RUN_RB_LETSZAM_FELEV()
        ElseIf RB_LETSZAM_MERET.Checked Then
            RUN_RB_LETSZAM_MERET()
        ElseIf RB_LETSZAM_EUCSOP.Checked Then
            RUN_RB_LETSZAM_EV()
        ElseIf RB_LETSZAM_FIZTERH.Checked Then
            RUN_RB_LETSZAM_FIZTERH()
        ElseIf RB_LETSZAM_NAP.Checked Then
            RUN_RB_LETSZAM_NAP()
        ElseIf RB_LETSZAM_TEAOR.Checked Then
            RUN_RB_LETSZAM_TEAOR()
        ElseIf RB_OLTASOK.Checked Then
            RUN_RB_OLTASOK()
        ElseIf RB_SZURESEK.Checked Then
            RUN_RB_SZURESEK()
        End If
    End Sub

    ''' <summary>
    ''' Counts VizsgalatiLap and Alkalmassagi cards opened in the selected year, grouped by the
    ''' formatted ELL_TIP and ELL_OK pair read from each card's Data record. The year bounds are
    ''' eight-digit strings such as '&lt;year&gt;0101' and '&lt;year&gt;1231', the same yyyyMMdd
    ''' form the other methods format from Date values.
    ''' </summary>
    Private Sub RUN_RB_ELLATASOK()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable
        Dim DBDataFormatted As Object


        Cursor.Current = Cursors.WaitCursor
        ' Each card contributes its own Data record through K.RecordID=D.ID, so the count is per
        ' card, not per person. The CsakMegjelentek option plays no part here.
        DBData = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID WHERE K.Type IN ('VizsgalatiLap','Alkalmassagi') AND DateOpen BETWEEN '{0}0101' AND '{1}1231'", CB_ELLATASOK_EV.Text, CB_ELLATASOK_EV.Text))
        ' When RunSqlToTable returns Nothing, the whole report is skipped and no window is opened.
        ' The wait cursor is still reset below.
        If DBData IsNot Nothing Then
            DBDataAgregated = New DataTable

            ' The RTFTable is given the table's DefaultView before any column or row exists.
            ' DataTable.DefaultView returns the same view object each time, so the Sort set a few
            ' lines below applies to this same view.
            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            DBDataAgregated.Columns.Add("Ellatas", GetType(String))
            DBDataAgregated.Columns.Add("Letszam", GetType(Integer))
            DBDataAgregated.DefaultView.Sort = "Ellatas ASC"

            For Each R As DataRow In DBData.Rows
                ' Builds the group key by placing ELL_TIP and ELL_OK of the Record element into
                ' the format '{0} ({1})'. For example, attribute values A and B give the key 'A
                ' (B)'.
                DBDataFormatted = XmlFunctions.GetXMLAttributesFormatted(CStr(R(0)), "Record", "{0} ({1})", "ELL_TIP", "ELL_OK")
                ' Apostrophes are doubled so the key can sit inside a DataTable.Select string
                ' literal. A key such as O'X becomes O''X in the filter and still matches its own
                ' stored row.
                Dim O = DBDataAgregated.Select("Ellatas = '" & Replace(CStr(DBDataFormatted), "'", "''") & "'")
                ' A key is only added when Select finds no row for it, so there is at most one row
                ' per key and O(0) is that row. The first occurrence starts the Letszam column at
                ' 1.
                If O.Length = 0 Then
                    DBDataAgregated.Rows.Add(DBDataFormatted, 1)
                Else
                    'The row was already available. Only increment the Count column
                    O(0)(1) += 1
                End If
            Next

            ' The raw query result is released once it has been folded into the aggregate table.
            ' Only DBDataAgregated feeds the RTF output.
            DBData.Clear()
            DBData.Dispose()

            NucleusRTF.SetColumns("Az ellátás típusa (oka)", "Ellátot esetek száma")
            NucleusRTF.SetColumnsWidths(75, -16)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            ' Passes the RTF table and a title containing the selected year to the host through an
            ' OpenInForms event. The aggregate table is disposed once this call returns.
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Ellátások száma ellátás-típusonként a {0}. évben", CB_ELLATASOK_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Merges two sources into one table keyed by the pair (Ellatas, Eredmeny). The first source is
    ''' Alkalmassagi cards of the year with their Alkvel child records; the second is stored
    ''' documents of three report names updated in that year. Unlike the other methods, the
    ''' aggregate table is created before either query. The report is therefore still produced when
    ''' one or both queries return Nothing, possibly with no rows.
    ''' </summary>
    Private Sub RUN_RB_ALK()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable
        Dim DBDataFormatted As Object
        Dim DBDataEredmenyFormatted As Object


        Cursor.Current = Cursors.WaitCursor
        ' Joins each Alkalmassagi card's Data record (D1) to its Alkvel children (D2) through
        ' D2.Root. A card with several Alkvel children contributes one row per child, and a card
        ' with none contributes nothing.
        DBData = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D1.XML,D2.XML FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.ID INNER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Alkvel' WHERE K.Type ='Alkalmassagi' AND K.DateOpen BETWEEN '{0}0101' AND '{1}1231'", CB_ALK_EV.Text, CB_ALK_EV.Text))

        DBDataAgregated = New DataTable()

        DBDataAgregated.Columns.Add("Ellatas", GetType(String))
        DBDataAgregated.Columns.Add("Eredmeny", GetType(String))
        DBDataAgregated.Columns.Add("Letszam", GetType(Integer))
        DBDataAgregated.DefaultView.Sort = "Ellatas ASC"

        If DBData IsNot Nothing Then
            For Each R As DataRow In DBData.Rows

                DBDataFormatted = XmlFunctions.GetXMLAttributesFormatted(CStr(R(0)), "Record", "{0} ({1})", "ELL_TIP", "ELL_OK")
                ' The result part of the key is the single ALK_VEL attribute of the child record,
                ' not a formatted pair.
                DBDataEredmenyFormatted = XmlFunctions.GetXMLAttribute(CStr(R(1)), "Record", "ALK_VEL")

                ' Both key parts are escaped separately, and a row matches only when both the type
                ' and the result are equal. The same type with two different results therefore
                ' yields two rows.
                Dim O = DBDataAgregated.Select($"Ellatas='{Replace(CStr(DBDataFormatted), "'", "''")}' AND Eredmeny='{Replace(CStr(DBDataEredmenyFormatted), "'", "''")}'")
                If O.Length = 0 Then
                    DBDataAgregated.Rows.Add(DBDataFormatted, DBDataEredmenyFormatted, 1)
                Else
                    'The row was already available. Only increment the Count column
                    O(0)(2) += 1
                End If
            Next
            DBData.Clear()
            DBData.Dispose()
        End If
        ' The second source takes documents whose ReportName is one of three fixed names and whose
        ' LastUpdated falls in the year. These bounds use a dotted 'yyyy.MM.dd HH:mm' text form
        ' instead of the eight-digit form used for DateOpen.
        DBData = NucleusApp.DBConn.RunSqlToTable($"SELECT D.RecordKey,D.XML FROM Dokumentumok DC INNER JOIN Data D ON DC.ReportRecordID=D.ID WHERE DC.ReportName IN ('LofegyvAlkVel','GkezAlkVel','JogsiAlkVel') AND DC.LastUpdated BETWEEN '{CB_ALK_EV.Text}.01.01 00:00' AND '{CB_ALK_EV.Text}.12.31 23:59'")
        If DBData IsNot Nothing Then
            For Each R As DataRow In DBData.Rows

                ' Here the label is the Data record's RecordKey taken as it is, and the result
                ' comes from the ALKVEL attribute. These documents form their own groups unless
                ' their RecordKey equals a formatted ELL_TIP/ELL_OK key from the first source.
                DBDataFormatted = R(0)
                DBDataEredmenyFormatted = XmlFunctions.GetXMLAttribute(CStr(R(1)), "Record", "ALKVEL")

                Dim O = DBDataAgregated.Select($"Ellatas='{Replace(DBDataFormatted.ToString, "'", "''")}' AND Eredmeny='{Replace(CStr(DBDataEredmenyFormatted), "'", "''")}'")
                If O.Length = 0 Then
                    DBDataAgregated.Rows.Add(DBDataFormatted, DBDataEredmenyFormatted, 1)
                Else
                    'The row was already available. Only increment the Count column
                    O(0)(2) += 1
                End If
            Next
            DBData.Clear()
            DBData.Dispose()
        End If

        ' The RTF table is built once, after both sources have been merged, so it covers the rows
        ' from both.
        Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

        NucleusRTF.SetColumns("Az ellátás típusa (oka)", "Eredménye", "Ellátot esetek száma")
        NucleusRTF.SetColumnsWidths(63, 19, -16)
        NucleusRTF.PrintRowDividers = True
        NucleusRTF.TruncateData = False
        NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Ellátások száma ellátás-típusonként a {0}. évben", CB_ALK_EV.Text)))

        DBDataAgregated.Clear()
        DBDataAgregated.Dispose()

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Counts entries of the FoglMegbetegedesek list found in FoglMegbet records of Törzskarton
    ''' cards whose employer card is active, grouped by the list's third column. An entry counts
    ''' when its second column parses as a date inside the chosen year, and also when it does not
    ''' parse as a date at all.
    ''' </summary>
    Private Sub RUN_RB_FOGLMEGBET()
        Dim DBData As Object
        Dim StrSQL As String
        Dim DBDataAgregated As DataTable
        Dim Kezdet As Date
        Dim Vege As Date
        ' The year bounds become Date values covering the whole year down to the minute. If the
        ' combo text is not a valid year, TryParse fails and leaves the variable at Date.MinValue.
        Date.TryParse($"{CB_FOGLMEGBET_EV.Text}.01.01 00:00", Kezdet)
        Date.TryParse($"{CB_FOGLMEGBET_EV.Text}.12.31 23:59", Vege)

        Cursor.Current = Cursors.WaitCursor

        ' Only cards whose Type starts with Törzskarton and whose EXTRAID points at a Munkáltató
        ' card with Status 0 are read. K.ROOT links each card to its FoglMegbet data record.
        StrSQL = "SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='FoglMegbet' " &
                 "WHERE K.Type LIKE 'Törzskarton%' " &
                 " AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0)"

        ' With CsakMegjelentek checked, only people with an Alkalmassagi card opened within the
        ' year are kept. Otherwise a card is kept when its open/close span overlaps the year: it
        ' was opened on or before year end and is either still open or was closed on or after year
        ' start. For example, a card closed in March of the chosen year still counts.
        If CsakMegjelentek.Checked Then
            StrSQL &= String.Format(" AND K.ROOT IN (SELECT ROOT FROM KARTONOK WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}')", Kezdet, Vege)
        Else
            StrSQL &= String.Format(" AND DateOpen<='{0:yyyyMMdd}' AND (DateClose is null OR DateClose>='{1:yyyyMMdd}')", Vege, Kezdet)
        End If

        ' RunSqlToList yields the XML text of each row, which goes straight into
        ' GetXMLAllListItems below. An empty list skips the report.
        DBData = NucleusApp.DBConn.RunSqlToList(StrSQL)

        If DBData.Count > 0 Then
            DBDataAgregated = New DataTable

            DBDataAgregated.Columns.Add("Foglbet", GetType(String))
            DBDataAgregated.Columns.Add("Letszam", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "Foglbet ASC"

            For Each D As Object In DBData
                ' One record's XML can hold several list rows. A Nothing result means the record
                ' has no such list, and the record is skipped.
                Dim DBTable As Object = XmlFunctions.GetXMLAllListItems(D, "FoglMegbetegedesek")
                If DBTable IsNot Nothing Then

                    For Each DataRow As DataRow In DBTable.Rows

                        Dim ValueIsOK As Object = False
                        Dim NyitoDate As Date
                        ' Column 1 is treated as the date. A parsable date outside the year
                        ' excludes the entry, while an empty or unparsable value still counts, so
                        ' undated entries are included whatever year is selected.
                        If Date.TryParse(DataRow(1), NyitoDate) Then
                            If NyitoDate >= Kezdet AndAlso NyitoDate <= Vege Then
                                ValueIsOK = True
                            End If
                        Else
                            ValueIsOK = True
                        End If

                        If ValueIsOK Then
                            ' Column 2 is the grouping label. It is escaped for the Select filter
                            ' but stored unescaped in the new row.
                            Dim O = DBDataAgregated.Select($"Foglbet='{Replace(DataRow(2).ToString, "'", "''")}'")
                            If O.Length = 0 Then
                                DBDataAgregated.Rows.Add(DataRow(2), 1)
                            Else
                                'The row was already available. Only increment the Count column
                                O(0)(1) += 1
                            End If
                        End If
                    Next

                    ' Each per-record list table is cleared and disposed as soon as its rows have
                    ' been counted.
                    DBTable.Clear()
                    DBTable.Dispose()
                End If
            Next



            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Foglalkozási megbetegedés, kódja, csoportja", "Foglalkozási megbetegedés előfordulásának száma")
            NucleusRTF.SetColumnsWidths(69, -27)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Felismert foglalkozási megbetegedések száma a {0}. évben", CB_FOGLMEGBET_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Counts DIAG rows of type 'G' that belong to Törzskarton cards whose span overlaps the year,
    ''' grouped by the first '|'-separated field of CMT. This report always uses the overlap rule
    ''' and ignores both CsakMegjelentek and the active-employer filter.
    ''' </summary>
    Private Sub RUN_RB_GONDOZASOK()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable


        Cursor.Current = Cursors.WaitCursor

        Dim Kezdet As Date
        Dim Vege As Date
        Date.TryParse($"{CB_GONDOZASOK_EV.Text}.01.01 00:00", Kezdet)
        Date.TryParse($"{CB_GONDOZASOK_EV.Text}.12.31 23:59", Vege)

        ' DIAG rows are tied to the card through D.PID=K.ROOT. DTM and CMT are read raw, and the
        ' date checks happen in the loop rather than in SQL.
        DBData = NucleusApp.DBConn.RunSqlToTable($"SELECT D.DTM,D.CMT FROM Kartonok K INNER JOIN DIAG D ON K.ROOT=D.PID AND D.DGT='G' WHERE K.Type LIKE 'Törzskarton%' AND DateOpen<='{Vege:yyyyMMdd}' AND (DateClose is null OR DateClose>='{Kezdet:yyyyMMdd}')")
        If DBData IsNot Nothing Then
            DBDataAgregated = New DataTable

            DBDataAgregated.Columns.Add("Gondozas", GetType(String))
            DBDataAgregated.Columns.Add("Letszam", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "Gondozas ASC"

            For Each R As DataRow In DBData.Rows
                ' CMT is split on '|'. Element 0 is the group label and element 1 is parsed as a
                ' date below, while a three-part value enables the DTM check. A CMT without any
                ' '|' gives one element and skips both date checks.
                Dim GondozasDatumai = R(1).ToString.Split("|")
                Dim ValueIsOK As Object = False
                Dim NyitoDate As Date
                ' With exactly three parts and a parsable, non-null DTM, the row counts only if
                ' DTM is on or before the year's last minute. Any other shape counts without this
                ' check.
                If GondozasDatumai.Length = 3 AndAlso Not IsDBNull(R(0)) AndAlso Date.TryParse(R(0), NyitoDate) Then
                    If NyitoDate <= Vege Then
                        ValueIsOK = True
                    End If
                Else
                    ValueIsOK = True
                End If

                Dim GondozasKezdete As Date
                ' A parsable second field on or before 00:00 on the first day of the year then
                ' drops the row. For example, a CMT whose second field lies in the previous year
                ' is dropped, while one later in the chosen year keeps the row.
                If ValueIsOK AndAlso GondozasDatumai.Length > 1 AndAlso Date.TryParse(GondozasDatumai(1), GondozasKezdete) Then
                    If GondozasKezdete <= Kezdet Then
                        ValueIsOK = False
                    End If
                End If

                If ValueIsOK Then
                    ' Only element 0 becomes the key, so rows with the same label but different
                    ' dates fall into one group.
                    Dim O = DBDataAgregated.Select($"Gondozas = '{Replace(GondozasDatumai(0), "'", "''")}'")
                    If O.Length = 0 Then
                        DBDataAgregated.Rows.Add(GondozasDatumai(0), 1)
                    Else
                        'The row was already available. Only increment the Count column
                        O(0)(1) += 1
                    End If
                End If
            Next

            DBData.Clear()
            DBData.Dispose()

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("A gondozás típusa", "A gondozott munkavállalók száma")
            NucleusRTF.SetColumnsWidths(75, -21)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Gondozott munkavállalók száma a {0}. évben", CB_GONDOZASOK_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Lists, per active employer, how many Beosztas records have JARV_KIEM equal to 'True',
    ''' followed by a grand-total row. Rows arrive ordered by K.ExtraID, and the control-break loop
    ''' depends on that order. Without it, one employer could be written several times with partial
    ''' counts.
    ''' </summary>
    Private Sub RUN_RB_JARVKIEM()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable
        Dim DBType As String

        Cursor.Current = Cursors.WaitCursor

        Dim StrSQL As String
        StrSQL = "SELECT K.ExtraID,D.XML FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='Beosztas' " &
                 "WHERE K.Type LIKE 'Törzskarton%' " &
                 "AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0)"
        If CsakMegjelentek.Checked Then
            ' Both branches end with the ORDER BY that the control-break loop relies on.
            StrSQL &= $" AND K.ROOT IN (SELECT ROOT FROM KARTONOK WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '{CB_JARVKIEM_EV.Text}0101' AND '{CB_JARVKIEM_EV.Text}1231') ORDER BY K.ExtraID"
        Else
            StrSQL &= $" AND DateOpen<='{CB_JARVKIEM_EV.Text}1231' AND (DateClose is null OR DateClose>='{CB_JARVKIEM_EV.Text}0101') ORDER BY K.ExtraID"
        End If
        DBData = NucleusApp.DBConn.RunSqlToTable(StrSQL)
        If DBData IsNot Nothing Then
            ' MunkaH holds the ExtraID of the employer currently being counted. Starting at ""
            ' lets the first row register as a change without writing anything. The counters are
            ' declared As Object, so += and <> are evaluated late-bound.
            Dim MunkaH As Object = ""
            Dim Szamlalo As Object = 0
            Dim OsszSzamlalo As Object = 0
            DBDataAgregated = New DataTable

            DBDataAgregated.Columns.Add("Ssz.", GetType(Integer))
            DBDataAgregated.Columns.Add("Munkaltato", GetType(String))
            DBDataAgregated.Columns.Add("A", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "[Ssz.],Munkaltato ASC"

            For Each R As DataRow In DBData.Rows

                ' Control break: when ExtraID changes, the finished employer is written with its
                ' name looked up by ID from DATA.RecordKey, and the counter restarts. An employer
                ' with no 'True' record still gets a row with 0.
                If MunkaH <> R(0).ToString Then
                    If Not String.IsNullOrEmpty(MunkaH) Then
                        DBDataAgregated.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), Szamlalo)
                    End If
                    MunkaH = R(0).ToString
                    Szamlalo = 0
                End If
                ' Only the exact text 'True' is counted. Any other value, including a missing
                ' attribute, adds nothing to either counter.
                DBType = XmlFunctions.GetXMLAttribute(CStr(R(1)), "JARV_KIEM")

                Select Case DBType
                    Case "True"
                        Szamlalo += 1
                        OsszSzamlalo += 1
                End Select
            Next
            ' The last employer has not been written when the loop ends, so it is added here. An
            ' empty result set leaves MunkaH empty and adds no employer row.
            If Not String.IsNullOrEmpty(MunkaH) Then
                DBDataAgregated.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), Szamlalo)
            End If
            ' The total row gets Ssz. 1 while employer rows get 0. Sorting on [Ssz.] first
            ' therefore keeps employers ordered by name and puts the total last; the brackets are
            ' needed because the column name contains a dot. The leading tabs indent the total's
            ' label.
            DBDataAgregated.Rows.Add(1, $"{vbTab}{vbTab}{vbTab}{vbTab}{vbTab}{vbTab}{vbTab}Összesen:", OsszSzamlalo)
            DBData.Clear()
            DBData.Dispose()

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Ssz.", "Munkáltató neve", "Járványügy szempontból kiemelt munkakörben dolgozók száma")
            NucleusRTF.SetColumnsWidths(4, 61, -30)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Járványügyi szempontból kiemelt munkakörben dolgozók száma a {0}. évben", CB_JARVKIEM_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Uses the same control-break layout as RUN_RB_JARVKIEM, but puts each Beosztas record into
    ''' one of four columns by its _FIZTERH attribute. Per-employer counters and overall counters
    ''' are kept side by side.
    ''' </summary>
    Private Sub RUN_RB_LETSZAM_FIZTERH()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable
        Dim DBType As String


        Cursor.Current = Cursors.WaitCursor
        Dim StrSQL As String
        StrSQL = "SELECT K.ExtraID,D.XML FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='Beosztas' " &
                 "WHERE K.Type LIKE 'Törzskarton%' " &
                 "AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0)"
        If CsakMegjelentek.Checked Then
            StrSQL &= $" AND K.ROOT IN (SELECT ROOT FROM KARTONOK WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '{CB_FIZTERH_EV.Text}0101' AND '{CB_FIZTERH_EV.Text}1231') ORDER BY K.ExtraID"
        Else
            StrSQL &= $" AND DateOpen<='{CB_FIZTERH_EV.Text}1231' AND (DateClose is null OR DateClose>='{CB_FIZTERH_EV.Text}0101') ORDER BY K.ExtraID"
        End If
        DBData = NucleusApp.DBConn.RunSqlToTable(StrSQL)
        If DBData IsNot Nothing Then
            Dim MunkaH As Object = ""
            Dim SzellemiSzamlalo As Object = 0
            Dim KonnyuSzamlalo As Object = 0
            Dim KozepesenSzamlalo As Object = 0
            Dim NehezSzamlalo As Object = 0
            Dim SzellemiOsszesSzamlalo As Object = 0
            Dim KonnyuOsszesSzamlalo As Object = 0
            Dim KozepesenOsszesSzamlalo As Object = 0
            Dim NehezOsszesSzamlalo As Object = 0

            DBDataAgregated = New DataTable

            DBDataAgregated.Columns.Add("Ssz.", GetType(Integer))
            DBDataAgregated.Columns.Add("Munkaltato", GetType(String))
            DBDataAgregated.Columns.Add("A", GetType(Integer))
            DBDataAgregated.Columns.Add("B", GetType(Integer))
            DBDataAgregated.Columns.Add("C", GetType(Integer))
            DBDataAgregated.Columns.Add("D", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "[Ssz.],Munkaltato ASC"

            For Each R As DataRow In DBData.Rows

                If MunkaH <> R(0).ToString Then
                    If Not String.IsNullOrEmpty(MunkaH) Then
                        DBDataAgregated.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), SzellemiSzamlalo, KonnyuSzamlalo, KozepesenSzamlalo, NehezSzamlalo)
                    End If
                    MunkaH = R(0).ToString
                    SzellemiSzamlalo = 0
                    KonnyuSzamlalo = 0
                    KozepesenSzamlalo = 0
                    NehezSzamlalo = 0
                End If

                DBType = XmlFunctions.GetXMLAttribute(CStr(R(1)), "_FIZTERH")

                ' '1', '2' and '3' go to columns B, C and D. Every other value, including a
                ' missing attribute, lands in column A, so each record is counted exactly once.
                ' For example, values 1, 3, empty, 3 for one employer give A=1, B=1, C=0, D=2.
                Select Case DBType
                    Case "1"
                        KonnyuSzamlalo += 1
                        KonnyuOsszesSzamlalo += 1
                    Case "2"
                        KozepesenSzamlalo += 1
                        KozepesenOsszesSzamlalo += 1
                    Case "3"
                        NehezSzamlalo += 1
                        NehezOsszesSzamlalo += 1
                    Case Else
                        SzellemiSzamlalo += 1
                        SzellemiOsszesSzamlalo += 1
                End Select
            Next
            If Not String.IsNullOrEmpty(MunkaH) Then
                DBDataAgregated.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), SzellemiSzamlalo, KonnyuSzamlalo, KozepesenSzamlalo, NehezSzamlalo)
            End If
            ' The total row carries the four overall counters and uses the same Ssz. 1 ordering
            ' trick as the other employer lists.
            DBDataAgregated.Rows.Add(1, $"{vbTab}{vbTab}{vbTab}{vbTab}Összesen:", SzellemiOsszesSzamlalo, KonnyuOsszesSzamlalo, KozepesenOsszesSzamlalo, NehezOsszesSzamlalo)
            DBData.Clear()
            DBData.Dispose()

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Ssz.", "Munkáltató neve", "Szellemi munkát végző dolgozók (A)", "Könnyű fizi- kai munkát végzők (B)", "Közepesen nehéz fizikai munkát végzők (C)", "Nehéz fizikai munkát végzők (D)")
            NucleusRTF.SetColumnsWidths(4, 36, -13, -13, -13, -13)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Dolgozók fizikai terhelés szerinti megoszlása a {0}. évben", CB_FIZTERH_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Counts workers per TEAOR_CSOP group. The code comes from the worker's Uzemegyseg when it has
    ''' one with a _UZ_TEAOR value, otherwise from the employer's _FO_AGAZAT. Each code is then
    ''' mapped to its group through the TEAOR table. Two dictionaries cache these lookups, so each
    ''' site and each code is read from the database at most once per run.
    ''' </summary>
    Private Sub RUN_RB_LETSZAM_TEAOR()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable

        Cursor.Current = Cursors.WaitCursor

        Dim StrSQL As String
        StrSQL = "SELECT K.ExtraID,D.XML FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='DolgMunkh' " &
                 "WHERE K.Type LIKE 'Törzskarton%' " &
                 "AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0)"
        If CsakMegjelentek.Checked Then
            StrSQL &= $" AND K.ROOT IN (SELECT ROOT FROM KARTONOK WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '{CB_TEAOR_EV.Text}0101' AND '{CB_TEAOR_EV.Text}1231') ORDER BY K.ExtraID"
        Else
            StrSQL &= $" AND DateOpen<='{CB_TEAOR_EV.Text}1231' AND (DateClose is null OR DateClose>='{CB_TEAOR_EV.Text}0101') ORDER BY K.ExtraID"
        End If
        DBData = NucleusApp.DBConn.RunSqlToTable(StrSQL)
        If DBData IsNot Nothing Then
            ' Teaorcsoportok maps a code to its TEAOR_CSOP. Uzemegysegek maps 'employerID|site
            ' key' to the site's _UZ_TEAOR, so equal site keys under different employers stay
            ' separate.
            Dim Teaorcsoportok As New Generic.Dictionary(Of String, String)
            Dim Uzemegysegek As New Generic.Dictionary(Of String, String)

            Dim MunkaH As Object = ""
            Dim MunkahelyTEAORH As Object = ""
            Dim UzemegyTEAORH As Object = ""
            Dim TEAORcsop As Object = ""

            DBDataAgregated = New DataTable

            DBDataAgregated.Columns.Add("TEAOR_CSOP", GetType(String))
            DBDataAgregated.Columns.Add("TEAOR", GetType(String))
            DBDataAgregated.Columns.Add("DOLGSZAM", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "TEAOR_CSOP ASC"

            For Each R As DataRow In DBData.Rows
                ' The employer's code is re-read only when ExtraID changes. Because the rows are
                ' ordered by K.ExtraID, each employer is read once.
                If (MunkaH <> R(0).ToString) Then
                    MunkaH = R(0).ToString
                    MunkahelyTEAORH = XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML($"ID={MunkaH}"), "_FO_AGAZAT")
                End If

                ' MUNKAHELY is matched against the RecordKey of an Uzemegyseg record under the
                ' same employer ROOT.
                Dim actualUzemegy = XmlFunctions.GetXMLAttribute(CStr(R(1)), "MUNKAHELY")
                If actualUzemegy <> "" Then
                    'If we have an "Uzemeg" linked to  the current Dolgozo then we need to read its TEAOR code,
                    If Uzemegysegek.ContainsKey($"{MunkaH}|{actualUzemegy}") Then
                        'We already know the TEAORCSOP.
                        UzemegyTEAORH = Uzemegysegek($"{MunkaH}|{actualUzemegy}")
                    Else
                        'Read the UzemegyTEAOR code from the related Uzemeg datarow.
                        UzemegyTEAORH = XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML($"RecordType='Uzemegyseg' AND ROOT={MunkaH} AND RecordKey='{Replace(CStr(actualUzemegy), "'", "''")}'"), "_UZ_TEAOR")
                        'And store it to speed up next time we find this Uzemeg (probably more than 1 people will work in each site)
                        Uzemegysegek.Add($"{MunkaH}|{actualUzemegy}", CStr(UzemegyTEAORH))
                    End If
                    ' A site without its own code falls back to the employer's code. The empty
                    ' value is what was cached for that site, so the fallback repeats on later
                    ' hits without another query.
                    If UzemegyTEAORH = "" Then
                        UzemegyTEAORH = MunkahelyTEAORH
                    End If
                Else
                    'Ha nics telephely, akkor a TEAORH a munkahely TEAORH kell, hogy legyen.
                    UzemegyTEAORH = MunkahelyTEAORH
                End If

                ' The query result is cached even when it comes back empty, so an unknown code is
                ' looked up only once per run.
                If Not Teaorcsoportok.ContainsKey(UzemegyTEAORH) Then
                    TEAORcsop = NucleusApp.DBConn.RunScalarQry($"SELECT TEAOR_CSOP FROM TEAOR WHERE TEAOR_KOD='{Replace(CStr(UzemegyTEAORH), "'", "''")}'")
                    Teaorcsoportok.Add(UzemegyTEAORH, TEAORcsop)
                Else
                    TEAORcsop = Teaorcsoportok(UzemegyTEAORH)
                End If

                ' The group value is both the row key and, through CChar (its first character),
                ' the index into DataModel.Lists.NemzGazdAg that fills the description column.
                Dim O = DBDataAgregated.Select($"TEAOR_CSOP='{TEAORcsop}'")
                If O.Length = 0 Then
                    DBDataAgregated.Rows.Add(TEAORcsop, DataModel.Lists.NemzGazdAg.Item(CChar(TEAORcsop)), 1)
                Else
                    'The row was already available. Only increment the Count column
                    O(0)(2) += 1
                End If
            Next

            DBData.Clear()
            DBData.Dispose()

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Ágazat Kód", "Nemzetgazdasági ágazat megnevezése", "Dolgozók száma")
            NucleusRTF.SetColumnsWidths(11, 73, -10)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Dolgozói létszám nemzetgazdasági ágazatok szerinti megoszlása a {0}. évben", CB_TEAOR_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Classifies each active employer by headcount into four size bands and reports, per band, how
    ''' many employers and how many workers fall in it. The SQL already groups Törzskarton cards by
    ''' ExtraID, so each result row is one employer with its card count.
    ''' </summary>
    Private Sub RUN_RB_LETSZAM_MERET()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable

        Cursor.Current = Cursors.WaitCursor

        ' I1 to I4 count employers and J1 to J4 sum their workers; index 1 is the smallest band.
        ' These are Integer locals, so they start at 0.
        Dim I1 As Integer, I2 As Integer, I3 As Integer, I4 As Integer
        Dim J1 As Integer, J2 As Integer, J3 As Integer, J4 As Integer

        Dim StrSQL As String
        ' COUNT(1) counts cards, so a person with two matching Törzskarton cards at one employer
        ' adds two to that employer.
        StrSQL = "SELECT ExtraID,COUNT(1) FROM Kartonok " &
                 "WHERE Type LIKE 'Törzskarton%' " &
                 "AND EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0)"
        If CsakMegjelentek.Checked Then
            StrSQL &= $" AND ROOT IN (SELECT ROOT FROM KARTONOK WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '{CB_MERET_EV.Text}0101' AND '{CB_MERET_EV.Text}1231') GROUP BY ExtraID"
        Else
            StrSQL &= $" AND DateOpen<='{CB_MERET_EV.Text}1231' AND (DateClose is null OR DateClose>='{CB_MERET_EV.Text}0101') GROUP BY ExtraID"
        End If

        DBData = NucleusApp.DBConn.RunSqlToTable(StrSQL)

        If DBData IsNot Nothing Then
            DBDataAgregated = New DataTable()

            DBDataAgregated.Columns.Add("MERET", GetType(String))
            DBDataAgregated.Columns.Add("MUNKSZAM", GetType(Integer))
            DBDataAgregated.Columns.Add("DOLGSZAM", GetType(Integer))

            For Each R As DataRow In DBData.Rows

                ' The _MERET attribute from the employer's own Data record (ID equal to ExtraID)
                ' can place it in a band its headcount alone would not reach.
                Dim Meret As Object = XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML($"ID={R(0)}"), "_MERET")
                Dim Letszam As Object = R(1)

                ' Select Case True takes the first true case, so the bands are tested from the
                ' largest down: 250 or more, or _MERET '4', gives band 4; 50 or more, or '3',
                ' gives band 3; 10 or more, or '2', gives band 2; everything else is band 1. For
                ' example, 5 workers with _MERET '3' go to band 3, while 300 workers with _MERET
                ' '2' still go to band 4.
                Select Case True
                    Case (Letszam >= 250) OrElse Meret = "4"
                        I4 += 1
                        J4 += Letszam
                    Case (Letszam > 49) OrElse Meret = "3"
                        I3 += 1
                        J3 += Letszam
                    Case (Letszam > 9) OrElse Meret = "2"
                        I2 += 1
                        J2 += Letszam
                    Case Else
                        I1 += 1
                        J1 += Letszam
                End Select
            Next

            DBData.Clear()
            DBData.Dispose()

            ' All four bands are written in a fixed order, even when zero. No sort is set on this
            ' table, so the rows keep this order in the output.
            DBDataAgregated.Rows.Add("10 főnél kevesebb főt foglalkoztatók (mikrovállalkozások) száma", I1, J1)
            DBDataAgregated.Rows.Add("10-49 főt foglalkoztatók (kisvállalkozások) száma", I2, J2)
            DBDataAgregated.Rows.Add("50-249 főt foglalkoztatók (közepes vállalkozások) száma", I3, J3)
            DBDataAgregated.Rows.Add("250 vagy több főt foglalkoztatók (nagyvállalkozások) száma", I4, J4)

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Méret", "Vállalkozások száma", "Dolgozók száma")
            NucleusRTF.SetColumnsWidths(72, -14, -10)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Gazdasági egységek száma és dolgozói létszám a vállalkozás mérete szerinti bontásban a {0}. évben", CB_MERET_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Counts, per vaccine label, how many distinct people received it in the chosen year. The two
    ''' sources are joined with UNION ALL: the Oltasok list of Törzskarton cards that overlap the
    ''' year, and the Oltasok records of VizsgalatiLap cards opened in the year. Column 0 tells the
    ''' sources apart: it is '' for card records and the exam sheet's DateOpen otherwise.
    ''' </summary>
    Private Sub RUN_RB_OLTASOK()
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable
        Dim OltasHash As List(Of String)
        Dim Kezdet As Date
        Dim Vege As Date
        Date.TryParse($"{CB_OLTASOK_EV.Text}.01.01 00:00", Kezdet)
        Date.TryParse($"{CB_OLTASOK_EV.Text}.12.31 23:59", Vege)

        Cursor.Current = Cursors.WaitCursor

        ' The second SELECT joins on K.RecordID=D.Root, so its data hangs off the exam sheet
        ' itself, while the first joins on ROOT. Both return the person's Root in column 2 for
        ' de-duplication.
        DBData = NucleusApp.DBConn.RunSqlToTable($"SELECT '' DateOpen,D.XML,Root FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='Oltasok' WHERE K.Type LIKE 'Törzskarton%' AND DateOpen<='{Vege:yyyyMMdd}' AND (DateClose is null OR DateClose>='{Kezdet:yyyyMMdd}')" &
                                                           $" UNION ALL SELECT K.DateOpen,D.XML,K.Root FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.Root AND D.RecordType='Oltasok' AND K.Type='VizsgalatiLap' AND K.DateOpen BETWEEN '{Kezdet:yyyyMMdd}' AND '{Vege:yyyyMMdd}'")

        If DBData IsNot Nothing Then
            OltasHash = New List(Of String)
            DBDataAgregated = New DataTable

            DBDataAgregated.Columns.Add("Oltas", GetType(String))
            DBDataAgregated.Columns.Add("Letszam", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "Oltas ASC"

            For Each R As DataRow In DBData.Rows
                Dim VedooltasTablas = XmlFunctions.GetXMLAllListItems(CStr(R(1)), "OLTASOK")

                If VedooltasTablas IsNot Nothing Then
                    For Each DataRow As DataRow In VedooltasTablas.Rows
                        Dim OltasDatum As Object = ""
                        ' Card records carry a date in list column 0 and the label in column 1, so
                        ' only entries dated inside the year are taken. Exam-sheet records are
                        ' already limited by the sheet's DateOpen, so their column 0 is taken as
                        ' the label with no date check.
                        If R(0) = "" Then
                            Dim TempDate As Date
                            If Date.TryParse(DataRow(0), TempDate) AndAlso TempDate >= Kezdet AndAlso TempDate <= Vege Then
                                OltasDatum = DataRow(1).Trim
                            End If
                        Else
                            OltasDatum = DataRow(0).Trim
                        End If

                        ' The key '<label>.<Root>' makes each person count once per label, even
                        ' when the same vaccination appears in both sources or twice in one list.
                        ' For example, label X seen three times for one Root adds 1.
                        Dim O = $"{OltasDatum}.{R(2)}"
                        ' An empty label is skipped: an undated card entry or one outside the year
                        ' never reaches the hash list.
                        If OltasDatum.Length > 0 AndAlso Not OltasHash.Contains(O) Then
                            OltasHash.Add(O)
                            Dim DataRow1 = DBDataAgregated.Select($"Oltas='{Replace(CStr(OltasDatum), "'", "''")}'")
                            If DataRow1.Length = 0 Then
                                DBDataAgregated.Rows.Add(OltasDatum, 1)
                            Else
                                'The row was already available. Only increment the Count column
                                DataRow1(0)(1) += 1
                            End If
                        End If

                    Next

                    VedooltasTablas.Clear()
                    VedooltasTablas.Dispose()
                End If
            Next
            DBData.Clear()
            DBData.Dispose()

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("A védőoltás megnevezése", "A beoltott dolgozók száma")
            NucleusRTF.SetColumnsWidths(75, -18)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Beadott védőoltások száma a {0}. évben", CB_OLTASOK_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Groups exposures by 'code: name' and counts each worker's exposures separately in the Ffi or
    ''' No column, plus a total.
    ''' </summary>
    Private Sub RUN_RB_EXPOZICIOK()
        'Itt ugy kell meghatarozni hogy a munkavallalo expozicioja melyek voltak egy teljes eveben.
        'Ugyanis az expozicio bekovetkezheteik a dolgozo evkozben hagyta el a munkaltato szolgalatat.
        Dim Kezdet As Date
        Dim Vege As Date
        ' Unlike the other methods, these bounds carry no time of day, so both are midnight
        ' values.
        Date.TryParse($"{CB_EXP_EV.Text}.01.01", Kezdet)
        Date.TryParse($"{CB_EXP_EV.Text}.12.31", Vege)
        Dim DBData As DataTable
        Dim DBDataAgregated As DataTable

        Cursor.Current = Cursors.WaitCursor

        Dim StrSQL As String
        ' K.Type is selected alongside the XML because the card type decides which column a worker
        ' is counted in.
        StrSQL = "SELECT D.XML,K.Type FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='DolgExpoz' " &
                 "WHERE K.Type LIKE 'Törzskarton%' " &
                 "AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0)"

        If CsakMegjelentek.Checked Then
            StrSQL &= $" AND K.ROOT IN (SELECT ROOT FROM KARTONOK WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '{Kezdet:yyyyMMdd}' AND '{Vege:yyyyMMdd}')"
        Else
            StrSQL &= $" AND DateOpen<='{Vege:yyyyMMdd}' AND (DateClose is null OR DateClose>='{Kezdet:yyyyMMdd}')"
        End If

        DBData = NucleusApp.DBConn.RunSqlToTable(StrSQL)

        If DBData IsNot Nothing Then
            DBDataAgregated = New DataTable

            DBDataAgregated.Columns.Add("Exp", GetType(String))
            DBDataAgregated.Columns.Add("Ffi", GetType(Integer))
            DBDataAgregated.Columns.Add("No", GetType(Integer))
            DBDataAgregated.Columns.Add("Ossz", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "Exp ASC"

            For Each R As DataRow In DBData.Rows

                Dim ExpoziciokTablazata = XmlFunctions.GetXMLAllListItems(R(0), "DolgExpoziciok")
                If ExpoziciokTablazata IsNot Nothing Then

                    ' A card Type ending in 'NO' is counted in the No column; any other type is
                    ' counted in Ffi.
                    Dim NoiDolgozo As Object = R(1).ToString.EndsWith("NO")
                    For Each DataRow As DataRow In ExpoziciokTablazata.Rows
                        Dim ValueIsOK As Object = False
                        Dim NyitoDate As Date
                        Dim ZarasDate As Date

                        ' An exposure counts when it is open at some point in the year: its start
                        ' (column 1) is on or before Vege or unparsable, and its end (column 2) is
                        ' unparsable or not before Kezdet. For example, one running from the
                        ' previous year until mid-year counts, while one that ended in the
                        ' previous December does not.
                        If Date.TryParse(DataRow(1), NyitoDate) Then
                            If NyitoDate <= Vege Then
                                ValueIsOK = True
                            End If
                        Else
                            ValueIsOK = True
                        End If

                        If ValueIsOK AndAlso Date.TryParse(DataRow(2), ZarasDate) Then
                            If ZarasDate < Kezdet Then
                                ValueIsOK = False
                            End If
                        End If

                        If ValueIsOK Then
                            ' Columns 3 and 4 form the key 'code: name'. Each part is escaped on
                            ' its own, with the ': ' separator between them exactly as in the
                            ' stored key.
                            Dim O = DBDataAgregated.Select($"Exp='{Replace(DataRow(3).ToString, "'", "''")}: {Replace(DataRow(4).ToString, "'", "''")}'")
                            If O.Length = 0 Then
                                'The same CODE: NAME doesn't exist. Add a new row
                                DBDataAgregated.Rows.Add($"{DataRow(3)}: {DataRow(4)}", IIf(NoiDolgozo, 0, 1), IIf(NoiDolgozo, 1, 0), 1)
                            Else
                                'The same Class/Code/Name was already available. Only increment the Count column
                                If NoiDolgozo Then
                                    O(0)(2) += 1
                                Else
                                    O(0)(1) += 1
                                End If
                                ' Ossz is raised for every counted exposure, and a new row starts
                                ' with one of Ffi or No at 1, so Ossz always equals Ffi plus No
                                ' for that row.
                                O(0)(3) += 1
                            End If
                        End If
                    Next

                    ExpoziciokTablazata.Clear()
                    ExpoziciokTablazata.Dispose()
                End If
            Next

            DBData.Clear()
            DBData.Dispose()

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Expozíció csoportja, kódja, neve", "Férfi", "Nő", "Összesen")
            NucleusRTF.SetColumnsWidths(64, -10, -10, -10)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Expozícióknak kitett munkavállalók száma nemek szerint a {0}. évben", CB_EXP_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Counts entries of the SZURES list in Szuresek records of overlapping Törzskarton cards,
    ''' grouped by code and name. Like GONDOZASOK and OLTASOK, this report uses neither
    ''' CsakMegjelentek nor the active-employer filter.
    ''' </summary>
    Private Sub RUN_RB_SZURESEK()
        Dim Kezdet As Date
        Dim Vege As Date
        Date.TryParse($"{CB_SZURESEK_EV.Text}.01.01", Kezdet)
        Date.TryParse($"{CB_SZURESEK_EV.Text}.12.31", Vege)

        Cursor.Current = Cursors.WaitCursor

        Dim DBData = NucleusApp.DBConn.RunSqlToList($"SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='Szuresek' WHERE K.Type LIKE 'Törzskarton%' AND DateOpen<='{Vege:yyyyMMdd}' AND (DateClose is null OR DateClose>='{Kezdet:yyyyMMdd}')")

        If DBData.Count > 0 Then
            Dim DBDataAgregated As New DataTable
            Dim MutatoszamMezo As String

            DBDataAgregated.Columns.Add("Szures", GetType(String))
            DBDataAgregated.Columns.Add("Letszam", GetType(Integer))

            DBDataAgregated.DefaultView.Sort = "Szures ASC"

            For Each DBLista As Object In DBData
                Dim DBTable As Object = XmlFunctions.GetXMLAllListItems(DBLista, "SZURES")

                If DBTable IsNot Nothing Then
                    For Each DataRow As DataRow In DBTable.Rows
                        Dim ValueIsOK As Object = False
                        Dim DdatumDate As Date
                        ' Column 1 is the date. A parsable date must lie inside the year, while an
                        ' unparsable or empty one always counts.
                        If Date.TryParse(DataRow(1), DdatumDate) Then
                            If DdatumDate >= Kezdet AndAlso DdatumDate <= Vege Then
                                ValueIsOK = True
                            End If
                        Else
                            ValueIsOK = True
                        End If

                        If ValueIsOK Then

                            ' The label is 'code - name' from columns 2 and 3, or just the name
                            ' when the code is empty. For example, code '12' and name 'abc' give
                            ' '12 - abc'.
                            If DataRow(2) <> "" Then
                                MutatoszamMezo = DataRow(2) & " - " & DataRow(3)
                            Else
                                MutatoszamMezo = CStr(DataRow(3))
                            End If

                            Dim O = DBDataAgregated.Select($"Szures='{Replace(MutatoszamMezo, "'", "''")}'")
                            If O.Length = 0 Then
                                'The same Class/Code/Name doesn't exist. Add a new row
                                DBDataAgregated.Rows.Add(MutatoszamMezo, 1)
                            Else
                                'The same Class/Code/Name was already available. Only increment the Count column
                                O(0)(1) += 1
                            End If
                        End If
                    Next
                    DBTable.Clear()
                    DBTable.Dispose()
                End If
            Next

            Dim NucleusRTF As New RTFTable(DBDataAgregated.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("A szűrés kódja, neve", "A szűrt dolgozók száma")
            NucleusRTF.SetColumnsWidths(75, -18)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Szűrések száma a {0}. évben", CB_SZURESEK_EV.Text)))

            DBDataAgregated.Clear()
            DBDataAgregated.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Counts Beosztas records per active employer by _FOGL_E_OSZT class A to D for one half-year.
    ''' Instead of sending the table to the host, it lays the table out into a LetszamJel report
    ''' form, with a period line and a footer showing the place, today's date, a dotted line and the
    ''' Nev and PecsetSzam of Program.CO.OrvosAdatok.
    ''' </summary>
    Private Sub RUN_RB_LETSZAM_FELEV()
        Dim Kezd As String
        Dim Veg As String
        Dim ReportForm As nedReportForm

        ' Only the exact text '1. félév' selects '<year>0101' to '<year>0630'. Any other text
        ' selects '<year>0701' to '<year>1231'.
        If CB_LETSZ_IDSZ.Text = "1. félév" Then
            Kezd = $"{CB_LETSZ_EV.Text}0101"
            Veg = $"{CB_LETSZ_EV.Text}0630"
        Else
            Kezd = $"{CB_LETSZ_EV.Text}0701"
            Veg = $"{CB_LETSZ_EV.Text}1231"
        End If
        Cursor.Current = Cursors.WaitCursor
        ' Uses the overlap rule over the half-year and ignores CsakMegjelentek.
        Dim DBData As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT K.ExtraID,D.XML FROM Kartonok K INNER JOIN Data D ON K.ROOT = D.ROOT AND D.RecordType='Beosztas' " &
                                                                  $"WHERE K.Type LIKE 'Törzskarton%' " &
                                                                  $"AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0) " &
                                                                  $"AND DateOpen<='{Veg}' AND (DateClose is null OR DateClose>='{Kezd}') ORDER BY K.ExtraID")
        If DBData IsNot Nothing Then
            Dim MunkaH As Object = ""
            Dim DBType As String
            Dim AOsztSzamlalo As Object = 0
            Dim BOsztSzamlalo As Object = 0
            Dim COsztSzamlalo As Object = 0
            Dim DOsztSzamlalo As Object = 0
            Dim AOsztOsszSzamlalo As Object = 0
            Dim BOsztOsszSzamlalo As Object = 0
            Dim COsztOsszSzamlalo As Object = 0
            Dim DOsztOsszSzamlalo As Object = 0

            Dim DBDataFormatted As New DataTable

            DBDataFormatted.Columns.Add("Ssz.", GetType(Integer))
            DBDataFormatted.Columns.Add("Munkaltato", GetType(String))
            DBDataFormatted.Columns.Add("AOszt", GetType(Integer))
            DBDataFormatted.Columns.Add("BOszt", GetType(Integer))
            DBDataFormatted.Columns.Add("COszt", GetType(Integer))
            DBDataFormatted.Columns.Add("DOszt", GetType(Integer))

            DBDataFormatted.DefaultView.Sort = "[Ssz.], Munkaltato ASC"

            For Each R As DataRow In DBData.Rows

                If MunkaH <> R(0).ToString Then
                    If Not String.IsNullOrEmpty(MunkaH) Then
                        DBDataFormatted.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), AOsztSzamlalo, BOsztSzamlalo, COsztSzamlalo, DOsztSzamlalo)
                    End If
                    MunkaH = R(0).ToString
                    AOsztSzamlalo = 0
                    BOsztSzamlalo = 0
                    COsztSzamlalo = 0
                    DOsztSzamlalo = 0
                End If

                DBType = XmlFunctions.GetXMLAttribute(CStr(R(1)), "_FOGL_E_OSZT")

                ' Values other than A to D are not counted in any column. An employer whose
                ' records all lack a class still gets a row of zeros.
                Select Case DBType
                    Case "A"
                        AOsztSzamlalo += 1
                        AOsztOsszSzamlalo += 1

                    Case "B"
                        BOsztSzamlalo += 1
                        BOsztOsszSzamlalo += 1
                    Case "C"
                        COsztSzamlalo += 1
                        COsztOsszSzamlalo += 1
                    Case "D"
                        DOsztSzamlalo += 1
                        DOsztOsszSzamlalo += 1
                End Select
            Next
            If Not String.IsNullOrEmpty(MunkaH) Then
                DBDataFormatted.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), AOsztSzamlalo, BOsztSzamlalo, COsztSzamlalo, DOsztSzamlalo)
            End If
            DBDataFormatted.Rows.Add(1, $"{vbTab}{vbTab}{vbTab}{vbTab}Összesen:", AOsztOsszSzamlalo, BOsztOsszSzamlalo, COsztOsszSzamlalo, DOsztOsszSzamlalo)
            DBData.Clear()
            DBData.Dispose()

            ' When NewReport returns Nothing, no output is produced, but the aggregate table is
            ' still disposed below.
            ReportForm = Program.CO.NewReport(0L, "LetszamJel", 1, False, "")
            Dim NucleusRTF As New RTFTable(DBDataFormatted.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4L1)

            If ReportForm IsNot Nothing Then
                NucleusRTF.SetColumns("Ssz.", "Munkáltató neve", """A"" fogl.eü. osztályba tartozók", """B"" fogl.eü. osztályba tartozók", """C"" fogl.eü. osztályba tartozók", """D"" fogl.eü. osztályba tartozók")
                NucleusRTF.SetColumnsWidths(4, 40, -12, -12, -12, -12)
                NucleusRTF.PrintRowDividers = True
                ' Kezd and Veg are always eight-digit yyyyMMdd strings, so the Substring slices in
                ' the next statement turn, for example, '<year>0701' into '<year>.07.01'.
                NucleusRTF.RightMargin = 20 'Ha nem megfelelo arra az oldalra 0-t kell beallitani!!!!!!!!!
                'Write the selected time interval to the report
                DirectCast(ReportForm.GetReportElement("IDSZ"), TextBox).Text = $"{Kezd.Substring(0, 4)}.{Kezd.Substring(4, 2)}.{Kezd.Substring(6, 2)} - {Veg.Substring(0, 4)}.{Veg.Substring(4, 2)}.{Veg.Substring(6, 2)}"
                ' The first page goes into the form's TABLE element. Further pages are generated
                ' until IsCompleted, each into a new page added to the form, so TableBox ends up
                ' referring to the last page.
                Dim TableBox As RichTextBox = DirectCast(ReportForm.GetReportElement("TABLE"), RichTextBox)
                If TableBox IsNot Nothing Then
                    TableBox.Rtf = NucleusRTF.GenerateNextPage(Nothing)
                End If
                Do Until NucleusRTF.IsCompleted
                    TableBox = DirectCast(ReportForm.AddNewEmptyPage(), RichTextBox)
                    TableBox.Rtf = NucleusRTF.GenerateNextPage(Nothing, NucleusApp.DefaultValues.A4P)
                Loop
                ' Moving the caret to the end means that assigning SelectedRtf inserts the footer
                ' after the table instead of replacing any text.
                TableBox.SelectionStart = TableBox.TextLength

                ' The footer is a self-contained RTF fragment: a line with
                ' SzolgaltatoAdatok.Telepules and today's date, then a right-aligned (\qr) dotted
                ' line with the Nev and PecsetSzam beneath it. Braces are doubled because the
                ' string is interpolated.
                TableBox.SelectedRtf = $"{{\rtf1\ansi\ansicpg1250\deff0\deflang1038{{\fonttbl{{\f0\fnil\fcharset0 Microsoft Sans Serif;}}}}{vbCrLf}" &
                        $"\viewkind4\uc1\pard\lang1033\f0\fs17\line {NucleusApp.SzolgaltatoAdatok.Telepules}, {Today:yyyy.MM.dd}\par{vbCrLf}" &
                        "\pard\qr ..........................................................................\tab\line " &
                        $"{Program.CO.OrvosAdatok.Nev} ({Program.CO.OrvosAdatok.PecsetSzam})\tab\tab\lang1038\par}}"
            End If

            DBDataFormatted.Clear()
            DBDataFormatted.Dispose()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Uses the same A to D class counting as RUN_RB_LETSZAM_FELEV, but over the whole year chosen
    ''' in CB_EUCSOP_EV. It honours CsakMegjelentek and hands the result to the host as an ordinary
    ''' RTF table.
    ''' </summary>
    Private Sub RUN_RB_LETSZAM_EV()
        Cursor.Current = Cursors.WaitCursor
        Dim StrSQL As String
        StrSQL = "SELECT K.ExtraID,D.XML FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='Beosztas' " &
                 "WHERE K.Type LIKE 'Törzskarton%' " &
                 "AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0)"
        If CsakMegjelentek.Checked Then
            StrSQL &= $" AND K.ROOT IN (SELECT ROOT FROM KARTONOK WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '{CB_EUCSOP_EV.Text}0101' AND '{CB_EUCSOP_EV.Text}1231') ORDER BY K.ExtraID"
        Else
            StrSQL &= $" AND DateOpen<='{CB_EUCSOP_EV.Text}1231' AND (DateClose is null OR DateClose>='{CB_EUCSOP_EV.Text}0101') ORDER BY K.ExtraID"
        End If
        Dim DBData As DataTable = NucleusApp.DBConn.RunSqlToTable(StrSQL)
        If DBData IsNot Nothing Then
            Dim MunkaH As Object = ""
            Dim DBType As String
            Dim AOsztSzamlalo As Object = 0
            Dim BOsztSzamlalo As Object = 0
            Dim COsztSzamlalo As Object = 0
            Dim DOsztSzamlalo As Object = 0
            Dim AOsztOsszSzamlalo As Object = 0
            Dim BOsztOsszSzamlalo As Object = 0
            Dim COsztOsszSzamlalo As Object = 0
            Dim DOsztOsszSzamlalo As Object = 0

            Dim DBDataFormatted As New DataTable

            DBDataFormatted.Columns.Add("Ssz.", GetType(Integer))
            DBDataFormatted.Columns.Add("Munkaltato", GetType(String))
            DBDataFormatted.Columns.Add("AOszt", GetType(Integer))
            DBDataFormatted.Columns.Add("BOszt", GetType(Integer))
            DBDataFormatted.Columns.Add("COszt", GetType(Integer))
            DBDataFormatted.Columns.Add("DOszt", GetType(Integer))

            DBDataFormatted.DefaultView.Sort = "[Ssz.], Munkaltato ASC"

            For Each R As DataRow In DBData.Rows

                ' Same control break as the other employer lists: a change of ExtraID writes the
                ' previous employer and zeroes its four counters.
                If MunkaH <> R(0).ToString Then
                    If Not String.IsNullOrEmpty(MunkaH) Then
                        DBDataFormatted.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), AOsztSzamlalo, BOsztSzamlalo, COsztSzamlalo, DOsztSzamlalo)
                    End If
                    MunkaH = R(0).ToString
                    AOsztSzamlalo = 0
                    BOsztSzamlalo = 0
                    COsztSzamlalo = 0
                    DOsztSzamlalo = 0
                End If

                DBType = XmlFunctions.GetXMLAttribute(CStr(R(1)), "_FOGL_E_OSZT")

                Select Case DBType
                    Case "A"
                        AOsztSzamlalo += 1
                        AOsztOsszSzamlalo += 1

                    Case "B"
                        BOsztSzamlalo += 1
                        BOsztOsszSzamlalo += 1
                    Case "C"
                        COsztSzamlalo += 1
                        COsztOsszSzamlalo += 1
                    Case "D"
                        DOsztSzamlalo += 1
                        DOsztOsszSzamlalo += 1
                End Select
            Next
            If Not String.IsNullOrEmpty(MunkaH) Then
                DBDataFormatted.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), AOsztSzamlalo, BOsztSzamlalo, COsztSzamlalo, DOsztSzamlalo)
            End If
            ' The total row sums each class over all employers, and Ssz. 1 keeps it below the
            ' employer rows.
            DBDataFormatted.Rows.Add(1, $"{vbTab}{vbTab}{vbTab}{vbTab}Összesen:", AOsztOsszSzamlalo, BOsztOsszSzamlalo, COsztOsszSzamlalo, DOsztOsszSzamlalo)
            DBData.Clear()
            DBData.Dispose()

            Dim NucleusRTF As New RTFTable(DBDataFormatted.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Ssz.", "Munkaltato", """A"" fogl.eü. osztályba tartozók", """B"" fogl.eü. osztályba tartozók", """C"" fogl.eü. osztályba tartozók", """D"" fogl.eü. osztályba tartozók")
            NucleusRTF.SetColumnsWidths(4, 40, -12, -12, -12, -12)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Dolgozói létszám fogl.eü osztályok szerinti megoszlása a {0}. évben", CB_EUCSOP_EV.Text)))

            DBDataFormatted.Clear()
            DBDataFormatted.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Counts the A to D classes on a single day. A card counts when it was opened on or before the
    ''' picked day and is either open or was closed on or after it, so both bounds use the same
    ''' yyyyMMdd value. CsakMegjelentek is not used.
    ''' </summary>
    Private Sub RUN_RB_LETSZAM_NAP()
        Cursor.Current = Cursors.WaitCursor
        Dim DBType As String
        Dim AOsztSzamlalo As Object = 0
        Dim BOsztSzamlalo As Object = 0
        Dim COsztSzamlalo As Object = 0
        Dim DOsztSzamlalo As Object = 0
        Dim AOsztOsszSzamlalo As Object = 0
        Dim BOsztOsszSzamlalo As Object = 0
        Dim COsztOsszSzamlalo As Object = 0
        Dim DOsztOsszSzamlalo As Object = 0
        Dim NucleusRTF As RTFTable

        Dim DBData As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT K.ExtraID,D.XML " &
                                                                  $"FROM Kartonok K INNER JOIN Data D ON K.ROOT=D.ROOT AND D.RecordType='Beosztas' " &
                                                                  $"WHERE K.Type LIKE 'Törzskarton%' " &
                                                                  $"AND K.EXTRAID IN (SELECT RecordID FROM Kartonok WHERE Type='Munkáltató' AND Status=0) " &
                                                                  $"AND DateOpen <= '{DT_LETSZAM_NAP.Value:yyyyMMdd}' " &
                                                                  $"AND (DateClose is null OR DateClose >= '{DT_LETSZAM_NAP.Value:yyyyMMdd}') ORDER BY K.ExtraID")
        If DBData IsNot Nothing Then
            Dim MunkaH As Object = ""
            Dim DBDataFormatted As New DataTable

            DBDataFormatted.Columns.Add("Ssz.", GetType(Integer))
            DBDataFormatted.Columns.Add("Munkaltato", GetType(String))
            DBDataFormatted.Columns.Add("AOszt", GetType(Integer))
            DBDataFormatted.Columns.Add("BOszt", GetType(Integer))
            DBDataFormatted.Columns.Add("COszt", GetType(Integer))
            DBDataFormatted.Columns.Add("DOszt", GetType(Integer))

            DBDataFormatted.DefaultView.Sort = "[Ssz.], Munkaltato ASC"

            For Each R As DataRow In DBData.Rows
                If MunkaH <> R(0).ToString Then
                    If Not String.IsNullOrEmpty(MunkaH) Then
                        DBDataFormatted.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), AOsztSzamlalo, BOsztSzamlalo, COsztSzamlalo, DOsztSzamlalo)
                    End If
                    MunkaH = R(0).ToString
                    AOsztSzamlalo = 0
                    BOsztSzamlalo = 0
                    COsztSzamlalo = 0
                    DOsztSzamlalo = 0
                End If
                ' R(1).ToString turns a DBNull XML value into an empty string, whereas CStr would
                ' raise on DBNull.
                DBType = XmlFunctions.GetXMLAttribute(R(1).ToString, "_FOGL_E_OSZT")
                Select Case DBType
                    Case "A"
                        AOsztSzamlalo += 1
                        AOsztOsszSzamlalo += 1

                    Case "B"
                        BOsztSzamlalo += 1
                        BOsztOsszSzamlalo += 1
                    Case "C"
                        COsztSzamlalo += 1
                        COsztOsszSzamlalo += 1
                    Case "D"
                        DOsztSzamlalo += 1
                        DOsztOsszSzamlalo += 1
                End Select
            Next
            If Not String.IsNullOrEmpty(MunkaH) Then
                DBDataFormatted.Rows.Add(0, NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM DATA WHERE ID={MunkaH}"), AOsztSzamlalo, BOsztSzamlalo, COsztSzamlalo, DOsztSzamlalo)
            End If
            DBDataFormatted.Rows.Add(1, $"{vbTab}{vbTab}{vbTab}{vbTab}Összesen:", AOsztOsszSzamlalo, BOsztOsszSzamlalo, COsztOsszSzamlalo, DOsztOsszSzamlalo)
            DBData.Clear()
            DBData.Dispose()

            NucleusRTF = New RTFTable(DBDataFormatted.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)

            NucleusRTF.SetColumns("Ssz.", "Munkáltató neve", """A"" fogl.eü. osztályba tartozók", """B"" fogl.eü. osztályba tartozók", """C"" fogl.eü. osztályba tartozók", """D"" fogl.eü. osztályba tartozók")
            NucleusRTF.SetColumnsWidths(4, 39, -12, -12, -12, -12)
            NucleusRTF.PrintRowDividers = True
            NucleusRTF.TruncateData = False

            ' The title shows the picked day as yyyy.MM.dd rather than a year.
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.OpenInForms, 0, NucleusRTF, String.Format("Dolgozói létszám a {0:yyyy.MM.dd}. napon", DT_LETSZAM_NAP.Value)))

            DBDataFormatted.Clear()
            DBDataFormatted.Dispose()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Fills every year combo with the same fixed five-year list and sets one shared default. After
    ''' July the default is the first half of the current year; otherwise it is the second half of
    ''' the previous year. For example, opened in September, the half-year box shows '1. félév' and
    ''' every year box the current year; opened in March, every year box shows the previous year.
    ''' </summary>
    Private Sub Statisztikak_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim strItems As Object() = {"2019", "2020", "2021", "2022", "2023"}
        Dim text As String

        CB_LETSZ_EV.Items.AddRange(strItems)
        ' Month greater than 7 means August to December. The chosen year text is reused for all
        ' the year boxes below, not only CB_LETSZ_EV.
        If Today.Month > 7 Then
            CB_LETSZ_IDSZ.Text = "1. félév"
            text = Today.Year.ToString
        Else
            CB_LETSZ_IDSZ.Text = "2. félév"
            text = (Today.Year - 1).ToString
        End If
        CB_LETSZ_EV.Text = text

        CB_ELLATASOK_EV.Items.AddRange(strItems)
        CB_ELLATASOK_EV.Text = text

        CB_ALK_EV.Items.AddRange(strItems)
        CB_ALK_EV.Text = text

        CB_EXP_EV.Items.AddRange(strItems)
        CB_EXP_EV.Text = text

        CB_FIZTERH_EV.Items.AddRange(strItems)
        CB_FIZTERH_EV.Text = text

        CB_MERET_EV.Items.AddRange(strItems)
        CB_MERET_EV.Text = text

        CB_EUCSOP_EV.Items.AddRange(strItems)
        CB_EUCSOP_EV.Text = text

        CB_FOGLMEGBET_EV.Items.AddRange(strItems)
        CB_FOGLMEGBET_EV.Text = text

        CB_GONDOZASOK_EV.Items.AddRange(strItems)
        CB_GONDOZASOK_EV.Text = text

        CB_JARVKIEM_EV.Items.AddRange(strItems)
        CB_JARVKIEM_EV.Text = text

        CB_OLTASOK_EV.Items.AddRange(strItems)
        CB_OLTASOK_EV.Text = text

        CB_SZURESEK_EV.Items.AddRange(strItems)
        CB_SZURESEK_EV.Text = text

        CB_TEAOR_EV.Items.AddRange(strItems)
        CB_TEAOR_EV.Text = text

    End Sub

End Class
