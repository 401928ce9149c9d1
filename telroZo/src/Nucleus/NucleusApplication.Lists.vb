Imports System.Globalization
Imports System.Text.RegularExpressions
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "Medication lists"

        ''' <summary>
        ''' The patient's permanent medication (the prescriptions of type 'A' in Receptek that are
        ''' still on the list: Status 0, no ToID), in the order they were prescribed. Columns:
        ''' 0 ID (the prescription's Data record), 1 Gyógyszer (GYOGYSZER_NEV, or MAGISZT_NEV for a
        ''' magistral), 2 TTT (the record key), 3 Mennyiség (MENNYISEG), 4 Adagolás (DOZIS),
        ''' 5 Jogcím (JOGCIM), 6 Jav.érv. (JAVERV as yyyy.MM.dd), 7 Felírva (the day it was printed
        ''' or recorded). Every cell is text, "" when missing. Empty without a database.
        ''' </summary>
        ''' <param name="rootID">The patient's root ID.</param>
        ''' <param name="segedeszkozokkel">True to list the medical aids (record keys starting
        ''' with "4") too; they are left out by default.</param>
        Public Shared Function CreateAllGyogyszerList(rootID As Long, Optional segedeszkozokkel As Boolean = False) As DataTable
            Dim dt As New DataTable
            For Each c In {"ID", "Gyógyszer", "TTT", "Mennyiség", "Adagolás", "Jogcím", "Jav.érv.", "Felírva"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim recs = NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT D.ID, D.RecordKey, D.XML, D.Created, R.Printed FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID " &
                "WHERE R.Root=@Root AND R.Type='A' AND R.Status=0 AND R.ToID IS NULL ORDER BY R.ID", "@Root", rootID)
            If recs Is Nothing Then Return dt
            For Each r As DataRow In recs.Rows
                Dim key = AsString(r("RecordKey"))
                If Not segedeszkozokkel AndAlso key.StartsWith("4") Then Continue For
                Dim x = AsString(r("XML"))
                dt.Rows.Add(CStr(r("ID")), GyszerNev(x), key, XmlAttr(x, "MENNYISEG"), XmlAttr(x, "DOZIS"), XmlAttr(x, "JOGCIM"),
                            DotDate(XmlAttr(x, "JAVERV")), DayText(If(IsDBNull(r("Printed")), r("Created"), r("Printed"))))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The patient's earlier prescriptions for the "_KOR_GYOGYSZEREK" list, newest first.
        ''' Each row: 0 the prescription's Data record ID, 1 Dátum (printed, else recorded),
        ''' 2 Gyógyszer, 3 Mennyiség, 4 Adagolás, 5 Ellátva (the day the patient is supplied until,
        ''' from Gyogyszereles); the row's Tag is the prescription type (Receptek.Type, "A"
        ''' permanent, "T" acute). Prescriptions written on the sheet <paramref name="parent"/>
        ''' are left out unless <paramref name="det"/> is set.
        ''' </summary>
        ''' <param name="root">The patient's root ID (on call: a sheet of the patient).</param>
        ''' <param name="parent">The sheet (Data ID) the list is opened from.</param>
        ''' <param name="all">False: one row per drug, its latest prescription; True: every prescription.</param>
        ''' <param name="antib">True: only antibiotics (ATC J01, from the drug table or the record's ATC).</param>
        ''' <param name="det">True: the prescriptions of the current sheet too.</param>
        Public Function CreateKorGyogyszerList(root As Long, parent As Long, all As Boolean, antib As Boolean, det As Boolean) As ListViewItem()
            Dim items As New List(Of ListViewItem)
            If DBConn Is Nothing Then Return items.ToArray()
            ' The supply table (Gyogyszereles) belongs to the GP database only.
            Dim ellatva = If(DBConn.IsTableExists("Gyogyszereles"), "(SELECT MAX(ELLATVA) FROM Gyogyszereles E WHERE E.Root=R.Root AND E.OEP_TTT=D.RecordKey)", "NULL")
            ' The on-call service writes a prescription under its sheet, whose Kartonok.ExtraID is the patient: the patient's are those of all the patient's sheets.
            Dim roots = If(FrontEnd = FE.UGY, "R.Root IN (SELECT K2.RecordID FROM Kartonok K1 INNER JOIN Kartonok K2 ON K2.ExtraID=K1.ExtraID WHERE K1.RecordID=@Root)", "R.Root=@Root")
            Dim recs = DBConn.DBClient.RunSqlToTable(
                "SELECT D.ID, D.RecordKey, D.XML, D.Created, R.Printed, R.Type, R.Parent, (SELECT MAX(OEP_ATC) FROM GYOGYSZ G WHERE G.OEP_TTT=D.RecordKey) AS OEP_ATC, " &
                ellatva & " AS ELLATVA FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE " & roots & " ORDER BY D.Created DESC, D.ID DESC", "@Root", root)
            If recs Is Nothing Then Return items.ToArray()
            Dim seen As New HashSet(Of String)
            For Each r As DataRow In recs.Rows
                If Not det AndAlso parent <> 0 AndAlso Not IsDBNull(r("Parent")) AndAlso CLng(r("Parent")) = parent Then Continue For
                Dim x = AsString(r("XML")), nev = GyszerNev(x)
                If antib Then
                    Dim atc = AsString(r("OEP_ATC"))
                    If atc = "" Then atc = XmlAttr(x, "ATC")
                    If Not atc.ToUpperInvariant().StartsWith("J01") Then Continue For
                End If
                If Not all AndAlso Not seen.Add($"{AsString(r("RecordKey"))}|{nev.ToUpperInvariant()}") Then Continue For
                Dim li As New ListViewItem({CStr(r("ID")), DayText(If(IsDBNull(r("Printed")), r("Created"), r("Printed"))), nev,
                                            XmlAttr(x, "MENNYISEG"), XmlAttr(x, "DOZIS"), AsString(r("ELLATVA"))}) With {.Tag = AsString(r("Type"))}
                items.Add(li)
            Next
            Return items.ToArray()
        End Function

        ''' <summary>The drug's name of a prescription record: GYOGYSZER_NEV, or MAGISZT_NEV when that is empty.</summary>
        Friend Shared Function GyszerNev(xml As String) As String
            Dim n = XmlAttr(xml, "GYOGYSZER_NEV")
            Return If(n = "", XmlAttr(xml, "MAGISZT_NEV"), n)
        End Function

#End Region

#Region "Screenings, cytology and care lists"

        ''' <summary>
        ''' The patient's gynaecological screenings (the 'NGySzur' records, "HPV/STD", saved under
        ''' the patient's root) for the "_SZURV" list. Columns: ID (the record), Dátum (its DATUM
        ''' field, else the day it was recorded, yyyy.MM.dd), Vizsgálat (the record key),
        ''' Eredmény (the other filled fields of the record, "; " between them).
        ''' </summary>
        ''' <param name="root">The patient's root ID.</param>
        Public Shared Function CreateNGySzurList(root As Long) As DataTable
            Dim dt As New DataTable
            For Each c In {"ID", "Dátum", "Vizsgálat", "Eredmény"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim recs = NucleusApp.DBConn?.DBClient.RunSqlToTable("SELECT ID, RecordKey, XML, Created FROM Data WHERE RecordType='NGySzur' AND Root=@Root", "@Root", root)
            If recs Is Nothing Then Return dt
            For Each r As DataRow In recs.Rows
                Dim x = AsString(r("XML"))
                Dim datum = DotDate(XmlAttr(x, "DATUM"))
                If datum = "" Then datum = DayText(r("Created"))
                Dim parts As New List(Of String)
                Try
                    If x <> "" Then
                        For Each a In XDocument.Parse(x).Root.Attributes()
                            If a.Name.LocalName <> "DATUM" AndAlso a.Value.Trim() <> "" Then parts.Add(a.Value.Trim())
                        Next
                    End If
                Catch
                End Try
                dt.Rows.Add(CStr(r("ID")), datum, AsString(r("RecordKey")), String.Join("; ", parts))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The patient's oncocytology samples (the 'OnkoCyt' records kept under the patient's
        ''' sheets) for the "_ONKOCYT" list. Columns: ID (the request's document, the sheet's latest
        ''' rtf_cyto…, which a double click opens; 0 while none is stored), Dátum (MINTA, the day of
        ''' sampling, else the day it was recorded), Azonosító (AZON), Kenetszám (ORVOS/year of MINTA/AZON),
        ''' Eszköz (ESZKOZ), Orvos (ORVOS), Sheet (the sheet's ID).
        ''' </summary>
        ''' <param name="root">The patient's root ID.</param>
        Public Shared Function CreateOnkocytList(root As Long) As DataTable
            Dim dt As New DataTable
            For Each c In {"ID", "Dátum", "Azonosító", "Kenetszám", "Eszköz", "Orvos", "Sheet"}
                dt.Columns.Add(c, GetType(String))
            Next
            Dim recs = NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT ID, Root, XML, Created FROM Data WHERE RecordType='OnkoCyt' AND (Root=@Root OR Root IN (SELECT RecordID FROM Kartonok WHERE Root=@Root))", "@Root", root)
            If recs Is Nothing Then Return dt
            For Each r As DataRow In recs.Rows
                Dim x = AsString(r("XML"))
                Dim datum = DotDate(XmlAttr(x, "MINTA"))
                If datum = "" Then datum = DayText(r("Created"))
                dt.Rows.Add(CStr(Math.Max(0L, FindDocument("rtf_cyto%", root, CLng(r("Root")), True))), datum, XmlAttr(x, "AZON"), If(XmlAttr(x, "AZON") = "", "", $"{XmlAttr(x, "ORVOS")}/{Left(XmlAttr(x, "MINTA"), 4)}/{XmlAttr(x, "AZON")}"), XmlAttr(x, "ESZKOZ"), XmlAttr(x, "ORVOS"), AsString(r("Root")))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The care records ('Gondozasok', under the patient's root or one of the patient's
        ''' sheets) of every patient with an open Törzskarton, for the practice statistics.
        ''' Columns: 0 Root (the patient's root ID), XML (the record's XML, its care list
        ''' "Gondozások"); empty when there are none. Nothing without a database.
        ''' </summary>
        ''' <param name="praxis">The practice number (Kartonok Prx); "0" or "" for every practice.</param>
        Public Shared Function CreateGondozasokListAll(praxis As String) As DataTable
            Dim client = NucleusApp.DBConn?.DBClient
            If client Is Nothing Then Return Nothing
            Dim sql = "SELECT K.Root, D.XML, D.LargeXml FROM Kartonok K INNER JOIN Data D ON D.RecordType='Gondozasok' AND " &
                      "(D.Root=K.Root OR D.Root IN (SELECT RecordID FROM Kartonok WHERE Root=K.Root)) " &
                      "WHERE K.Type LIKE 'Törzskarton%' AND K.DateClose IS NULL"
            Dim prx As Integer
            Dim recs = If(Integer.TryParse(praxis, prx) AndAlso prx <> 0,
                          client.RunSqlToTable(sql & " AND K.Prx=@Prx ORDER BY K.Root, D.ID", "@Prx", prx),
                          client.RunSqlToTable(sql & " ORDER BY K.Root, D.ID"))
            Dim dt As New DataTable
            dt.Columns.Add("Root", GetType(Long))
            dt.Columns.Add("XML", GetType(String))
            If recs Is Nothing Then Return dt
            For Each r As DataRow In recs.Rows
                dt.Rows.Add(CLng(r("Root")), RecordXml(r))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The data of the care log window for its print-out (merge template "GONDOZASOK"): the
        ''' table "doc" (Name: the window's title) and the table "GONDOZASOK" with the visible
        ''' columns and rows of the window's grid as it shows them (column names are the headers).
        ''' </summary>
        ''' <param name="naplo">The care log window (a Naplo).</param>
        Public Function CollectGondozasokDS(naplo As Form) As DataSet
            Dim ds As New DataSet
            Dim doc = ds.Tables.Add("doc")
            doc.Columns.Add("Name", GetType(String))
            doc.Rows.Add(If(naplo?.Text, ""))
            Dim t = ds.Tables.Add("GONDOZASOK")
            Dim grid = FindChild(Of DataGridView)(naplo)
            If grid Is Nothing Then Return ds
            Dim cols = grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
            For Each c In cols
                Dim n = If(String.IsNullOrEmpty(c.HeaderText), c.Name, c.HeaderText)
                While t.Columns.Contains(n)
                    n &= "_"
                End While
                t.Columns.Add(n, GetType(String))
            Next
            For Each row As DataGridViewRow In grid.Rows
                If row.IsNewRow OrElse Not row.Visible Then Continue For
                t.Rows.Add(cols.Select(Function(c) Convert.ToString(row.Cells(c.Index).FormattedValue)).ToArray())
            Next
            Return ds
        End Function

        ''' <summary>The first control of the type under the parent (depth first), Nothing when there is none.</summary>
        Private Shared Function FindChild(Of T As Control)(parent As Control) As T
            If parent Is Nothing Then Return Nothing
            For Each c As Control In parent.Controls
                If TypeOf c Is T Then Return DirectCast(c, T)
                Dim f = FindChild(Of T)(c)
                If f IsNot Nothing Then Return f
            Next
            Return Nothing
        End Function

#End Region

#Region "Vaccination sheet"

        ''' <summary>
        ''' The vaccination sheet of the person ("_OLTASOK" list): the vaccinations of the
        ''' schedule (table OLTASOK) for the person's sex, in the order of age (months, 'H', before
        ''' years, 'E'). Each row: 0 Korcsoport (KORCS), 1 Dátum (the day it was given), 2 Oltás
        ''' (ONEV), 3 Állapot: "Beadva" when given, "Esedékes" when the person's age is in the
        ''' range now (KORTOL..KORIG, or KORTOL when KORIG is empty), "Elmaradt" when the range has
        ''' passed, "" when it is still ahead. The n-th dose of a vaccine in the schedule counts as
        ''' given when the person has at least n given vaccinations (CreateOltasokList) whose
        ''' Oltóanyag starts with the vaccine's name. Rows due or missed carry the name as Tag (they
        ''' can be recorded as given).
        ''' </summary>
        ''' <param name="person">The patient (OldID is the root).</param>
        ''' <param name="beadando">True: only the rows to be given (due or missed).</param>
        Public Function CreateOltasiLap(person As Person, beadando As Boolean) As ListViewItem()
            Dim items As New List(Of ListViewItem)
            If DBConn Is Nothing OrElse person Is Nothing Then Return items.ToArray()
            Dim rules = DBConn.DBClient.RunSqlToTable("SELECT ONEV, KORCS, KORTOL, KORIG, IDEGYS FROM OLTASOK WHERE NEM=@Nem OR NEM IS NULL OR NEM=''", "@Nem", If(person.Nem, ""))
            If rules Is Nothing Then Return items.ToArray()
            Dim given = CreateOltasokList(person.OldID).Rows.Cast(Of DataRow)().
                Select(Function(r) New With {.Datum = CStr(r("Dátum")), .Nev = CStr(r("Oltóanyag")).Trim()}).OrderBy(Function(g) g.Datum).ToList()
            Dim used As New HashSet(Of Integer)
            Dim months = person.Eletkor(DateIntervals.Months), years = person.Eletkor(DateIntervals.Years)
            Dim ordered = rules.Rows.Cast(Of DataRow)().
                OrderBy(Function(r) If(AsString(r("IDEGYS")) = "H", 0, 1)).ThenBy(Function(r) If(IsDBNull(r("KORTOL")), 0, CInt(r("KORTOL"))))
            For Each r In ordered
                Dim nev = AsString(r("ONEV")).Trim()
                Dim age = If(AsString(r("IDEGYS")) = "H", months, years)
                Dim tol = If(IsDBNull(r("KORTOL")), 0, CInt(r("KORTOL")))
                Dim ig = If(IsDBNull(r("KORIG")), tol, CInt(r("KORIG")))
                Dim datum = "", allapot As String
                Dim dose = -1
                For i = 0 To given.Count - 1
                    If Not used.Contains(i) AndAlso nev <> "" AndAlso given(i).Nev.StartsWith(nev, StringComparison.CurrentCultureIgnoreCase) Then dose = i : Exit For
                Next
                If dose >= 0 Then
                    used.Add(dose)
                    datum = given(dose).Datum
                    allapot = "Beadva"
                ElseIf age > ig Then
                    allapot = "Elmaradt"
                ElseIf age >= tol Then
                    allapot = "Esedékes"
                Else
                    allapot = ""
                End If
                Dim adhato = allapot = "Esedékes" OrElse allapot = "Elmaradt"
                If beadando AndAlso Not adhato Then Continue For
                Dim li As New ListViewItem({AsString(r("KORCS")), datum, nev, allapot})
                If adhato Then li.Tag = nev
                items.Add(li)
            Next
            Return items.ToArray()
        End Function

#End Region

#Region "Diagnoses and code lists in list views"

        ''' <summary>
        ''' Adds a diagnosis to the sheet's diagnosis list (the list view "DIAGNOZIS", on the panel
        ''' ORVOSIVELEMENY when the form has it) unless the BNO code is in it already: the empty
        ''' last row is filled, else a row is added. The BNO code goes to the column "BNO" (index
        ''' 2 when no column has that name), the name to "BNO_NEV" (index 1); with no name given
        ''' it is looked up in the BNO table. Nothing happens for an empty code or a form without
        ''' the list.
        ''' </summary>
        ''' <param name="form">The sheet's window.</param>
        ''' <param name="bno">The BNO code.</param>
        ''' <param name="bnoNev">The diagnosis text; Nothing for the code's name.</param>
        Public Shared Sub AddBNOToDiagList(form As Control, bno As String, bnoNev As String)
            If form Is Nothing OrElse String.IsNullOrWhiteSpace(bno) Then Return
            bno = bno.Trim().ToUpperInvariant()
            Dim lv As ListView = Nothing
            For Each p In form.Controls.Find("ORVOSIVELEMENY", True)
                lv = DiagListView(p)
                If lv IsNot Nothing Then Exit For
            Next
            If lv Is Nothing Then
                For Each c In form.Controls.Find("DIAGNOZIS", True)
                    lv = If(TypeOf c Is ListView, DirectCast(c, ListView), FindChild(Of ListView)(c))
                    If lv IsNot Nothing Then Exit For
                Next
            End If
            If lv Is Nothing Then Return
            Dim iBno = ColumnIndex(lv, 2, "BNO"), iNev = ColumnIndex(lv, 1, "BNO_NEV")
            If lv.Items.Cast(Of ListViewItem)().Any(Function(i) iBno < i.SubItems.Count AndAlso i.SubItems(iBno).Text.Trim().Equals(bno, StringComparison.OrdinalIgnoreCase)) Then Return
            If bnoNev Is Nothing Then bnoNev = Lists.GetBNOText(bno)
            Dim item As ListViewItem = Nothing
            If lv.Items.Count > 0 Then
                Dim last = lv.Items(lv.Items.Count - 1)
                If last.SubItems.Cast(Of ListViewItem.ListViewSubItem)().All(Function(s) s.Text.Trim() = "") Then item = last
            End If
            If item Is Nothing Then item = lv.Items.Add("")
            While item.SubItems.Count <= Math.Max(Math.Max(iBno, iNev), lv.Columns.Count - 1)
                item.SubItems.Add("")
            End While
            item.SubItems(iBno).Text = bno
            item.SubItems(iNev).Text = bnoNev
        End Sub

        ''' <summary>The list view "DIAGNOZIS" under the panel (itself or the list inside it); Nothing when missing.</summary>
        Private Shared Function DiagListView(panel As Control) As ListView
            For Each c In panel.Controls.Find("DIAGNOZIS", True)
                If TypeOf c Is ListView Then Return DirectCast(c, ListView)
                Dim inner = FindChild(Of ListView)(c)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The index of the list view's column whose Name or header text is one of the names
        ''' (ignoring case); the fallback index when none is.
        ''' </summary>
        Private Shared Function ColumnIndex(lv As ListView, fallback As Integer, ParamArray names As String()) As Integer
            For i = 0 To lv.Columns.Count - 1
                Dim h = lv.Columns(i)
                If names.Any(Function(n) String.Equals(h.Name, n, StringComparison.CurrentCultureIgnoreCase) OrElse String.Equals(h.Text, n, StringComparison.CurrentCultureIgnoreCase)) Then Return i
            Next
            Return fallback
        End Function

        ''' <summary>
        ''' Checks and completes what was typed into the edit box of a diagnosis list (the box is
        ''' named after the column it edits). BNO: a line picked from the coding aid ("A0900 -
        ''' name") is split into code and name; a typed code is put in capitals (four characters
        ''' get a closing "0") and its name is looked up; an unknown or malformed code empties
        ''' both columns and cancels the edit (e.Cancel). BNO_NEV: a picked line fills the code
        ''' too. GOND_KEZD_OKA, GOND_VEGE_OKA, ELL_OK: a bare code becomes "code - text" from the
        ''' list of that name (Lists); an unknown code empties the column.
        ''' </summary>
        ''' <param name="NLV">The list (its EditBox, SetColumnText).</param>
        ''' <param name="e">The list's event; may be Nothing.</param>
        Public Sub ProcessListViewBNO(NLV As nedListView, e As nedEventArgs)
            If NLV Is Nothing Then Return
            Dim lv As Object = NLV
            Dim box As Object = lv.EditBox
            If box Is Nothing Then Return
            Dim boxName = CStr(box.Name), text = If(CStr(box.Text), "")
            Select Case boxName
                Case "BNO"
                    If Mid(text, 6, 3) = " - " Then
                        lv.SetColumnText("BNO_NEV", Mid(text, 9))
                        box.Text = Left(text, 5)
                        Return
                    End If
                    Dim code = text.Trim().ToUpperInvariant()
                    If code.Length = 4 Then code &= "0"
                    Dim nev = If(code.Length = 5, Lists.GetBNOText(code), "")
                    If nev <> "" Then
                        box.Text = code
                        lv.SetColumnText("BNO", code)
                        lv.SetColumnText("BNO_NEV", nev)
                        Return
                    End If
                    If code.Length = 5 Then
                        ShowWarrning("BNO hiba", "A beírt BNO szám nem létezik!", NLV.FindForm())
                    ElseIf code <> "" Then
                        ShowWarrning("BNO hiba", "A beírt BNO szám hibás!", NLV.FindForm())
                    End If
                    lv.SetColumnText("BNO", "")
                    lv.SetColumnText("BNO_NEV", "")
                    If e IsNot Nothing Then e.Cancel = True
                Case "BNO_NEV"
                    If Mid(text, 6, 3) = " - " Then
                        lv.SetColumnText("BNO", Left(text, 5))
                        box.Text = Mid(text, 9)
                    End If
                Case "GOND_KEZD_OKA", "GOND_VEGE_OKA", "ELL_OK"
                    CompleteListCode(NLV, boxName, text, boxName)
            End Select
        End Sub

        ''' <summary>
        ''' Completes what was typed into the edit box of a driving-licence restriction list
        ''' (ALKKORL, KORFELT): in its first column a bare code gets its text from the list JOGS_KORL
        ''' (Lists) in the second column; an unknown code empties the column. In a document the text
        ''' field named after the table takes the rows again ("{0} {1} - {2}": code, restriction and
        ''' validity, joined by "; "), as the row's deletion gives it.
        ''' </summary>
        ''' <param name="NLV">The list (its EditBox, SetColumnText).</param>
        ''' <param name="e">The list's event (unused).</param>
        Public Sub ProcessJogsKorl(NLV As nedListView, e As nedEventArgs)
            Dim box As Object = NLV?.EditBox
            If box Is Nothing Then Return
            Dim col = CStr(box.Name)
            If NLV.ColumnIndexOf(col) = 0 Then
                CompleteListCode(NLV, col, If(CStr(box.Text), ""), "JOGS_KORL")
                Dim t = NLV.GetColumnText(col), i = t.IndexOf(" - ")
                If i > 0 AndAlso NLV.Columns.Count > 1 Then NLV.SetColumnText(NLV.Columns(1).Text, t.Substring(i + 3)) : NLV.SetColumnText(col, t.Substring(0, i))
            Else
                NLV.SetColumnText(col, CStr(box.Text))
            End If
            Dim doc = TryCast(NLV.FindForm(), RTFDocument), tbl = TryCast(NLV.Parent, Controls.nedTableView)
            If doc IsNot Nothing AndAlso tbl IsNot Nothing Then doc.SetTextField(tbl.Name, tbl.GetContentFormatted("{0} {1} - {2}", "; "))
        End Sub

        ''' <summary>
        ''' Puts "code - text" of the list <paramref name="listName"/> for a bare typed code into the
        ''' column; an unknown code empties the column with a warning. A picked line is left alone.
        ''' </summary>
        Private Sub CompleteListCode(NLV As nedListView, column As String, text As String, listName As String)
            If text.Trim() = "" OrElse text.Contains(" - ") Then Return
            Dim lv As Object = NLV
            Dim v = DBConn?.DBClient.RunParametricScalar("SELECT Code + ' - ' + Value FROM Lists WHERE Name=@Name AND Code=@Code", "@Name", listName, "@Code", text.Trim())
            If v Is Nothing OrElse IsDBNull(v) Then
                ShowWarrning("Kód hiba", "A beírt kód nem létezik!", NLV.FindForm())
                lv.SetColumnText(column, "")
            Else
                lv.SetColumnText(column, CStr(v))
            End If
        End Sub

        ''' <summary>
        ''' Checks and completes what was typed into the edit box of a procedure (OENO) list:
        ''' OENO_KOD: a line picked from the list ("12345 - name") is split, a typed five-character
        ''' code gets its name from the OENO table, an unknown code empties both columns with a
        ''' warning. OENO_NEV: a picked line fills the code too. True when the row's code changed
        ''' (the caller then recounts the points).
        ''' </summary>
        ''' <param name="NLV">The list (its EditBox, GetColumnText, SetColumnText).</param>
        ''' <param name="e">The list's event (unused; MD sends a nedEventArgs, CO the message's own).</param>
        Public Function ProcessListViewOENO(NLV As nedListView, e As EventArgs) As Boolean
            If NLV Is Nothing Then Return False
            Dim lv As Object = NLV
            Dim box As Object = lv.EditBox
            If box Is Nothing Then Return False
            Dim boxName = CStr(box.Name), text = If(CStr(box.Text), "")
            ' The code as the cell held it before this edit (the edited cell's text is still the box's).
            Dim iKod = NLV.ColumnIndexOf("OENO_KOD"), row = NLV.EditRow
            Dim before = If(row IsNot Nothing AndAlso iKod >= 0 AndAlso iKod < row.SubItems.Count, row.SubItems(iKod).Text, If(CStr(lv.GetColumnText("OENO_KOD")), ""))
            Dim code As String = Nothing, nev As String = Nothing
            If (boxName = "OENO_KOD" OrElse boxName = "OENO_NEV") AndAlso Mid(text, 6, 3) = " - " Then
                code = Left(text, 5) : nev = Mid(text, 9)
            ElseIf boxName = "OENO_KOD" Then
                code = text.Trim().ToUpperInvariant()
                If code = "" Then
                    nev = ""
                Else
                    Dim v = If(code.Length = 5, DBConn?.DBClient.RunParametricScalar("SELECT OENO_NEV FROM OENO WHERE OENO_KOD=@Kod", "@Kod", code), Nothing)
                    If v Is Nothing OrElse IsDBNull(v) Then
                        ShowWarrning("OENO hiba", "A beírt WHO szám hibás!", NLV.FindForm())
                        code = "" : nev = ""
                    Else
                        nev = CStr(v)
                    End If
                End If
            Else
                Return False
            End If
            lv.SetColumnText("OENO_KOD", code)
            lv.SetColumnText("OENO_NEV", nev)
            box.Text = If(boxName = "OENO_KOD", code, nev)
            Return Not String.Equals(before, code, StringComparison.OrdinalIgnoreCase)
        End Function

#End Region

#Region "Pregnancy and fetal biometry"

        ''' <summary>
        ''' The fetal biometry list: for each row the gestational age that the measurement (mm)
        ''' gives by Hadlock's formulas (CRL, BPD, AC, FL; other parameters get none), written as
        ''' "ww hét d nap" into the age column; and in the CALC list the ratios FL/AC and FL/BPD in
        ''' percent (one decimal). Columns are found by name: the parameter ("Paraméter", else
        ''' the first), the value ("Érték"/"ERTEK", else the second), the age ("Hét"/"HET"/"GA",
        ''' else the last column when the list has more than two and it is not the method "MET").
        ''' Cells that can't be computed are emptied.
        ''' </summary>
        ''' <param name="biometry">The measurement list (BIOMETRY).</param>
        ''' <param name="calc">The list of ratios (CALC); may be Nothing.</param>
        Public Shared Sub ProcessMBIOM(biometry As ListView, calc As ListView)
            If biometry Is Nothing Then Return
            Dim iPar = ColumnIndex(biometry, 0, "Paraméter", "PARAMETER"), iVal = ColumnIndex(biometry, 1, "Érték", "ERTEK")
            Dim iMet = ColumnIndex(biometry, -1, "MET")
            Dim iHet = ColumnIndex(biometry, -1, "Hét", "HET", "GA", "TERHHET")
            If iHet < 0 AndAlso biometry.Columns.Count > 2 AndAlso biometry.Columns.Count - 1 <> iMet AndAlso biometry.Columns.Count - 1 <> iVal Then iHet = biometry.Columns.Count - 1
            Dim values As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            For Each li As ListViewItem In biometry.Items
                Dim par = Cell(li, iPar).Trim()
                Dim mm As Double
                Dim ok = ParseNumber(Cell(li, iVal), mm) AndAlso mm > 0
                If ok Then values(par) = mm
                If iHet >= 0 Then
                    Dim ga = If(ok, HadlockGA(par, mm), Nothing)
                    SetCell(li, iHet, If(ga.HasValue, WeeksText(ga.Value), ""))
                End If
            Next
            If calc Is Nothing Then Return
            Dim cPar = ColumnIndex(calc, 0, "Paraméter", "PARAMETER"), cVal = ColumnIndex(calc, 1, "Érték", "ERTEK")
            For Each li As ListViewItem In calc.Items
                Dim parts = Cell(li, cPar).Split("/"c)
                Dim a, b As Double
                If parts.Length = 2 AndAlso values.TryGetValue(parts(0).Trim(), a) AndAlso values.TryGetValue(parts(1).Trim(), b) Then
                    SetCell(li, cVal, (a / b * 100).ToString("0.0", CultureInfo.CurrentCulture) & " %")
                Else
                    SetCell(li, cVal, "")
                End If
            Next
        End Sub

        ''' <summary>
        ''' The gestational age in weeks that a fetal measurement gives by Hadlock's formulas
        ''' (measurement in cm): CRL exp(1.684969 + 0.315646 L - 0.049306 L² + 0.004057 L³ -
        ''' 0.000120456 L⁴), BPD 9.54 + 1.482 L + 0.1676 L², AC 8.14 + 0.753 L + 0.0036 L²,
        ''' FL 10.35 + 2.46 L + 0.17 L². Nothing for other parameters.
        ''' </summary>
        ''' <param name="parameter">CRL, BPD, AC or FL.</param>
        ''' <param name="mm">The measurement in millimetres.</param>
        Friend Shared Function HadlockGA(parameter As String, mm As Double) As Double?
            Dim l = mm / 10
            Select Case parameter.Trim().ToUpperInvariant()
                Case "CRL" : Return Math.Exp(1.684969 + 0.315646 * l - 0.049306 * l ^ 2 + 0.004057 * l ^ 3 - 0.000120456 * l ^ 4)
                Case "BPD" : Return 9.54 + 1.482 * l + 0.1676 * l ^ 2
                Case "AC" : Return 8.14 + 0.753 * l + 0.0036 * l ^ 2
                Case "FL" : Return 10.35 + 2.46 * l + 0.17 * l ^ 2
            End Select
            Return Nothing
        End Function

        ''' <summary>Weeks as "ww hét d nap" (whole days, rounded).</summary>
        Private Shared Function WeeksText(weeks As Double) As String
            Dim days = CInt(Math.Round(weeks * 7))
            Return $"{days \ 7:00} hét {days Mod 7} nap"
        End Function

        Private Shared Function Cell(li As ListViewItem, i As Integer) As String
            Return If(i >= 0 AndAlso i < li.SubItems.Count, li.SubItems(i).Text, "")
        End Function

        Private Shared Sub SetCell(li As ListViewItem, i As Integer, value As String)
            If i < 0 Then Return
            While li.SubItems.Count <= i
                li.SubItems.Add("")
            End While
            li.SubItems(i).Text = value
        End Sub

        Private Shared Function ParseNumber(text As String, ByRef value As Double) As Boolean
            Dim s = If(text, "").Trim().Replace(",", ".")
            Return Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, value)
        End Function

        ''' <summary>
        ''' The length of the pregnancy on the day of the examination from the first day of the
        ''' last menstruation: (completed weeks, days); (0, 0) when the date is not a date or lies
        ''' after the examination.
        ''' </summary>
        ''' <param name="utmens">The first day of the last menstruation (yyyy.MM.dd).</param>
        ''' <param name="vizsgalat">The day of the examination.</param>
        Public Shared Function CalcTerhHetNap(utmens As String, vizsgalat As Date) As Tuple(Of Integer, Integer)
            Dim lmp As Date
            If Not TryParseDate(utmens, lmp) OrElse lmp.Date > vizsgalat.Date Then Return Tuple.Create(0, 0)
            Dim days = CInt((vizsgalat.Date - lmp.Date).TotalDays)
            Return Tuple.Create(days \ 7, days Mod 7)
        End Function

        ''' <summary>
        ''' The expected day of delivery (yyyy.MM.dd) from the length of the pregnancy on the day
        ''' of the examination: the pregnancy lasts 280 days (40 weeks).
        ''' </summary>
        ''' <param name="vizsgalat">The day of the examination.</param>
        ''' <param name="het">Completed weeks of pregnancy on that day.</param>
        ''' <param name="nap">Further days.</param>
        Public Function CalcSzulIdo(vizsgalat As Date, het As Integer, nap As Integer) As String
            Return vizsgalat.Date.AddDays(280 - (het * 7 + nap)).ToString("yyyy.MM.dd")
        End Function

        ''' <summary>
        ''' The expected day of delivery from a length of pregnancy written as text: the first
        ''' number is the weeks, a second one the days ("12 hét 3 nap", "12+3", "12"); "" when the
        ''' text holds no number.
        ''' </summary>
        ''' <param name="vizsgalat">The day of the examination (the length is meant for that day).</param>
        ''' <param name="terhesseg">The length of the pregnancy.</param>
        Public Function CalcSzulIdo(vizsgalat As Date, terhesseg As String) As String
            Dim nums = Regex.Matches(If(terhesseg, ""), "\d+")
            If nums.Count = 0 Then Return ""
            Return CalcSzulIdo(vizsgalat, CInt(nums(0).Value), If(nums.Count > 1, CInt(nums(1).Value), 0))
        End Function

#End Region

#Region "Cards, cases and numbers"

        ''' <summary>
        ''' The expiry of a master card (Törzskarton, TORZSKART_LEJAR, yyyy.MM.dd): a child's card
        ''' (the patient under 14 on the day it is filled in) runs until the 14th birthday, when
        ''' the adult card replaces it; an adult's card has no end ("" ). Nothing when either
        ''' date is not a date.
        ''' </summary>
        ''' <param name="kitoltve">The day the card is filled in (TORZSKART_KITOLT).</param>
        ''' <param name="szulIdo">The patient's date of birth.</param>
        Public Shared Function CalcTorzskartErv(kitoltve As String, szulIdo As String) As String
            Dim filled, born As Date
            If Not TryParseDate(kitoltve, filled) OrElse Not TryParseDate(szulIdo, born) Then Return Nothing
            Dim end14 = born.AddYears(14)
            Return If(filled.Date < end14, end14.ToString("yyyy.MM.dd"), "")
        End Function

        ''' <summary>
        ''' The day a case or sheet was opened: its Kartonok DateOpen, else the day its Data record
        ''' was made, else today.
        ''' </summary>
        ''' <param name="recID">The card's record ID (Kartonok RecordID).</param>
        Public Function GetCaseDate(recID As Long) As Date
            Dim d As Date
            If DBConn IsNot Nothing AndAlso recID > 0 Then
                If TryParseDate(AsString(DBConn.DBClient.RunParametricScalar("SELECT DateOpen FROM Kartonok WHERE RecordID=@ID", "@ID", recID)), d) Then Return d
                Dim c = DBConn.DBClient.RunParametricScalar("SELECT Created FROM Data WHERE ID=@ID", "@ID", recID)
                If TypeOf c Is Date Then Return CDate(c).Date
                If TryParseDate(AsString(c).Split(" "c)(0), d) Then Return d
            End If
            Return Today
        End Function

        ''' <summary>The day the case was closed (its Kartonok DateClose); Nothing while it is open.</summary>
        ''' <param name="recID">The card's record ID (Kartonok RecordID).</param>
        Public Function GetCaseCloseDate(recID As Long) As Date?
            If DBConn Is Nothing Then Return Nothing
            Dim d As Date
            If TryParseDate(AsString(DBConn.DBClient.RunParametricScalar("SELECT DateClose FROM Kartonok WHERE RecordID=@ID", "@ID", recID)), d) Then Return d
            Return Nothing
        End Function

        ''' <summary>
        ''' Gives a new panel its number before it is saved. REGISZTER: the next register number
        ''' (series REGISZTERSZAM, five digits) into REGISZTERSZAM. BETEGFORGNAPLO: the next log
        ''' number of the day (series yyyyMMdd: the volume number, MMdd, the workplace code and a
        ''' three-digit counter) into NAPLOSORSZAM, the time into _TIME, the day and time after the
        ''' window's title, and the button _BT2 hidden; ERENDELES the same; SZURNAPLO the number only
        ''' (of its SZURDAT); NOVERNAPLO all but the number. Other panels need no number. True on
        ''' success or when no number is needed; False (after a message) when none could be made.
        ''' </summary>
        ''' <param name="oPanel">The panel being saved.</param>
        Public Function GenerateSerieNums(oPanel As nedFormPanel) As Boolean
            Return GenerateSerieNums(oPanel, Now, Nothing, True)
        End Function

        ''' <summary>As <see cref="GenerateSerieNums(nedFormPanel)"/>; sorszam gets the number given ("" for none).</summary>
        Public Function GenerateSerieNums(oPanel As nedFormPanel, ByRef sorszam As String) As Boolean
            Return GenerateSerieNums(oPanel, Now, sorszam, True)
        End Function

        ''' <summary>
        ''' As <see cref="GenerateSerieNums(nedFormPanel)"/> for an entry recorded afterwards: the
        ''' log number and the time are those of <paramref name="idopont"/>.
        ''' </summary>
        ''' <param name="oPanel">The panel being saved.</param>
        ''' <param name="idopont">The day and time the entry belongs to.</param>
        ''' <param name="sorszam">Gets the number given; Nothing when none.</param>
        ''' <param name="uzenet">True to tell the user when no number could be made.</param>
        Public Function GenerateSerieNums(oPanel As nedFormPanel, idopont As Date, ByRef sorszam As String, uzenet As Boolean) As Boolean
            sorszam = Nothing
            If oPanel Is Nothing OrElse DBConn Is Nothing Then Return False
            Select Case oPanel.Name
                Case "REGISZTER"
                    Dim n = DBConn.GetNewSerieNum("REGISZTERSZAM")
                    If n <= 0 Then
                        If uzenet Then ShowWarrning("Regiszterszám generálási hiba", "A regiszterszám generálása nem sikerült. Az adatok elmentése nem folytatható!", oPanel.FindForm())
                        Return False
                    End If
                    sorszam = Right("00000" & n, 5)
                    SetChildText(oPanel, "REGISZTERSZAM", sorszam)
                Case "BETEGFORGNAPLO", "ERENDELES", "SZURNAPLO", "NOVERNAPLO"
                    sorszam = ""
                    If oPanel.Name <> "NOVERNAPLO" Then
                        Dim nap As Date
                        If oPanel.Name <> "SZURNAPLO" OrElse Not TryParseDate(oPanel.GetControlValue("SZURDAT"), nap) Then nap = idopont
                        Dim key = nap.ToString("yyyyMMdd")
                        Dim n = DBConn.GetNewSerieNum(key)
                        If n <= 0 Then
                            If uzenet Then ShowWarrning("Naplósorszám generálási hiba", "A naplósorszám generálása nem sikerült. Az adatok elmentése nem folytatható!", oPanel.FindForm())
                            Return False
                        End If
                        sorszam = NaploSorszam(key, n)
                        SetChildText(oPanel, "NAPLOSORSZAM", sorszam)
                    End If
                    If oPanel.Name = "SZURNAPLO" Then Return True
                    SetChildText(oPanel, "_TIME", idopont.ToString("HH:mm"))
                    Dim f = oPanel.FindForm()
                    If f IsNot Nothing Then f.Text &= " : " & idopont.ToString("yyyy.MM.dd HH:mm")
                    For Each b In oPanel.Controls.Find("_BT2", True)
                        b.Visible = False
                    Next
                Case Else
                    sorszam = ""
            End Select
            Return True
        End Function

        ''' <summary>
        ''' A log number: the volume number (AppConfig.VolNr when it is one character, else "0"),
        ''' the last four characters of the day's key (MMdd), the workplace code and the counter
        ''' in three digits.
        ''' </summary>
        Friend Function NaploSorszam(key As String, n As Integer) As String
            Dim vol = If(AppConfig.VolNr IsNot Nothing AndAlso AppConfig.VolNr.Length = 1, AppConfig.VolNr, "0")
            Return vol & Right(key, 4) & AppConfig.Workplacecode & Right("00" & n, 3)
        End Function

        ''' <summary>Sets the text of the panel's control of that name (searched among all its children).</summary>
        Private Shared Sub SetChildText(panel As Control, name As String, value As String)
            For Each c In panel.Controls.Find(name, True)
                c.Text = value
            Next
        End Sub

#End Region

#Region "Helpers"

        ''' <summary>A yyyyMMdd (or other readable) date as yyyy.MM.dd; the text unchanged when it is no date, "" for "".</summary>
        Private Shared Function DotDate(text As String) As String
            Dim d As Date
            If String.IsNullOrWhiteSpace(text) Then Return ""
            Return If(TryParseDate(text, d), d.ToString("yyyy.MM.dd"), text)
        End Function

        ''' <summary>A database date (DateTime or text) as yyyy.MM.dd; "" for none.</summary>
        Private Shared Function DayText(value As Object) As String
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy.MM.dd")
            Dim s = CStr(value).Trim()
            Dim d As Date
            If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse TryParseDate(s.Split(" "c)(0), d) Then Return d.ToString("yyyy.MM.dd")
            Return s
        End Function

#End Region

    End Class

End Namespace
