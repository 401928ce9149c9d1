' Produces printable registration statistics for the logged-in practice. Each report queries
' registry and personal-data XML records and keeps the patients whose registration interval covers
' a reference date. It tallies them into an in-memory DataTable, by age band and sex, by
' settlement, or by settlement and vaccination status. Each report follows the same sequence: run
' the SQL, build and fill the result table, wrap its DefaultView in an RTFTable with headings and
' widths, pass it to NucleusApp.ExtCallBackHandler as an RTFDocument event with a title, then
' dispose both tables. Practice 0 selects all non-'Ambuláns' registrations, while any other
' practice number restricts the query to patients holding a 'Törzs…' card in that practice.
Imports System.Runtime.InteropServices
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports telroZo.Common
Imports telroZo.Common.nedReports
Imports telroZo.DBConn
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT.Bol

Partial Public Class Statisztikak
    Inherits System.Windows.Forms.Form

#Region "   KartyaStat1"
    ''' <summary>
    ''' Counts patients registered on the DT_KARTYAK date into 14 fixed rows: eleven age bands, a
    ''' child subtotal at index 4, an adult subtotal at index 12 and a grand total at index 13, each
    ''' split into two sex columns and a total column. Row positions are fixed, so the order of the
    ''' rows added below must match the indexes GetKorcsopIdx returns for scheme 1 and the literal
    ''' subtotal indexes used in the loop.
    ''' </summary>
    Private Sub KartyaStat1()
        ' The yyyy.MM.dd format lets dates be compared as plain strings below, because with
        ' zero-padded fields lexicographic order equals chronological order, e.g. "2024.06.10" <
        ' "2024.11.02". This holds only while the XML date attributes use the same format.
        Dim szTime As String = DT_KARTYAK.Value.ToString("yyyy.MM.dd")
        ' Each result row pairs a patient's registry XML (column 0, with registration and
        ' deregistration dates) with the personal-data XML (column 1, with birth date and sex)
        ' whose ROOT is the registry ID. With practice 0, every registry record except the
        ' 'Ambuláns' key is taken; otherwise the Kartonok join keeps only patients with a card
        ' whose type starts with 'Törzs' in the user's practice.
        Dim Tbl As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT D1.XML,D2.XML FROM Data D1 INNER JOIN Data D2 ON D1.ID=D2.ROOT AND D1.RecordType='Regiszter' AND D2.RecordType='Szemadatok'{IIf(NucleusApp.LoggedInUser.Praxis = 0, " AND D1.RecordKey<>'Ambuláns'", $" INNER JOIN Kartonok K ON K.Root=D1.ID AND K.Type like 'Törzs%' AND K.Prx={NucleusApp.LoggedInUser.Praxis}")}")
        ' A Nothing result ends the report with no output and without reaching the cursor reset at
        ' the end of the method.
        If Tbl Is Nothing Then Exit Sub
        With New DataTable
            .Columns.Add("Sorsz", GetType(String))
            .Columns.Add("Csoport", GetType(String))
            .Columns.Add("LetszamNo", GetType(Integer))
            .Columns.Add("LetszamFFI", GetType(Integer))
            .Columns.Add("LetszamOSSZ", GetType(Integer))
            .Rows.Add({"1.", "0 - 11 hónapos", 0, 0, 0})
            .Rows.Add({"2.", "12 hónapos - 4 éves", 0, 0, 0})
            .Rows.Add({"3.", "5 - 14 éves", 0, 0, 0})
            .Rows.Add({"4.", "14 - 18", 0, 0, 0})
            .Rows.Add({"5.", "Csecsemők és gyerekek összesen", 0, 0, 0})
            .Rows.Add({"6.", "19 - 24 éves", 0, 0, 0})
            .Rows.Add({"7.", "25 - 34 éves", 0, 0, 0})
            .Rows.Add({"8.", "35 - 44 éves", 0, 0, 0})
            .Rows.Add({"9.", "45 - 55 éves", 0, 0, 0})
            .Rows.Add({"10.", "55 - 64 éves", 0, 0, 0})
            .Rows.Add({"11.", "65 - 74 éves", 0, 0, 0})
            .Rows.Add({"12.", "75 éves és idősebb", 0, 0, 0})
            .Rows.Add({"13.", "19 éves és idősebbek összesen", 0, 0, 0})
            .Rows.Add({"14.", "Összesen (5 + 13 sorok)", 0, 0, 0})

            Dim Sz1, Sz2 As String
            For Each rw As DataRow In Tbl.Rows
                Sz1 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "BEJELENT_IDO")
                Sz2 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "KIJELENT_IDO")
                ' A patient counts when registered on or before the date and either never
                ' deregistered (empty KIJELENT_IDO) or deregistered on or after it, so
                ' deregistration on the reference date itself still counts. And/Or do not
                ' short-circuit, so both dates are always compared.
                If Sz1 <= szTime And (Sz2 >= szTime Or String.IsNullOrEmpty(Sz2)) Then
                    Dim sSzulIdo As String = XmlFunctions.GetXMLAttribute(CStr(rw(1)), "SZUL_IDO")
                    ' The age is the number of whole years completed by the chosen date. For
                    ' example, born 2010.03.20, on 2024.06.10 the age is 14. The
                    ' returned index is used directly as a row of the table below, so it must
                    ' point at one of the rows added above.
                    Dim KCsop As Integer = NucleusApplication.GetKorcsopIdx(DataModel.Person.CalcEletkor(CDate(sSzulIdo), DT_KARTYAK.Value, DataModel.DateIntervals.Years), 1)
                    Dim sOszlop As Integer
                    ' Only the first character of NEM is tested: '1' goes to column 2, printed
                    ' under 'Férfi', and every other value goes to column 3, printed under 'Nő'.
                    ' Column 4 holds the row total.
                    If XmlFunctions.GetXMLAttribute(CStr(rw(1)), "NEM")(0) = "1" Then 'Férfi=2
                        sOszlop = 2
                    Else
                        sOszlop = 3
                    End If
                    ' Indexes 0 to 3 are the child bands, summed into the subtotal row 4; any
                    ' higher index is taken as an adult band and summed into row 12.
                    Dim összIdx As Integer
                    If KCsop > 3 Then
                        összIdx = 12
                    Else
                        összIdx = 4
                    End If
                    ' Each counted patient adds one to three rows, in both its sex column and
                    ' column 4: its own band, its subtotal and the grand total row 13. For
                    ' example, a male in band index 2 raises rows 2, 4 and 13 by one in columns 2
                    ' and 4, which keeps every total equal to the sum of its bands.
                    .Rows(KCsop)(sOszlop) = CInt(.Rows(KCsop)(sOszlop)) + 1
                    .Rows(KCsop)(4) = CInt(.Rows(KCsop)(4)) + 1
                    .Rows(összIdx)(sOszlop) = CInt(.Rows(összIdx)(sOszlop)) + 1
                    .Rows(összIdx)(4) = CInt(.Rows(összIdx)(4)) + 1
                    .Rows(13)(sOszlop) = CInt(.Rows(13)(sOszlop)) + 1
                    .Rows(13)(4) = CInt(.Rows(13)(4)) + 1
                End If
            Next
            Tbl.Clear() : Tbl.Dispose()
            ' The report is rendered from the result table's DefaultView, which has no sort and so
            ' keeps the rows in the order they were added.
            Dim rtf As New RTFTable(.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
            rtf.SetColumns({"Sorsz.", "Korcsoport", "Férfi", "Nő", "Össz."})
            rtf.SetColumnsWidths({7, 32, -7, -7, -7})
            rtf.PrintRowDividers = True
            ' The finished table goes to the host as an RTFDocument event, titled with the
            ' DT_KARTYAK text.
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.RTFDocument, 0, rtf, $"A praxishoz bejelentkezettek száma {DT_KARTYAK.Text}.-(é)án."))
            .Clear() : .Dispose()
        End With
        Cursor.Current = Cursors.Arrow
    End Sub
#End Region
#Region "   KartyaStat2"
    ''' <summary>
    ''' Uses the same query and date filter as KartyaStat1, but with age scheme 2 and eleven bands
    ''' followed by a single grand total at index 11, without subtotals.
    ''' </summary>
    Private Sub KartyaStat2()
        Dim szTime As String = DT_KARTYAK.Value.ToString("yyyy.MM.dd")
        Dim Tbl As DataTable = NucleusApp.DBConn.RunSqlToTable($"Select D1.XML,D2.XML FROM Data D1 INNER JOIN Data D2 On D1.ID=D2.ROOT And D1.RecordType='Regiszter' AND D2.RecordType='Szemadatok'{IIf(NucleusApp.LoggedInUser.Praxis = 0, " AND D1.RecordKey<>'Ambuláns'", $" INNER JOIN Kartonok K ON K.Root=D1.ID AND K.Type like 'Törzs%' AND K.Prx={NucleusApp.LoggedInUser.Praxis}")}")
        If Tbl Is Nothing Then Exit Sub
        With New DataTable
            .Columns.Add("Sorsz", GetType(String))
            .Columns.Add("Csoport", GetType(String))
            .Columns.Add("LetszamNo", GetType(Integer))
            .Columns.Add("LetszamFFI", GetType(Integer))
            .Columns.Add("LetszamOSSZ", GetType(Integer))
            .Rows.Add({"1.", "0 - 11 hónapos", 0, 0, 0})
            .Rows.Add({"2.", "12 hónapos - 2 éves", 0, 0, 0})
            .Rows.Add({"3.", "3 - 5 éves", 0, 0, 0})
            .Rows.Add({"4.", "6 - 9 éves", 0, 0, 0})
            .Rows.Add({"5.", "10 - 14 éves", 0, 0, 0})
            .Rows.Add({"6.", "15 - 18", 0, 0, 0})
            .Rows.Add({"7.", "19 - 24 éves", 0, 0, 0})
            .Rows.Add({"8.", "25 - 34 éves", 0, 0, 0})
            .Rows.Add({"9.", "35 - 59 éves", 0, 0, 0})
            .Rows.Add({"10.", "60 - 64 éves", 0, 0, 0})
            .Rows.Add({"11.", "65 éves és idősebb", 0, 0, 0})
            .Rows.Add({"12.", "Összesen", 0, 0, 0})

            Dim Sz1, Sz2 As String
            For Each rw As DataRow In Tbl.Rows
                Sz1 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "BEJELENT_IDO")
                Sz2 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "KIJELENT_IDO")
                If Sz1 <= szTime And (Sz2 >= szTime Or String.IsNullOrEmpty(Sz2)) Then
                    Dim sSzulIdo As String = XmlFunctions.GetXMLAttribute(CStr(rw(1)), "SZUL_IDO")
                    ' Scheme 2 must return an index from 0 to 10, one of the eleven band rows,
                    ' because index 11 is the total row.
                    Dim KCsop As Integer = NucleusApplication.GetKorcsopIdx(DataModel.Person.CalcEletkor(CDate(sSzulIdo), DT_KARTYAK.Value, DataModel.DateIntervals.Years), 2)
                    Dim sOszlop As Integer
                    If XmlFunctions.GetXMLAttribute(CStr(rw(1)), "NEM")(0) = "1" Then 'Férfi=2
                        sOszlop = 2
                    Else
                        sOszlop = 3
                    End If
                    ' Each patient raises its band row and the total row 11, both in its sex
                    ' column and in column 4, so row 11 equals the sum of rows 0 to 10.
                    .Rows(KCsop)(sOszlop) = CInt(.Rows(KCsop)(sOszlop)) + 1
                    .Rows(KCsop)(4) = CInt(.Rows(KCsop)(4)) + 1

                    .Rows(11)(sOszlop) = CInt(.Rows(11)(sOszlop)) + 1
                    .Rows(11)(4) = CInt(.Rows(11)(4)) + 1

                End If
            Next
            Tbl.Clear() : Tbl.Dispose()
            Dim rtf As New RTFTable(.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
            rtf.SetColumns({"Sorsz.", "Korcsoport", "Férfi", "Nő", "Össz."})
            rtf.SetColumnsWidths({7, 32, -7, -7, -7})
            rtf.PrintRowDividers = True
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.RTFDocument, 0, rtf, $"A praxishoz bejelentkezettek száma {DT_KARTYAK.Text}.-(é)án."))
            .Clear() : .Dispose()
        End With
        Cursor.Current = Cursors.Arrow
    End Sub
#End Region
#Region "   KartyaStat3"
    ''' <summary>
    ''' Groups the patients registered on the DT_KARTYAK3 date by settlement of permanent address
    ''' and counts those aged up to 18 and those above 18 separately. Settlement rows are created on
    ''' demand.
    ''' </summary>
    Private Sub KartyaStat3()
        Dim szTime As String = DT_KARTYAK3.Value.ToString("yyyy.MM.dd")
        ' The third join requires a 'Lakcim' record keyed 'Állandó lakcím'. Because it is an inner
        ' join, patients without such a record are left out, and a patient with several such
        ' records appears once per record.
        Dim Tbl As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT D1.XML,D2.XML,D3.XML FROM Data D1 INNER JOIN Data D2 ON D1.ID=D2.ROOT AND D1.RecordType='Regiszter' AND D2.RecordType='Szemadatok' INNER JOIN Data AS D3 ON D1.ID=D3.ROOT AND D3.RecordType='Lakcim' AND D3.RecordKey='Állandó lakcím'{IIf(NucleusApp.LoggedInUser.Praxis = 0, " AND D1.RecordKey<>'Ambuláns'", $" INNER JOIN Kartonok K ON K.Root=D1.ID AND K.Type like 'Törzs%' AND K.Prx={NucleusApp.LoggedInUser.Praxis}")}")
        If Tbl Is Nothing Then Exit Sub
        With New DataTable
            .Columns.Add("Település", GetType(String))
            .Columns.Add("GyermFiatal", GetType(Integer))
            .Columns.Add("Felnott", GetType(Integer))
            .Columns.Add("Osszesen", GetType(Integer))
            Dim Sz1, Sz2, sSzulIdo, Telep As String
            Dim Nem As Integer
            For Each rw As DataRow In Tbl.Rows
                Sz1 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "BEJELENT_IDO")
                Sz2 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "KIJELENT_IDO")
                If Sz1 <= szTime And (Sz2 >= szTime Or String.IsNullOrEmpty(Sz2)) Then
                    sSzulIdo = XmlFunctions.GetXMLAttribute(CStr(rw(1)), "SZUL_IDO")
                    ' Only the text before the first space of HELYSEG is kept as the settlement
                    ' name, so "Budapest XI." and "Budapest" fall into the same row.
                    Telep = XmlFunctions.GetXMLAttribute(CStr(rw(2)), "HELYSEG").Split(" "c)(0)
                    ' Age in whole years at the chosen date picks the column: above 18 goes to
                    ' column 2 ('>18 éves'), and 18 or younger goes to column 1 ('0-18 éves'), so
                    ' a patient aged exactly 18 counts as young.
                    If DataModel.Person.CalcEletkor(CDate(sSzulIdo), DT_KARTYAK3.Value, DataModel.DateIntervals.Years) > 18 Then
                        Nem = 2
                    Else
                        Nem = 1
                    End If
                    ' Apostrophes are doubled because DataTable.Select takes a filter expression
                    ' in which a single quote ends the string literal.
                    Dim rws() As DataRow = .Select("Település='" & Telep.Replace("'", "''") & "'")
                    Dim Rr As DataRow
                    ' A settlement gets its row when it first occurs, so the printed order is the
                    ' order in which settlements first appear in the query result.
                    If rws.Length = 0 Then
                        Rr = .Rows.Add({Telep, 0, 0, 0})
                    Else
                        Rr = rws(0)
                    End If
                    ' Column 3 is raised for every counted patient, so it stays the sum of columns
                    ' 1 and 2.
                    Rr(Nem) = CInt(Rr(Nem)) + 1
                    Rr(3) = CInt(Rr(3)) + 1
                End If
            Next
            Tbl.Clear() : Tbl.Dispose()
            Dim rtf As New RTFTable(.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
            rtf.SetColumns({"Település", "0-18 éves", ">18 éves", "Össz."})
            rtf.SetColumnsWidths({61, -9, -8, -7})
            rtf.RightMargin = 28
            rtf.PrintRowDividers = True
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.RTFDocument, 0, rtf, $"Bejelentkezettek száma településenként {DT_KARTYAK3.Text}.-(é)án."))
            .Clear() : .Dispose()
        End With
        Cursor.Current = Cursors.Arrow
    End Sub
#End Region
#Region " CoVid oltottsági statisztika: "
    ''' <summary>
    ''' For each settlement of permanent address, counts the patients registered today and how many
    ''' of them have at least one matching vaccination record, and gives the ratio as a percentage.
    ''' Unlike the card reports, it takes no date from the form.
    ''' </summary>
    Private Sub CovOltStat()
        Dim szTime As String = Date.Today.ToString("yyyy.MM.dd")
        ' The LEFT JOIN subquery returns one row per PID from XMLSD records of type 'OL' whose XML
        ' mentions one of the listed vaccine names, with the latest RCR as DT. Patients without
        ' such a record still appear, with DT as DBNull. Because the text before it ends with that
        ' join, the practice-0 filter must begin with WHERE rather than AND.
        Dim Tbl As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT D1.XML,D2.XML,D3.XML,T.DT FROM Data D1 INNER JOIN Data D2 ON D1.ID = D2.ROOT AND D1.RecordType='Regiszter' AND D2.RecordType='Szemadatok' INNER JOIN Data AS D3 ON D1.ID=D3.ROOT AND D3.RecordType='Lakcim' AND D3.RecordKey='Állandó lakcím'" &
                                                               " LEFT JOIN (SELECT PID, MAX(RCR) DT FROM XMLSD WHERE XTY='OL' AND ([XML] like '%Astra%' Or [XML] like '%MODERNA%' Or [XML] like '%Pfizer%' Or [XML] like '%Sinopharm%' Or [XML] like '%Sputnik%' Or [XML] like '%Janssen%') GROUP BY PID) T ON T.PID=D1.ID" &
                                                               $"{IIf(NucleusApp.LoggedInUser.Praxis = 0, " WHERE D1.RecordKey<>'Ambuláns'", $" INNER JOIN Kartonok K ON K.Root=D1.ID AND K.Type like 'Törzs%' AND K.Prx={NucleusApp.LoggedInUser.Praxis}")}")
        If Tbl Is Nothing Then Exit Sub
        With New DataTable
            .Columns.Add("Település", GetType(String))
            .Columns.Add("Ellátott", GetType(Integer))
            .Columns.Add("Beoltott", GetType(Integer))
            .Columns.Add("Átoltottság [%]", GetType(Double))
            Dim Sz1, Sz2, sSzulIdo, Telep As String
            For Each rw As DataRow In Tbl.Rows
                Sz1 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "BEJELENT_IDO")
                Sz2 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "KIJELENT_IDO")
                If Sz1 <= szTime And (Sz2 >= szTime Or String.IsNullOrEmpty(Sz2)) Then
                    sSzulIdo = XmlFunctions.GetXMLAttribute(CStr(rw(1)), "SZUL_IDO")
                    Telep = XmlFunctions.GetXMLAttribute(CStr(rw(2)), "HELYSEG").Split(" "c)(0)
                    Dim rws() As DataRow = .Select("Település='" & Telep.Replace("'", "''") & "'")
                    Dim Rr As DataRow
                    If rws.Length = 0 Then
                        Rr = .Rows.Add({Telep, 0, 0, 0})
                    Else
                        Rr = rws(0)
                    End If
                    Rr(1) = CInt(Rr(1)) + 1
                    ' Only the presence of a matching record is tested; the DT value itself is not
                    ' used.
                    If Not IsDBNull(rw(3)) Then Rr(2) = CInt(Rr(2)) + 1
                    ' The percentage is recomputed after every patient from the running counts and
                    ' truncated, not rounded, to two decimals: 2 vaccinated out of 3 gives
                    ' Int(2*10000/3) = Int(6666.67) = 6666, which becomes 66.66. Rr(1) has just
                    ' been raised, so the divisor is at least 1.
                    Rr(3) = CDbl((Int(CInt(Rr(2)) * 10000 / CInt(Rr(1)))) / 100)
                End If
            Next
            Tbl.Clear() : Tbl.Dispose()
            Dim rtf As New RTFTable(.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
            rtf.SetColumns({"Település", "Ellátottak száma", "Beoltott", "Átoltottság [%]"})
            rtf.SetColumnsWidths({40, -10, -10, -10})
            rtf.RightMargin = 28
            rtf.PrintRowDividers = True
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.RTFDocument, 0, rtf, $"CoVid átoltottsági statisztika településenként"))
            .Clear() : .Dispose()
        End With
        Cursor.Current = Cursors.Arrow
    End Sub

#End Region
#Region "   KartyaStat4"
    ''' <summary>
    ''' Builds an age pyramid as of 31 December of the year typed in HMAP_EV, counting registered
    ''' patients by sex into 18 fixed bands at indexes 0 to 17, with no total row or column.
    ''' </summary>
    Private Sub KartyaStat4()
        ' The reference date is built from the typed text, so "2023" gives "2023.12.31". HMAP_EV
        ' must hold a four-digit year for the string date comparisons below to order correctly.
        Dim szTime As String = HMAP_EV.Text & ".12.31"
        Dim Tbl As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT D1.XML,D2.XML FROM Data D1 INNER JOIN Data D2 ON D1.ID = D2.ROOT AND D1.RecordType='Regiszter' AND D2.RecordType='Szemadatok'{IIf(NucleusApp.LoggedInUser.Praxis = 0, " AND D1.RecordKey<>'Ambuláns'", $" INNER JOIN Kartonok K ON K.Root=D1.ID AND K.Type like 'Törzs%' AND K.Prx={NucleusApp.LoggedInUser.Praxis}")}")
        Dim Sz1, Sz2, sSzulIdo As String
        Dim KCsop, Nem As Integer
        Dim Res As DataTable
        ' Unlike the other reports, a Nothing result skips only the report body, so the cursor is
        ' still reset.
        If Tbl IsNot Nothing Then
            Res = New DataTable
            Res.Columns.Add("Sorsz", GetType(String))
            Res.Columns.Add("Csoport", GetType(String))
            Res.Columns.Add("LetszamNo", GetType(Integer))
            Res.Columns.Add("LetszamFFI", GetType(Integer))

            Res.Rows.Add({"1.", "0 - 1 év", 0, 0})
            Res.Rows.Add({"2.", "2 - 4 éves", 0, 0})
            Res.Rows.Add({"3.", "5 - 9 éves", 0, 0})
            Res.Rows.Add({"4.", "10- 14 éves", 0, 0})
            Res.Rows.Add({"4.", "15 - 19 éves", 0, 0})
            Res.Rows.Add({"5.", "20 - 24 éves", 0, 0})
            Res.Rows.Add({"6.", "25 - 29 éves", 0, 0})
            Res.Rows.Add({"7.", "30 - 34 éves", 0, 0})
            Res.Rows.Add({"8.", "35 - 39 éves", 0, 0})
            Res.Rows.Add({"9.", "40 - 44 éves", 0, 0})
            Res.Rows.Add({"10.", "45 - 49 éves", 0, 0})
            Res.Rows.Add({"11.", "50 - 54 éves", 0, 0})
            Res.Rows.Add({"12.", "55 - 59 éves", 0, 0})
            Res.Rows.Add({"13.", "60 - 64 éves", 0, 0})
            Res.Rows.Add({"14.", "65 - 69 éves", 0, 0})
            Res.Rows.Add({"15.", "70 - 74 éves", 0, 0})
            Res.Rows.Add({"16.", "75 - 79 éves", 0, 0})
            Res.Rows.Add({"17.", "80 - .. éves", 0, 0})

            For Each rw As DataRow In Tbl.Rows
                Sz1 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "BEJELENT_IDO")
                Sz2 = XmlFunctions.GetXMLAttribute(CStr(rw(0)), "KIJELENT_IDO")
                If Sz1 <= szTime And (Sz2 >= szTime Or String.IsNullOrEmpty(Sz2)) Then
                    sSzulIdo = XmlFunctions.GetXMLAttribute(CStr(rw(1)), "SZUL_IDO")
                    ' GetKorcsopIdx3 receives the birth date and the reference date as strings.
                    ' Any index above 17 is clamped, so every age beyond the last band is counted
                    ' in the open-ended '80 - .. éves' row.
                    KCsop = GetKorcsopIdx3(sSzulIdo, szTime)
                    If KCsop > 17 Then KCsop = 17
                    If XmlFunctions.GetXMLAttribute(CStr(rw(1)), "NEM")(0) = "1" Then 'Férfi=2
                        Nem = 2
                    Else
                        Nem = 3
                    End If
                    ' Each patient adds one to a single cell, so the two columns together sum to
                    ' the number of patients counted.
                    Res.Rows(KCsop)(Nem) = CInt(Res.Rows(KCsop)(Nem)) + 1
                End If
            Next
            Tbl.Clear() : Tbl.Dispose()
            Dim rtf As New RTFTable(Res.DefaultView, "Courier New", 8, NucleusApp.DefaultValues.A4P1 - 3)
            rtf.SetColumns({"Sorsz.", "Korcsoport", "Férfi", "Nő"})
            rtf.SetColumnsWidths({7, 32, -7, -7})
            rtf.RightMargin = 28
            rtf.PrintRowDividers = True
            NucleusApp.ExtCallBackHandler(Me, New nedEventArgs(EventTypes.RTFDocument, 0, rtf, $"HMAP korfa {HMAP_EV.Text}.12.31.-i adatok alapján."))
            Res.Clear() : Res.Dispose()
        End If
        Cursor.Current = Cursors.Arrow
    End Sub

#End Region
End Class
