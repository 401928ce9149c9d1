' Builds the statistics reports of a Windows Forms statistics form. Each routine reads records for
' a date range or month chosen on the form and tallies them in memory, either into a small
' DataTable or into plain counters. It then hands the rendered RTF, an RTF table or a filled RTF
' template to a display step. Most queries add a K.Prx filter for the logged-in user's practice
' when its Praxis is nonzero, and read every practice when it is zero. Patient age comes from
' SZUL_IDO in the personal-data XML and the visit's DateOpen, and it splits counts into 0-18 and
' over-18 columns.
Imports System.Data.SqlClient
Imports telroZo.Nucleus.Common

Imports telroZo
Imports telroZo.Common
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common.nedString
Imports telroZo.Common.nedReports.RtfWriter


Partial Public Class Statisztikak

    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Counts prescriptions by Type for the FROM_RCPT..TO_RCPT range and shows them in a
    ''' one-paragraph RTF. Rows with Type "T" are the acute count and rows with any other Type are
    ''' the standing count, with a total line below.
    ''' </summary>
    Private Sub ReceptStat1()

        ' The yyyy.MM.dd text is spliced into the SQL with a time suffix and is reused unchanged
        ' in the report title.
        Dim DateFrom As String = FROM_RCPT.Value.ToString("yyyy.MM.dd")
        Dim DateTo As String = TO_RCPT.Value.ToString("yyyy.MM.dd")
        ' A prescription counts once when either its Printed time or the time of one of its RS
        ' rows in EETD falls in the range. Each bound runs from 00:00 of the first day to 23:59
        ' of the last.
        Dim tbl_rcpt As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT Type,COUNT(ID) FROM Receptek WHERE Printed BETWEEN '{0} 00:00' AND '{1} 23:59' OR ID IN (SELECT REF FROM EETD WHERE ETY='RS' AND DTM BETWEEN '{2} 00:00' AND '{3} 23:59') GROUP BY Type",
                                                                                         DateFrom, DateTo, DateFrom, DateTo))
        ' When the query yields no table, no report is shown at all.
        If Not tbl_rcpt Is Nothing Then
            Dim IsR As Integer = 0
            Dim IsT As Integer = 0
            For Each R As DataRow In tbl_rcpt.Rows
                ' Non-T groups are assigned rather than added, so if several such Type values
                ' exist, IsR ends up holding the count of the last one read.
                If DirectCast(R.Item(0), String) = "T" Then
                    IsT = CInt(R.Item(1))
                Else
                    IsR = CInt(R.Item(1))
                End If
            Next
            ' The total is the two shown figures summed; for example, 12 standing plus 5 acute
            ' prints 17.
            Dim Osszesen As Integer = IsR + IsT
            tbl_rcpt.Clear() : tbl_rcpt.Dispose()

            ' Label runs use the document's default font, while every figure is written bold at 11
            ' pt Times New Roman through the FontDescriptor created here.
            Dim rtf As New RtfWriter.RtfDocument()
            Dim p As rtfParagraph = rtf.addParagraph()
            Dim f As FontDescriptor = rtf.createFont("Times New Roman")
            p.AddText("A megadott időszakban kiállított receptek száma:" + vbNewLine, f, 11, RtfWriter.FontStyleFlag.Bold)
            p.AddText("Állandó gyógyszerekre:" + vbTab + vbTab)
            p.AddText(IsR.ToString + vbNewLine, f, 11, RtfWriter.FontStyleFlag.Bold)
            p.AddText("Akut terápíás gyógyszerekre:" + vbTab)
            p.AddText(IsT.ToString + vbNewLine, f, 11, RtfWriter.FontStyleFlag.Bold)
            p.AddText("---------------------------------------------" + vbNewLine)
            p.AddText("Összesen:" + vbTab + vbTab + vbTab)
            p.AddText(Osszesen.ToString + vbNewLine, f, 11, RtfWriter.FontStyleFlag.Bold)
            ShowStat(String.Format("Kiállított receptek ({0} - {1})", DateFrom, DateTo), Nothing, rtf.render(), False)
        End If

    End Sub


    ''' <summary>
    ''' Groups the examination sheets (VizsgalatiLap) opened in the FROM_ELL..TO_ELL range by the
    ''' ELL_OK attribute of their record XML. It counts the cases for each value and appends a total
    ''' row, then renders the result as an RTF table.
    ''' </summary>
    Private Sub Ellatasok1()

        Cursor.Current = Cursors.WaitCursor

        ' DateOpen is compared as yyyyMMdd text. The practice filter is appended through IIf only
        ' when Praxis is nonzero.
        Dim sqlstr As String = String.Format("SELECT D.XML FROM Kartonok AS K INNER JOIN Data AS D ON K.RecordID = D.ID WHERE K.Type = 'VizsgalatiLap' AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2}",
                                             FROM_ELL.Value, TO_ELL.Value, IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND K.Prx={0}", NucleusApp.LoggedInUser.Praxis)))
        Dim tbl_ell As DataTable = NucleusApp.DBConn.RunSqlToTable(sqlstr)

        If Not tbl_ell Is Nothing Then

            Dim tblstat As New DataTable()

            tblstat.Columns.Add("Ellatas", GetType(System.String))
            tblstat.Columns.Add("Letszam", GetType(System.Int32))

            Dim Letszam As Integer = 0
            For Each DR As DataRow In tbl_ell.Rows
                Dim xml As String = XmlFunctions.GetXMLAttribute(CStr(DR(0)), "Record", "ELL_OK")
                ' Single quotes are doubled so the value stays a valid DataTable.Select string
                ' literal; for example, an attribute O'x is looked up as 'O''x'.
                Dim St() As DataRow = tblstat.Select("Ellatas = '" + Replace(xml, "'", "''") + "'")
                ' The first occurrence of a value creates its row with count 1 and later
                ' occurrences increment that row. Each distinct value therefore appears once, in
                ' order of first appearance.
                If St.Length = 0 Then
                    tblstat.Rows.Add(xml, 1)
                Else
                    St(0)(1) = DirectCast(St(0)(1), Integer) + 1
                End If
                ' Letszam counts every record read, so it equals the sum of the per-reason counts
                ' in the total row.
                Letszam += 1
            Next
            ' Nine leading tabs push the "Összesen:" label across the first column when the table
            ' is rendered.
            tblstat.Rows.Add(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}Összesen:",
                                           vbTab, vbTab, vbTab, vbTab, vbTab,
                                           vbTab, vbTab, vbTab, vbTab), Letszam)

            tbl_ell.Clear()
            tbl_ell.Dispose()

            Dim body As String = ""
            If Not tblstat Is Nothing Then
                Dim aRTFTable As New RTFTable(tblstat.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
                aRTFTable.SetColumns({"Az ellátás oka", "Ellátot esetek száma"})
                aRTFTable.SetColumnsWidths({75, -16})
                aRTFTable.RightMargin = 28
                aRTFTable.PrintRowDividers = True
                body = aRTFTable.GenerateNextPage()
                tblstat.Clear() : tblstat.Dispose()
            End If
            ShowStat("Ellátások száma ellátási okok szerint a " + FROM_ELL.Text + " - " + TO_ELL.Text + " időszakban", Nothing, body, False)
        End If

        ' The cursor is restored here on both paths, including when the query returned Nothing.
        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Fills a fixed ten-row case table for FROM_FORG..TO_FORG in two passes. The first pass
    ''' classifies each examination sheet by its _ELL_HELY and _ELL_TIP attributes; the second
    ''' classifies the referral documents attached to sheets in the same range. Both passes split
    ''' each count by age and also add it to a total column.
    ''' </summary>
    Private Sub Forgalom1()
        ' D1 is the patient's Szemadatok record, which shares the sheet's ROOT and supplies the
        ' birth date. D2 is the sheet's own record, carrying the care attributes. A root with
        ' several Szemadatok records yields the sheet once per record.
        Dim tbl_ell As DataTable = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D1.XML AS SZEMXML, D2.XML AS ELLXML, K.DATEOPEN FROM Kartonok AS K INNER JOIN Data AS D1 ON K.ROOT = D1.ROOT AND D1.RecordType='Szemadatok' INNER JOIN Data AS D2 ON K.RecordID = D2.ID WHERE K.Type = 'VizsgalatiLap' AND K.DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2}",
                                                                                               FROM_FORG.Value, TO_FORG.Value, IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND K.Prx={0}", NucleusApp.LoggedInUser.Praxis))))
        ' Column 1 holds ages up to 18, column 2 holds over 18 and column 3 the total. The order
        ' in which the rows are added fixes the sorindex values 0 to 9 used below.
        Dim tblstat As New DataTable()

        tblstat.Columns.Add("Csoport", GetType(System.String))
        tblstat.Columns.Add("GyermFiatal", GetType(System.Int32))
        tblstat.Columns.Add("Felnott", GetType(System.Int32))
        tblstat.Columns.Add("Osszesen", GetType(System.Int32))

        tblstat.Rows.Add("Rendelési időben megjelentek (eset saját + ambuláns) ", 0, 0, 0)
        tblstat.Rows.Add("Szaktanácsadáson történt megjelenések (eset)", 0, 0, 0)
        tblstat.Rows.Add("Preventív látogatások - fokozott gondozást igénylőknél", 0, 0, 0)
        tblstat.Rows.Add("Preventív látogatások - normál gondozást igénylőknél", 0, 0, 0)
        tblstat.Rows.Add("Lakáson történt beteglátogatások - hívásra (első látogatás)", 0, 0, 0)
        tblstat.Rows.Add("Lakáson történt beteglátogatások - folyamatos ellátás miatt", 0, 0, 0)
        tblstat.Rows.Add("Fekvőbeteg gyógyintézetbe utalások száma (eset)", 0, 0, 0)
        tblstat.Rows.Add("Szakrendelésre utalások - kiegészítő diagnosztikára", 0, 0, 0)
        tblstat.Rows.Add("Szakrendelésre utalások - konzultációra", 0, 0, 0)
        tblstat.Rows.Add("Egyéb ellátások (balesetek helyszínén stb.)", 0, 0, 0)

        Cursor.Current = Cursors.WaitCursor

        Dim sorindex As Integer
        Dim oszlopindex As Integer
        Dim szulido As String
        Dim szuldate As String
        If Not tbl_ell Is Nothing Then
            For Each DR As DataRow In tbl_ell.Rows
                Dim ell_kp As String = XmlFunctions.GetXMLAttribute(CStr(DR(1)), "Record", "_ELL_HELY")
                Dim ell_tp As String = XmlFunctions.GetXMLAttribute(CStr(DR(1)), "Record", "_ELL_TIP")
                szulido = XmlFunctions.GetXMLAttribute(CStr(DR(0)), "SZUL_IDO")
                szuldate = CStr(DR(2))

                ' The age is the number of whole years completed on the visit date, and only an
                ' age above 18 goes to the adult column 2, so a patient of 18 still counts as 0-18.
                ' DateOpen is an eight-character yyyyMMdd string, rebuilt as yyyy.MM.dd before CDate.
                If DataModel.Person.CalcEletkor(CDate(szulido), CDate(String.Format("{0}.{1}.{2}", szuldate.Substring(0, 4), szuldate.Substring(4, 2), szuldate.Substring(6, 2))), DataModel.DateIntervals.Years) > 18 Then
                    ' For adults, place 1 goes to row 0. Place 2 goes to row 4 for type 1 or 2 and
                    ' to row 5 for any other type. Any other place goes to row 9, so adults never
                    ' reach rows 1 or 3.
                    oszlopindex = 2
                    If ell_kp = "1" Then
                        '1.
                        sorindex = 0
                    ElseIf ell_kp = "2" Then
                        If ell_tp = "1" Or ell_tp = "2" Then
                            '7.
                            sorindex = 4
                        Else
                            '8.
                            sorindex = 5
                        End If
                    Else
                        '9.
                        sorindex = 9
                    End If
                Else
                    ' For minors, a type-6 record goes to row 1 whatever its place, unless the
                    ' place is 1. For example, place "2" with type "6" lands in row 1 because that
                    ' test runs before the place-2 branch. Place 2 with type 7 or 8 goes to row 3.
                    oszlopindex = 1
                    If ell_kp = "1" And ell_tp <> "6" Then
                        '1.
                        sorindex = 0
                    ElseIf ell_kp = "3" Or ell_tp = "6" Then
                        '3, Tanácsadás
                        sorindex = 1
                    ElseIf ell_kp = "2" Then
                        If ell_tp = "1" Or ell_tp = "2" Then
                            '7.
                            sorindex = 4
                        ElseIf ell_tp = "7" Or ell_tp = "8" Then
                            '6.
                            sorindex = 3
                        Else
                            '8.
                            sorindex = 5
                        End If
                    Else
                        '9.
                        sorindex = 9
                    End If
                End If

                ' Each record adds one to its age column and one to the total column, so for every
                ' row Osszesen equals the sum of the two age columns.
                tblstat.Rows(sorindex).Item(oszlopindex) = DirectCast(tblstat.Rows(sorindex).Item(oszlopindex), Integer) + 1
                tblstat.Rows(sorindex).Item(3) = DirectCast(tblstat.Rows(sorindex).Item(3), Integer) + 1
            Next
            tbl_ell.Clear() : tbl_ell.Dispose()
        End If

        ' The second pass reads documents whose form record key starts with Tovabbkuld and whose
        ' parent is a sheet in range. D2 gives the patient's birth date, and the age is taken at
        ' the parent sheet's DateOpen.
        tbl_ell = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT D2.XML SZEMXML,D1.XML BEUTXML,K.DATEOPEN FROM Dokumentumok D INNER JOIN Data D1 ON D.FormDataRecID=D1.ID AND D1.RecordKey like 'Tovabbkuld%' INNER JOIN Data D2 ON D.ROOT=D2.ROOT AND D2.RecordType='Szemadatok' INNER JOIN Kartonok K ON D.Parent=K.RecordID WHERE K.Type='VizsgalatiLap' AND K.DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2}",
                                                  FROM_FORG.Value, TO_FORG.Value, IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND K.Prx={0}", NucleusApp.LoggedInUser.Praxis))))

        If Not tbl_ell Is Nothing Then

            Dim IsTov As String
            Dim IsKGY As String
            ' The codes of institutions marked JEL='FEK' are loaded once before the loop and used
            ' for membership tests.
            Dim FEK_IN As IList(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT KGY_KOD from INTEZMENYEK WHERE JEL='FEK'")
            For Each DR As DataRow In tbl_ell.Rows


                IsTov = XmlFunctions.GetXMLAttribute(CStr(DR(1)), "Record", "_TOV_OK")
                IsKGY = XmlFunctions.GetXMLAttribute(CStr(DR(1)), "Record", "KGY_KOD")

                szulido = XmlFunctions.GetXMLAttribute(CStr(DR(0)), "SZUL_IDO")
                szuldate = CStr(DR(2))

                If DataModel.Person.CalcEletkor(CDate(szulido), CDate(String.Format("{0}.{1}.{2}", szuldate.Substring(0, 4), szuldate.Substring(4, 2), szuldate.Substring(6, 2))), DataModel.DateIntervals.Years) > 18 Then
                    oszlopindex = 2
                Else
                    oszlopindex = 1
                End If
                ' A _TOV_OK of 1 or 2 sends the document to row 7 even if its KGY_KOD is in the
                ' FEK list. Only the remaining documents are checked against that list for row 6,
                ' and everything else falls to row 8.
                If IsTov = "1" Or IsTov = "2" Then
                    '7.
                    sorindex = 7
                ElseIf FEK_IN.Contains(IsKGY) Then
                    '6.
                    sorindex = 6
                Else
                    '8.
                    sorindex = 8
                End If

                tblstat.Rows(sorindex).Item(oszlopindex) = DirectCast(tblstat.Rows(sorindex).Item(oszlopindex), Integer) + 1
                tblstat.Rows(sorindex).Item(3) = DirectCast(tblstat.Rows(sorindex).Item(3), Integer) + 1
            Next

            FEK_IN.Clear()
            tbl_ell.Clear() : tbl_ell.Dispose()
        End If

        ' The table is rendered even when both queries returned Nothing, which then gives ten rows
        ' of zeros.
        Dim tbl1 As New RTFTable(tblstat.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
        tbl1.SetColumns({"Ellátás megnevezése", "0-18 éves", ">18 éves", "Össz."})
        tbl1.SetColumnsWidths({61, -9, -8, -7})
        tbl1.RightMargin = 28
        tbl1.PrintRowDividers = True
        Dim body1 = tbl1.GenerateNextPage()
        tblstat.Clear() : tblstat.Dispose()

        ShowStat("Esetszámok a " + FROM_FORG.Text + " - " + TO_FORG.Text + " időszakban", Nothing, body1, False)

    End Sub

    ''' <summary>
    ''' Counts the examination sheets in the FROM_FORG2..TO_FORG2 range for each settlement. The
    ''' settlement comes from the patient's address record, and each count is split into 0-18, over
    ''' 18 and total.
    ''' </summary>
    Private Sub Forgalom2()

        ' When UGYELET is false, only the address whose RecordKey is 'Állandó lakcím' joins. When
        ' it is true, every Lakcim record of the patient joins, so a sheet is counted once per
        ' address.
        Dim sqlstr As String = "SELECT D1.XML,D2.XML,D3.XML,K.DATEOPEN FROM Kartonok K INNER JOIN Data D1 ON K.ROOT=D1.ROOT AND D1.RecordType='Szemadatok' " &
                                "INNER JOIN Data D2 ON K.ROOT=D2.ROOT AND D2.RecordType='Lakcim'" & String.Format("{0} INNER JOIN Data AS D3 ON K.RecordID = D3.ID ", IIf(UGYELET, "", " AND D2.RecordKey='Állandó lakcím'")) &
                                String.Format("WHERE K.Type = 'VizsgalatiLap' AND K.DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'", FROM_FORG2.Value, TO_FORG2.Value) &
                                String.Format("{0}", IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND K.Prx={0}", NucleusApp.LoggedInUser.Praxis)))

        Dim tbl_ell As DataTable = NucleusApp.DBConn.RunSqlToTable(sqlstr)

        Dim currindex As Integer

        Dim tblstat As New DataTable()

        tblstat.Columns.Add("Település", GetType(System.String))
        tblstat.Columns.Add("GyermFiatal", GetType(System.Int32))
        tblstat.Columns.Add("Felnott", GetType(System.Int32))
        tblstat.Columns.Add("Osszesen", GetType(System.Int32))

        Cursor.Current = Cursors.WaitCursor
        Dim Rs() As DataRow
        Dim R As DataRow
        Dim szulido As String
        Dim szuldate As String
        Dim Helys As String
        If Not tbl_ell Is Nothing Then
            For Each DR As DataRow In tbl_ell.Rows
                szulido = XmlFunctions.GetXMLAttribute(CStr(DR(0)), "SZUL_IDO")
                ' Only the text before the first space of HELYSEG is used, so "Town North" and
                ' "Town South" are both counted under "Town".
                Helys = XmlFunctions.GetXMLAttribute(CStr(DR(1)), "HELYSEG").Split(" "c)(0)
                szuldate = CStr(DR(3))
                If DataModel.Person.CalcEletkor(CDate(szulido), CDate(String.Format("{0}.{1}.{2}", szuldate.Substring(0, 4), szuldate.Substring(4, 2), szuldate.Substring(6, 2))), DataModel.DateIntervals.Years) > 18 Then
                    currindex = 2
                Else
                    currindex = 1
                End If
                ' A settlement seen for the first time gets a zeroed row, which is then
                ' incremented below like an existing one; Rows.Add returns the new DataRow.
                Rs = tblstat.Select("Település='" & Helys & "'")
                If Rs.Length = 0 Then
                    R = tblstat.Rows.Add(Helys, 0, 0, 0)
                Else
                    R = Rs(0)
                End If
                R.Item(currindex) = DirectCast(R.Item(currindex), Integer) + 1
                R.Item(3) = DirectCast(R.Item(3), Integer) + 1
            Next
            tbl_ell.Clear() : tbl_ell.Dispose()
        End If

        Dim tbl1 As New RTFTable(tblstat.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
        tbl1.SetColumns({"Település", "0-18 éves", ">18 éves", "Össz."})
        tbl1.SetColumnsWidths({61, -9, -8, -7})
        tbl1.RightMargin = 28
        tbl1.PrintRowDividers = True
        Dim body1 = tbl1.GenerateNextPage()
        tblstat.Clear() : tblstat.Dispose()

        ShowStat("Esetszámok a " + FROM_FORG2.Text + " - " + TO_FORG2.Text + " időszakban, településenként", Nothing, body1, False)

    End Sub


    ''' <summary>
    ''' Counts the nurse diary (Nővérnapló) entries in the FROM_NOV..TO_NOV range by the pair of
    ''' ELL_HELY and ELL_TIP, formatted as "{0}, {1}", and appends a total row. The table object is
    ''' handed to ExtCallBackHandler with a ShowTableStat event instead of being passed to ShowStat.
    ''' </summary>
    Private Sub NovForgalom()


        Cursor.Current = Cursors.WaitCursor

        Dim sqlstr As String = String.Format("SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID WHERE K.Type='Nővérnapló' AND DateOpen BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd}'{2}",
                                             FROM_NOV.Value, TO_NOV.Value, IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND K.Prx={0}", NucleusApp.LoggedInUser.Praxis)))
        Dim tbl_ell As DataTable = NucleusApp.DBConn.RunSqlToTable(sqlstr)

        If Not tbl_ell Is Nothing Then

            Dim tblstat As New DataTable()

            tblstat.Columns.Add("Ellatas", GetType(System.String))
            tblstat.Columns.Add("Letszam", GetType(System.Int32))

            Dim Rs() As DataRow

            Dim Letszam As Integer = 0
            For Each DR As DataRow In tbl_ell.Rows
                Dim xml As String = XmlFunctions.GetXMLAttributesFormatted(CStr(DR(0)), "Record", "{0}, {1}", {"ELL_HELY", "ELL_TIP"})
                Rs = tblstat.Select("Ellatas = '" + Replace(xml, "'", "''") + "'")
                If Rs.Length = 0 Then
                    tblstat.Rows.Add(xml, 1)
                Else
                    Rs(0)(1) = DirectCast(Rs(0)(1), Integer) + 1
                End If
                Letszam += 1
            Next
            tblstat.Rows.Add(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}{8}Összesen:",
                                           vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab, vbTab), Letszam)

            tbl_ell.Clear() : tbl_ell.Dispose()

            If Not tblstat Is Nothing Then
                Dim aRTFTable As New RTFTable(tblstat.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
                aRTFTable.SetColumns({"A tevékenység helye, tipusa", "Ellátot esetek száma"})
                aRTFTable.RightMargin = 28
                aRTFTable.SetColumnsWidths({76, -16})
                aRTFTable.PrintRowDividers = True
                ' Rendering is left to the callback, and the table's data is cleared and disposed
                ' as soon as the call returns.
                Call NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.ShowTableStat, , aRTFTable, "Ellátások száma ellátás helye és típusa szerint a " + FROM_NOV.Text + " - " + TO_NOV.Text + " időszakban"))
                tblstat.Clear() : tblstat.Dispose()
            End If

        End If

        Cursor.Current = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Builds a monthly nurse report: it counts distinct patients, ambulant entries and four entry
    ''' categories, then fills the embedded ALAP1.rtf template in a new RTF window. Both the year
    ''' and the month must be non-empty and all digits, otherwise a warning is shown and nothing
    ''' runs.
    ''' </summary>
    Private Sub NovForgalom2()

        If ANAPL_EV.Text = "" OrElse ANAPL_HO.Text = "" OrElse Not ANAPL_EV.Text.All(AddressOf Char.IsDigit) OrElse Not ANAPL_HO.Text.All(AddressOf Char.IsDigit) Then
            NucleusApp.ShowWarrning("Az év/hónap nincs megadva!", "Az időszak megadása kötelező.", Me)
            Return
        End If

        Cursor.Current = Cursors.WaitCursor

        ' The month is padded to two digits and the range runs from day 01 to day 31 as text. For
        ' example, month "3" gives the bounds year+"0301" and year+"0331", and the string
        ' comparison also covers shorter months.
        Dim sqlstr As String = String.Format("SELECT COUNT(1) FROM (SELECT DISTINCT Root FROM Kartonok WHERE Type='Nővérnapló' AND DateOpen BETWEEN '{0}{1}01' AND '{2}{3}31'{4}) T", ANAPL_EV.Text, ANAPL_HO.Text.PadLeft(2, "0"c), ANAPL_EV.Text, ANAPL_HO.Text.PadLeft(2, "0"c), IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND Prx={0}", NucleusApp.LoggedInUser.Praxis.ToString)))
        ' Darab is the number of distinct patient roots with diary entries that month; when it is
        ' zero, no report window opens.
        Dim Darab As Integer = NucleusApp.DBConn.RunScalarQry(sqlstr)


        Dim osszal As Integer = 0
        Dim pszigf_fekv As Integer = 0
        Dim pszigf_szakr As Integer = 0
        Dim pszigf_tanacs As Integer = 0
        Dim pszigf_akktam As Integer = 0
        If Darab > 0 Then
            Dim ANAPL_T As List(Of String) = NucleusApp.DBConn.RunSqlToList(String.Format("SELECT D.XML FROM Kartonok AS K INNER JOIN Data AS D ON K.RecordID = D.ID WHERE K.Type = 'Nővérnapló' AND DateOpen BETWEEN '{0}{1}01' AND '{2}{3}31'{4}", ANAPL_EV.Text, ANAPL_HO.Text.PadLeft(2, "0"c), ANAPL_EV.Text, ANAPL_HO.Text.PadLeft(2, "0"c), IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND K.Prx={0}", NucleusApp.LoggedInUser.Praxis.ToString))))
            Dim ANAPL_HELY As String
            Dim ANAPL_TIP As String
            Dim Ell_Ossz As Integer = 0
            Dim Rec As String
            For Each Rec In ANAPL_T
                ANAPL_HELY = XmlFunctions.GetXMLAttribute(Rec, "Record", "_ELL_HELY")
                ANAPL_TIP = XmlFunctions.GetXMLAttribute(Rec, "Record", "ELL_TIP")
                If ANAPL_HELY="2" Then osszal += 1 'Csak ambuláns jó!
                ' The first character of ELL_TIP chooses the counter. Entries starting with any
                ' other letter, or with an empty type, count only in Ell_Ossz.
                Select Case Microsoft.VisualBasic.Strings.Left(ANAPL_TIP, 1)
                    Case "A" : pszigf_fekv += 1
                    Case "K" : pszigf_szakr += 1
                    Case "G" : pszigf_tanacs += 1
                    Case "E" : pszigf_akktam += 1
                End Select
                Ell_Ossz += 1
            Next

            Dim rtf As New telroZo.Nucleus.Common.RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf Program.GP.CallBack)
            ' If the RTF window failed to load, it is disposed and the routine leaves before the
            ' template is filled.
            If Not rtf.Loaded Then
                rtf.Dispose()
                Exit Sub
            End If
            NucleusApp.FormMgr.Add(rtf)
            ' The document is registered with the form manager, protected for fill-in, and shown
            ' before the template is read from the manifest resource stream.
            rtf.SetProtection(telroZo.Nucleus.Common.RTFDocument.Protection.FillInOK)
            rtf.Show()
            rtf.HideMenu = True
            rtf.HideSaveButton = True
            rtf.LoadTemplate(New System.IO.StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.ALAP1.rtf")), False)
            Dim td = Program.GP.CollectFormData(rtf.GetReportPanel, rtf.GetTextFields, rtf.Title, rtf.RecordID, rtf.RootID, rtf.ParentID)
            If Not td Is Nothing Then
                ' The values are passed as a positional array: the period label, Darab, osszal,
                ' the four category counters and then Ell_Ossz.
                rtf.PopulateTextFields(td, {ANAPL_EV.Text + ". év " + ANAPL_HO.Text + ". hónap", Darab.ToString, osszal.ToString, pszigf_fekv.ToString, pszigf_szakr.ToString, pszigf_tanacs.ToString, pszigf_akktam.ToString, Ell_Ossz.ToString})
            End If
        End If
        Cursor.Current = Cursors.Arrow

    End Sub


    ''' <summary>
    ''' Edits the BNO statistics settings kept in a Data record of type BNOSTAT through a panel
    ''' dialog. An existing record's XML prefills the panel, and on OK the panel's XML either
    ''' updates that record or is added as a new one.
    ''' </summary>
    Private Sub B_BNO_Click(sender As Object, e As EventArgs) Handles B_BNO.Click

        Dim FormTit As String = "BNO statisztika - beállítások"
        Dim FormType As String = "BNOStat"
        Dim RootID As Long = 0
        Dim Dlg As New PanelDialog(FormTit, FormType, RootID, AddressOf StatCallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        Dim PD As telroZo.Common.nedForms.nedFormPanel = Dlg.GetDialogPanel
        Dim D As Object = NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE RecordType='BNOSTAT'")
        Dim RecID As Long = 0
        Dim XmlDoc As String
        If Not D Is Nothing Then
            RecID = CLng(D)
            XmlDoc = NucleusApp.DBConn.GetDataXML("ID=" & CStr(RecID))
            PD.PopulatePanel("", 0, 0, "0", 0, 0, XmlDoc)
        End If
        If Dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
            XmlDoc = PD.CreateXML
            ' RecID is above zero only when the lookup found an existing record, which decides
            ' between update and insert.
            If RecID > 0 Then
                NucleusApp.DBConn.RunSqlUpdtRecord(RecID, "BNOSTAT", Nothing, "", Nothing, Nothing, XmlDoc)
            Else
                NucleusApp.DBConn.RunSqlAddRecord("BNOSTAT", Nothing, "", Nothing, Nothing, XmlDoc)
            End If
        End If

    End Sub


End Class
