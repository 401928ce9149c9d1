' Builds one of several statistics reports from the database for a chosen date range, or a list of
' dates, and either shows it as an RTF table or exports it to an Excel file. The radio buttons
' select the report, and their shared CheckedChanged handler enables only that report's inputs.
' One click handler serves both the OK and export buttons: it turns the sender into a mode of 0
' (show) or 1 (export) and dispatches to the selected report method. Most report methods query
' rows, tally counts per key into a new DataTable through Select lookups, and append a totals row.
' The result then goes either to an RTFTable raised through the application's callback handler or
' to SaveStat.
Imports telroZo.Common
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

Public Class StatisztikakMD

    ''' <summary>
    ''' Shared application object that every report uses for its database connection, page-width
    ''' defaults, the callback handler that displays tables, and the UseACLs switch.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp

    Sub New()
        InitializeComponent()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Statisztikak_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only the FROM_RCPT picker gets a start date here, 30 days before today. The other
        ' pickers keep whatever value they were given before Load runs.
        FROM_RCPT.Value = DateAdd(DateInterval.Day, -30, Today)
    End Sub

    ''' <summary>
    ''' One handler serves all seven radio buttons. Each input group is enabled only while its own
    ''' button is checked, so switching reports disables the previous group. Export is offered only
    ''' for RB_ELLATAS, RB_SzurStat, RB_BNOStat and RB_ORVSZLA, which are the reports whose methods
    ''' take a mode.
    ''' </summary>
    Private Sub RB_CheckedChanged(sender As Object, e As EventArgs) Handles RB_Receptek.CheckedChanged, RB_ELLATAS.CheckedChanged, RB_Pontok.CheckedChanged, RB_SzurStat.CheckedChanged, RB_FORG.CheckedChanged, RB_BNOStat.CheckedChanged, RB_ORVSZLA.CheckedChanged
        FROM_RCPT.Enabled = RB_Receptek.Checked
        TO_RCPT.Enabled = RB_Receptek.Checked
        FROM_ELL.Enabled = RB_ELLATAS.Checked
        TO_ELL.Enabled = RB_ELLATAS.Checked
        FROM_PONT.Enabled = RB_Pontok.Checked
        TO_PONT.Enabled = RB_Pontok.Checked
        FROM_FORG.Enabled = RB_FORG.Checked
        TO_FORG.Enabled = RB_FORG.Checked
        MH_BNO.Enabled = RB_BNOStat.Checked
        FROM_BNO.Enabled = RB_BNOStat.Checked
        TO_BNO.Enabled = RB_BNOStat.Checked
        FROM_ORVSZLA.Enabled = RB_ORVSZLA.Checked
        TO_ORVSZLA.Enabled = RB_ORVSZLA.Checked
        DATUMOK.Enabled = RB_SzurStat.Checked
        EXP_Button.Enabled = (RB_ELLATAS.Checked OrElse RB_SzurStat.Checked OrElse RB_BNOStat.Checked OrElse RB_ORVSZLA.Checked)

    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click, EXP_Button.Click
        ' The mode is 1 only when the sender is named EXP_Button and 0 for the OK button. IIf
        ' returns an Object, which is converted implicitly when it is passed to the Integer mode
        ' parameters. ReceptStat1, Pontok and Forgalom1 take no mode, so they always display.
        Dim mode As Object = IIf(sender.Name = "EXP_Button", 1, 0)

        ' The checks run in order, and the first checked button wins because of Exit Sub. If no
        ' button is checked, the click does nothing.
        If RB_Receptek.Checked Then
            ReceptStat1()
            Exit Sub
        End If

        If RB_ELLATAS.Checked Then
            ' With UseACLs set, the per-doctor breakdown in Ellatasok2 runs; otherwise the flat
            ' tally by type in Ellatasok1 runs. Both honour the mode.
            If NucleusApp.UseACLs Then
                Ellatasok2(mode)
            Else
                Ellatasok1(mode)
            End If
            Exit Sub
        End If

        If RB_Pontok.Checked Then
            Pontok()
            Exit Sub
        End If

        If RB_SzurStat.Checked Then
            Szuresek(mode)
            Exit Sub
        End If

        If RB_FORG.Checked Then
            Forgalom1()
            Exit Sub
        End If

        If RB_BNOStat.Checked Then
            BNOStat(mode)
            Exit Sub
        End If

        If RB_ORVSZLA.Checked Then
            OrvSzla(mode)
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Tallies codes and point totals for CTMR records opened in the FROM_PONT..TO_PONT range,
    ''' inclusive at both ends, with dates sent as yyyyMMdd. Each result row pairs the record's own
    ''' XML (D1) with one CTMRVizsg child XML (D2). A record with several CTMRVizsg children
    ''' therefore yields several rows, and each row is counted.
    ''' </summary>
    Private Sub Pontok()
        Cursor.Current = Cursors.WaitCursor

        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D1.XML,D2.XML FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.ID INNER JOIN Data D2 ON K.RecordID=D2.Root AND D2.RecordType='CTMRVizsg' WHERE K.Type='CTMR' AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'", FROM_PONT.Value, TO_PONT.Value))

        If Not DT Is Nothing Then

            Dim DT2 As New DataTable
            DT2.Columns.Add("Kód", GetType(String))
            DT2.Columns.Add("Megnevezés", GetType(String))
            DT2.Columns.Add("Esetszám", GetType(Integer))
            DT2.Columns.Add("Össz. pontérték", GetType(Integer))

            Dim sumPont As Integer = 0
            Dim cnt As Integer = 0

            For Each dr As DataRow In DT.Rows
                ' Rows are counted only when the record's Record/OEPFIN attribute equals "true",
                ' compared without regard to case. Every other row contributes nothing.
                If XmlFunctions.GetXMLAttribute(dr(0), "Record", "OEPFIN").ToLower = "true" Then
                    ' Collects the OENO_KOD value of each OENOList item in the child XML. Each
                    ' listed code counts as one case, so a code that appears twice is counted
                    ' twice.
                    Dim EMFs As List(Of String) = XmlFunctions.GetXMLAllListItemsFormatted(dr(1), "OENOList", "{0}", {"OENO_KOD"})

                    For Each EMF As String In EMFs
                        ' The first time a code is seen, its OENO_NEV is fetched once and a row
                        ' starts at count 1 with 0 points. Later occurrences only increment
                        ' Esetszám. cnt counts every code occurrence across all rows.
                        Dim SDR() As DataRow = DT2.Select(String.Format("Kód='{0}'", EMF))
                        If SDR.Length = 0 Then
                            Dim EMFNEV As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT OENO_NEV FROM OENO WHERE OENO_KOD='{0}'", EMF.Replace("'", "''")))
                            DT2.Rows.Add({EMF, EMFNEV, 1, 0})
                        Else
                            SDR(0)(2) += 1
                        End If
                        cnt += 1
                    Next
                End If
            Next
            DT.Clear()
            DT.Dispose()

            For Each dr As DataRow In DT2.Rows
                ' This second pass prices each distinct code once. Its Pont value is multiplied by
                ' its case count, for example 3 cases × 150 = 450, and that product is stored in
                ' the row and added to sumPont.
                Dim pont As Integer = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Pont FROM Pontok WHERE OENO='{0}'", dr(0).ToString.Replace("'", "''")))
                sumPont += dr(2) * pont
                dr(3) = dr(2) * pont
            Next

            ' The totals row is appended after pricing so that it is not itself multiplied. Its
            ' label is padded with tabs in the name column, followed by the total cases and the
            ' total points.
            DT2.Rows.Add({"", String.Format("{0}{1}{2}{3}{4}{5}{6}Összesen:", vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab), cnt, sumPont})

            If Not DT2 Is Nothing Then
                Dim RTFT As New RTFTable(DT2.DefaultView, "Calibri", 9, NucleusApp.DefaultValues.A4P1 - 3)
                RTFT.SetColumns({"Kód", "Megnevezés", "Esetszám", "Össz. pontérték"})
                RTFT.SetColumnsWidths({5, 60, -8, -10})
                RTFT.RightMargin = 28
                RTFT.PrintRowDividers = True
                ' The table is displayed by raising a ShowRTFTable event through the application's
                ' callback handler. The title uses the pickers' displayed text rather than their
                ' values.
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowRTFTable, 0, RTFT, String.Format("Ellátások pontértéke (német pontban) a {0} - {1} időszakban", FROM_PONT.Text, TO_PONT.Text)))
                DT2.Clear()
                DT2.Dispose()
            End If

        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Counts VizsgalatiLap records opened in the FROM_ELL..TO_ELL range, grouped by their
    ''' Record/ELL_TIP attribute. Each record adds exactly one case, so cnt equals the number of
    ''' records returned.
    ''' </summary>
    Private Sub Ellatasok1(ByVal mode As Integer)
        Cursor.Current = Cursors.WaitCursor

        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID WHERE K.Type='VizsgalatiLap' AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'", FROM_ELL.Value, TO_ELL.Value))

        If Not DT Is Nothing Then

            Dim DT2 As New DataTable
            DT2.Columns.Add("Ellátás", GetType(String))
            DT2.Columns.Add("Esetszám", GetType(Integer))

            Dim cnt As Integer = 0

            For Each dr As DataRow In DT.Rows
                Dim tmp As String = XmlFunctions.GetXMLAttribute(dr(0), "Record", "ELL_TIP")
                ' Records with the same ELL_TIP share a row. For example, the types A, B, A give
                ' A:2 and B:1, with cnt = 3.
                Dim SDR() As DataRow = DT2.Select(String.Format("Ellátás='{0}'", tmp))
                If SDR.Length = 0 Then
                    DT2.Rows.Add({tmp, 1})
                Else
                    SDR(0)(1) += 1
                End If
                cnt += 1
            Next

            ' The totals row is added before the mode branch, so it appears both on screen and in
            ' the exported sheet.
            DT2.Rows.Add({String.Format("{0}{1}{2}{3}{4}{5}{6}Összesen:", vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab), cnt})
            DT.Clear()
            DT.Dispose()

            If mode = 0 Then
                Dim RTFT As New RTFTable(DT2.DefaultView, "Calibri", 9, NucleusApp.DefaultValues.A4P1 - 3)
                RTFT.SetColumns({"Az ellátás típusa", "Ellátot esetek száma"})
                RTFT.SetColumnsWidths({75, -16})
                RTFT.RightMargin = 28
                RTFT.PrintRowDividers = True
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowRTFTable, 0, RTFT, String.Format("Ellátások száma ellátási okok szerint a {0} - {1} időszakban", FROM_ELL.Text, TO_ELL.Text)))
            Else
                SaveStat("Statisztika", "Ellátások", DT2)
            End If

            DT2.Clear()
            DT2.Dispose()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' The aggregation is done entirely in SQL: one row per doctor name and record type, with a
    ''' count. The CASE statement maps each listed type to a label, and any other type selected by
    ''' the IN list falls to the final ELSE label. The doctor code is the five characters after
    ''' ORVKOD= for VizsgalatiLap, or after FELVORV= otherwise. The offsets +8 and +9 skip the 7- or
    ''' 8-character attribute name plus one more character. The LEFT JOIN keeps records whose code
    ''' matches no user, grouped under a null name.
    ''' </summary>
    Private Sub Ellatasok2(ByVal mode As Integer)
        Cursor.Current = Cursors.WaitCursor

        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT U.UserNev [Orvos],Case K.Type WHEN 'VizsgalatiLap' Then 'Szakrendelés' WHEN 'CTMR' Then 'Képalkotó' WHEN 'PATO1' Then 'Cytológia' WHEN 'FIZIO1' Then 'Fizioterápia' WHEN 'SZURES1' Then 'Szűrés' Else 'Egynapos sebészet' End [Ellátás], Count(1) [Esetszám] FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID AND K.Type IN ('VizsgalatiLap','ELLATAS1','CTMR','SZURES1','PATO1') AND K.DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}' LEFT JOIN (SELECT DISTINCT RTrim(UserKod) KOD,UserNev FROM Users WHERE UserType='O') U ON U.KOD=(Case K.Type When 'VizsgalatiLap' Then SUBSTRING(D.XML,CHARINDEX('ORVKOD=',D.XML)+8,5) Else SUBSTRING(D.XML,CHARINDEX('FELVORV=',D.XML)+9,5) END) GROUP BY UserNev, K.Type ORDER BY U.UserNev, K.Type", FROM_ELL.Value, TO_ELL.Value))

        If Not DT Is Nothing Then
            If mode = 0 Then
                ' This three-column layout uses Courier New at 8 pt and a right margin of 160,
                ' unlike the Calibri tables in the other reports.
                Dim RTFT As New RTFTable(DT.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
                RTFT.SetColumns({"Orvos neve", "Ellátás típusa", "Ellátot esetek száma"})
                RTFT.SetColumnsWidths({44, 24, -16})
                RTFT.RightMargin = 160
                RTFT.PrintRowDividers = True
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowRTFTable, 0, RTFT, String.Format("Az egyes orvosok által elvégzett ellátások száma a {0} - {1} időszakban", FROM_ELL.Text, TO_ELL.Text)))
            Else
                SaveStat("Statisztika", "Ellátások", DT)
            End If
            DT.Clear()
            DT.Dispose()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Counts Receptek rows by Type. A row is included if it was printed in the range, or if its ID
    ''' is referenced by an EETD entry with ETY 'RS' dated in the range. The yyyy.MM.dd dates are
    ''' extended with 00:00 and 23:59 so that both end days are covered.
    ''' </summary>
    Private Sub ReceptStat1()
        Dim V1 As String = FROM_RCPT.Value.ToString("yyyy.MM.dd")
        Dim V2 As String = TO_RCPT.Value.ToString("yyyy.MM.dd")

        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT Type,COUNT(ID) FROM Receptek WHERE Printed BETWEEN '{0} 00:00' AND '{1} 23:59' OR ID IN (SELECT REF FROM EETD WHERE ETY='RS' AND DTM BETWEEN '{2} 00:00' AND '{3} 23:59') GROUP BY Type", V1, V2, V1, V2))

        If Not DT Is Nothing Then
            Dim aCnt As Integer = 0
            Dim kCnt As Integer = 0

            For Each dr As DataRow In DT.Rows
                ' A Type of "T" sets kCnt. Any other Type value is assigned to aCnt, overwriting
                ' whatever aCnt held before.
                If DirectCast(dr(0), String) = "T" Then
                    kCnt = dr(1)
                Else
                    aCnt = dr(1)
                End If
            Next

            ' The total is the sum of both counts, for example 12 + 5 = 17.
            Dim sCnt As Integer = aCnt + kCnt

            DT.Clear()
            DT.Dispose()

            ' Builds a one-paragraph A4 portrait RTF document with Hungarian locale. The labels
            ' use the default font, and the numbers are bold Calibri 11. The rendered RTF string
            ' is shown through ShowStat in portrait, with no parameter line.
            Dim myDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
            Dim myPar As RtfWriter.RtfParagraph = myDoc.addParagraph()
            Dim boldFont As RtfWriter.FontDescriptor = myDoc.createFont("Calibri")
            myPar.AddText("A megadott időszakban kiállított receptek száma:" & vbCrLf, boldFont, 11, RtfWriter.FontStyleFlag.bold)
            myPar.AddText("Állandó gyógyszerekre:" & vbTab & vbTab)
            myPar.AddText(String.Format("{0}{1}", aCnt.ToString, vbCrLf), boldFont, 11, RtfWriter.FontStyleFlag.bold)
            myPar.AddText("Akut terápíás gyógyszerekre:" & vbTab)
            myPar.AddText(String.Format("{0}{1}", kCnt.ToString, vbCrLf), boldFont, 11, RtfWriter.FontStyleFlag.bold)
            myPar.AddText("---------------------------------------------" & vbCrLf)
            myPar.AddText("Összesen:" & vbTab & vbTab & vbTab)
            myPar.AddText(String.Format("{0}{1}", sCnt.ToString, vbCrLf), boldFont, 11, RtfWriter.FontStyleFlag.bold)
            ShowStat(String.Format("Kiállított receptek ({0} - {1})", V1, V2), Nothing, myDoc.render, False)

        End If
    End Sub

    Private Sub Szuresek(ByVal mode As Integer)
        Cursor.Current = Cursors.WaitCursor

        Dim datumList As New List(Of String)
        ' Entries are split on commas, stripped of spaces and quotes, kept only if all digits,
        ' then re-quoted. For example, " '123', 4a5 ,678" gives '123','678'. If nothing qualifies,
        ' the IN list holds only NULL, which matches no row.
        For Each datum As String In DATUMOK.Text.Split(","c)
            Dim tisztaDatum As String = datum.Trim().Trim("'"c).Trim()
            If tisztaDatum.Length > 0 AndAlso tisztaDatum.All(Function(ch) Char.IsDigit(ch)) Then datumList.Add("'" & tisztaDatum & "'")
        Next
        If datumList.Count = 0 Then datumList.Add("NULL")

        ' Selects the SUMMARY children of SZURES1 records whose DateOpen exactly equals one of the
        ' listed values. The DATUMOK text is used here instead of a date range.
        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT XML FROM Data WHERE Root in (SELECT RecordID FROM Kartonok where DateOpen in ({0}) AND Type='SZURES1') AND RecordType='SUMMARY'", String.Join(",", datumList)))

        If Not DT Is Nothing Then

            Dim DT2 As New DataTable
            DT2.Columns.Add("BNO", GetType(String))
            DT2.Columns.Add("Megnevezés", GetType(String))
            DT2.Columns.Add("Esetszám", GetType(Integer))
            ' Sorting the DefaultView means both RTFTable and SaveStat, which read DefaultView,
            ' receive the rows ordered by BNO.
            DT2.DefaultView.Sort = "BNO"

            Dim cnt As Integer = 0

            For Each dr As DataRow In DT.Rows
                ' In each SUMMDIAG item, column 0 is used as the code and column 1 as the name.
                ' The name stored for a code is the one from its first occurrence.
                Dim DT3 As DataTable = XmlFunctions.GetXMLAllListItems(dr(0), "SUMMDIAG")

                If Not DT3 Is Nothing Then

                    For Each dr1 As DataRow In DT3.Rows
                        Dim SDR() As DataRow = DT2.Select(String.Format("BNO='{0}'", dr1(0)))
                        If SDR.Length = 0 Then
                            DT2.Rows.Add({dr1(0), dr1(1), 1})
                        Else
                            SDR(0)(2) += 1
                        End If
                    Next
                    DT3.Clear()
                    DT3.Dispose()
                End If
                ' cnt counts SUMMARY records, not diagnoses. A record with three diagnoses adds 1
                ' to each of the three per-code rows but only 1 to cnt.
                cnt += 1
            Next
            DT.Clear()
            DT.Dispose()

            DT2.Rows.Add({"", String.Format("{0}{1}{2}{3}{4}Összes elvégzett szűrések száma:", vbTab, vbTab, vbTab, vbTab, vbTab), cnt})
            If mode = 0 Then
                Dim RTFT As New RTFTable(DT2.DefaultView, "Calibri", 9, NucleusApp.DefaultValues.A4P1 - 3)
                RTFT.SetColumns({"BNO", "Megnevezés", "Esetszám"})
                RTFT.SetColumnsWidths({5, 60, -12})
                RTFT.RightMargin = 28
                RTFT.PrintRowDividers = True
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowRTFTable, 0, RTFT, "Szűrés statisztika"))
            Else
                SaveStat("Statisztika", "BNO-k", DT2)
            End If
            DT2.Clear()
            DT2.Dispose()

        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Selects Diagnozis and SUMMARY children of records whose Type does not start with 'Törzsk'
    ''' and that were opened in the FROM_BNO..TO_BNO range. It keeps only those tied to a Munkahely
    ''' record whose XML contains MUNKAHELY="&lt;MH_BNO text&gt;", with single quotes in that text
    ''' doubled for the SQL literal.
    ''' </summary>
    Private Sub BNOStat(ByVal mode As Integer)
        Cursor.Current = Cursors.WaitCursor

        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT XML FROM Data WHERE Root in (SELECT RecordID FROM Kartonok WHERE Type Not Like 'Törzsk%'" & String.Format(" AND Root in (SELECT Root FROM Data WHERE RecordType='Munkahely' AND XML Like '%MUNKAHELY=""{0}""%')", MH_BNO.Text.Replace("'", "''")) & String.Format(" And DateOpen Between '{0:yyyyMMdd}' AND '{1:yyyyMMdd}')", FROM_BNO.Value, TO_BNO.Value) & " And RecordType in ('Diagnozis','SUMMARY')")

        If Not DT Is Nothing Then

            Dim DT2 As New DataTable
            DT2.Columns.Add("BNO", GetType(String))
            DT2.Columns.Add("Megnevezés", GetType(String))
            DT2.Columns.Add("Esetszám", GetType(Integer))
            DT2.DefaultView.Sort = "BNO"

            Dim cnt As Integer = 0

            For Each dr As DataRow In DT.Rows
                Dim XML As String = dr(0)
                ' XML that contains SUMMDIAG is read as a SUMMDIAG list, with the code in column
                ' 0. Other XML is read as a DIAGNOZIS list, with the code in column 2. Both lists
                ' take the name from column 1.
                Dim bSumm As Boolean = XML.Contains("SUMMDIAG")
                Dim DT3 As DataTable = XmlFunctions.GetXMLAllListItems(XML, IIf(bSumm, "SUMMDIAG", "DIAGNOZIS"))

                If Not DT3 Is Nothing Then

                    For Each dr1 As DataRow In DT3.Rows
                        Dim DIAG As String
                        If bSumm Then
                            DIAG = dr1(0)
                        Else
                            DIAG = dr1(2)
                        End If
                        ' Blank codes are skipped, but the record is still counted in cnt below.
                        If DIAG.Trim.Length > 0 Then
                            Dim SDR() As DataRow = DT2.Select(String.Format("BNO='{0}'", DIAG))
                            If SDR.Length = 0 Then
                                DT2.Rows.Add({DIAG, dr1(1), 1})
                            Else
                                SDR(0)(2) += 1
                            End If
                        End If
                    Next
                    DT3.Clear()
                    DT3.Dispose()
                End If
                cnt += 1
            Next
            DT.Clear()
            DT.Dispose()

            DT2.Rows.Add({"", String.Format("{0}{1}{2}{3}{4}Összes elvégzett vizsgálatok száma:", vbTab, vbTab, vbTab, vbTab, vbTab), cnt})
            DT2.DefaultView.Sort = "BNO"
            If mode = 0 Then
                Dim RTFT As New RTFTable(DT2.DefaultView, "Calibri", 9, NucleusApp.DefaultValues.A4P1 - 3)
                RTFT.SetColumns({"BNO", "Megnevezés", "Esetszám"})
                RTFT.SetColumnsWidths({5, 60, -12})
                RTFT.RightMargin = 28
                RTFT.PrintRowDividers = True
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowRTFTable, 0, RTFT, "Betegség statisztika"))
            Else
                SaveStat("Statisztika", "BNO-k", DT2)
            End If
            DT2.Clear()
            DT2.Dispose()

        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Performs the same per-ELL_TIP tally as Ellatasok1, but over the FROM_FORG..TO_FORG range. It
    ''' only displays, and it uses unaccented column names and a longer tab padding in the totals
    ''' label.
    ''' </summary>
    Private Sub Forgalom1()
        Cursor.Current = Cursors.WaitCursor

        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID WHERE K.Type='VizsgalatiLap' AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'", FROM_FORG.Value, TO_FORG.Value))

        If Not DT Is Nothing Then

            Dim DT2 As New DataTable
            DT2.Columns.Add("Ellatas", GetType(String))
            DT2.Columns.Add("Esetszam", GetType(Integer))

            Dim cnt As Integer = 0

            For Each dr As DataRow In DT.Rows
                Dim tmp As String = XmlFunctions.GetXMLAttribute(dr(0), "Record", "ELL_TIP")
                Dim SDR() As DataRow = DT2.Select(String.Format("Ellatas='{0}'", tmp))
                If SDR.Length = 0 Then
                    DT2.Rows.Add({tmp, 1})
                Else
                    SDR(0)(1) += 1
                End If
                cnt += 1
            Next
            DT2.Rows.Add({String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}Összesen:", vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab), cnt})
            DT.Clear()
            DT.Dispose()

            If Not DT2 Is Nothing Then
                Dim RTFT As New RTFTable(DT2.DefaultView, "Calibri", 9, NucleusApp.DefaultValues.A4P1 - 3)
                RTFT.SetColumns({"Az ellátás típusa", "Ellátot esetek száma"})
                RTFT.SetColumnsWidths({75, -16})
                RTFT.RightMargin = 28
                RTFT.PrintRowDividers = True
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowRTFTable, 0, RTFT, String.Format("Ellátások száma ellátás típusok szerint a {0} - {1} időszakban", FROM_FORG.Text, TO_FORG.Text)))
                DT2.Clear()
                DT2.Dispose()
            End If
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Opens a new RTFDocument window scaled to the GUI's DPI, loads the title, parameter line and
    ''' RTF content, and shows it. After Show, it optionally switches the page to A4 landscape and
    ''' hides the save button and menu.
    ''' </summary>
    Private Sub ShowStat(ByVal title As String, ByVal paramline As String, ByVal content As String, ByVal landscape As Boolean)
        Dim NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
        Dim RTFDOC As New telroZo.Nucleus.Common.RTFDocument(NucleusApp.GUI.DPIScale, False, False, NucleusApp.ExtCallBackHandler)
        RTFDOC.LoadContent(title, paramline, content)
        RTFDOC.Show()
        If landscape Then RTFDOC.SetToA4L()
        RTFDOC.HideSaveButton = True
        RTFDOC.HideMenu = True
    End Sub

    Private Sub OrvSzla(ByVal mode As Integer)
        Cursor.Current = Cursors.WaitCursor

        ' The stored procedure receives the mode as its first argument as well as the whole-day
        ' range from 00:00 to 23:59. The same mode then decides whether the result is shown or
        ' exported.
        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("EXEC dbo.GetOrvSzlaKimut {0},'{1:yyyy-MM-dd} 00:00','{2:yyyy-MM-dd} 23:59'", mode, FROM_ORVSZLA.Value, TO_ORVSZLA.Value))
        Dim RTFT As RTFTable
        If Not DT Is Nothing Then
            If mode = 0 Then
                RTFT = New RTFTable(DT.DefaultView, "Calibri", 9, NucleusApp.DefaultValues.A4L1 - 3)
                Dim cwn(DT.Columns.Count - 1) As String
                Dim cws(DT.Columns.Count - 1) As Integer
                Dim idx As Integer = 0
                For Each dc As DataColumn In DT.Columns
                    ' Each returned column name must have the form "Header:width". The part before
                    ' the colon becomes the header, and the part after it becomes the integer
                    ' width; for example, "Orvos:30" gives the header Orvos and width 30. A name
                    ' without a colon, or with a non-integer width, throws here. This parsing is
                    ' done only when displaying, so export writes the column names as they stand.
                    cwn(idx) = dc.ColumnName.Split(":"c)(0)
                    cws(idx) = Integer.Parse(dc.ColumnName.Split(":"c)(1))
                    idx += 1
                Next
                RTFT.SetColumns(cwn)
                RTFT.SetColumnsWidths(cws)
                RTFT.RightMargin = 0
                RTFT.PrintRowDividers = True
                RTFT.TruncateData = False
                NucleusApp.ExtCallBackHandler.Invoke(Me, New nedEventArgs(EventTypes.ShowRTFTable, 0, RTFT, String.Format("Elszámolás a {0} - {1} időszakra", FROM_ORVSZLA.Text, TO_ORVSZLA.Text)))

            Else
                SaveStat("Elszámolás orvosok szerint", "Elszámolás", DT)
            End If
            DT.Clear()
            DT.Dispose()
        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Suggests "&lt;name&gt;.xlsx" and writes the table's DefaultView to a worksheet named wsn. If
    ''' the dialog is cancelled, nothing is written. If content is Nothing, the ?. operator passes
    ''' Nothing for the view.
    ''' </summary>
    Private Sub SaveStat(ByVal name As String, ByVal wsn As String, ByVal content As DataTable)
        SaveExpDlg.DefaultExt = "xlsx"
        SaveExpDlg.FileName = String.Format("{0}.xlsx", name)

        If SaveExpDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then

            ' A True result brings up the information message. Any other result brings up the
            ' warning.
            If ExternalConnections.ExcelWriter.WriteExcelFile(SaveExpDlg.FileName, wsn, content?.DefaultView, Nothing) = True Then
                MessageBox.Show("Az excel fájl létrehozva.", "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Hiba az excel fájl létrehozása közben.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

End Class
