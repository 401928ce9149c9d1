Imports System.Globalization
Imports System.IO
Imports System.Text
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' CO "Excel import": new employees of the chosen employer from a spreadsheet saved as text
    ''' (CSV: ';', ',' or tab separated, whichever the first line holds most; UTF-8 with BOM,
    ''' otherwise Windows-1250 as Excel writes it). The first line names the columns by the fields
    ''' of the records: TAJSZAM, CSALADI_NEV, KERESZTNEV, SZULKORI_NEV, SZUL_HELY, SZUL_IDO,
    ''' ANYJA_NEVE, NEM ("1"/"F…" male, "2"/"N…" female), ALLAMPOLGARSAG (SzemAdatok); IR_SZAM,
    ''' HELYSEG, CIMSOR1, CIMSOR2 (the permanent address, 'Lakcim'); MUNKAHELY, DIVIZIO
    ''' ('DolgMunkh', with MUNKALTATO the employer's name); BEOSZTAS ('Beosztas'). Other columns
    ''' are ignored. Each row becomes an employee as the new-employee form stores one: the
    ''' 'Regiszter' root (STATUSZ "Aktív dolgozó"), the master card ('Torzskart' with its Kartonok
    ''' row 'Törzskarton_FI'/'_NO', ExtraID the employer), the records above and the TAJ row,
    ''' written through the master card import (NucleusApplication.ImportTKFromFile); the card is
    ''' then tied to the TAJ (Person.AddTAJ). A row without a valid TAJ or name, or of a person
    ''' already here (TKAtvetel.FindPatient), is skipped with a log line.
    ''' </summary>
    Public Class TorzsImport
        Inherits Form

        Private Shared ReadOnly SzemMezok As String() = {"TAJSZAM", "CSALADI_NEV", "KERESZTNEV", "SZULKORI_NEV", "SZUL_HELY", "SZUL_IDO", "ANYJA_NEVE", "NEM", "ALLAMPOLGARSAG"}
        Private Shared ReadOnly CimMezok As String() = {"IR_SZAM", "HELYSEG", "CIMSOR1", "CIMSOR2"}
        Private Shared ReadOnly MunkahelyMezok As String() = {"MUNKAHELY", "DIVIZIO"}

        Private ReadOnly _Munkaltato As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
        Private ReadOnly _Log As TextBox

        ''' <summary>The import window; the employers offered are the active ones.</summary>
        Public Sub New()
            Dim open As New Button With {.Text = "Fájl kiválasztása és importálás...", .AutoSize = True}
            AddHandler open.Click, AddressOf Import
            _Log = LogLayout(Me, "Dolgozók importálása táblázatból", New Label With {.Text = "Munkáltató:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, _Munkaltato, open)
            _Munkaltato.DisplayMember = "Value"
            Dim rows = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable("SELECT D.ID, D.RecordKey FROM Data D INNER JOIN Kartonok K ON D.ID=K.RecordID AND K.Type='Munkáltató' WHERE K.Status=0 ORDER BY D.RecordKey")
            If rows IsNot Nothing Then
                For Each r As DataRow In rows.Rows
                    _Munkaltato.Items.Add(New KeyValuePair(Of Long, String)(Convert.ToInt64(r(0)), If(IsDBNull(r(1)), "", CStr(r(1)))))
                Next
            End If
            If _Munkaltato.Items.Count > 0 Then
                _Munkaltato.SelectedIndex = 0
            Else
                open.Enabled = False
                AddLog(_Log, "Az adatbázisban még nincs munkáltató rögzítve! Importálás előtt egy munkáltatót is fel kell vinnie.")
            End If
        End Sub

        Private Sub Import(sender As Object, e As EventArgs)
            Dim file As String
            Using dlg As New OpenFileDialog With {.Title = "A dolgozók táblázata", .Filter = "Szövegfájl (*.csv;*.txt)|*.csv;*.txt|Minden fájl (*.*)|*.*"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                file = dlg.FileName
            End Using
            Dim lines As New List(Of String)
            Using r As New StreamReader(file, Encoding.GetEncoding(1250), True)
                While Not r.EndOfStream
                    Dim l = r.ReadLine()
                    If l.Trim() <> "" Then lines.Add(l)
                End While
            End Using
            If lines.Count < 2 Then
                AddLog(_Log, "A fájlban nincs adat.")
                Return
            End If
            Dim sep = {";"c, ","c, ControlChars.Tab}.OrderByDescending(Function(c) lines(0).Count(Function(ch) ch = c)).First()
            Dim fej = SplitLine(lines(0), sep).Select(Function(h) h.Trim().ToUpperInvariant()).ToList()
            Dim ceg = CType(_Munkaltato.SelectedItem, KeyValuePair(Of Long, String))
            Cursor = Cursors.WaitCursor
            Dim n = 0
            For i = 1 To lines.Count - 1
                Dim vals = SplitLine(lines(i), sep)
                Dim v = Function(name As String) As String
                            Dim idx = fej.IndexOf(name)
                            Return If(idx >= 0 AndAlso idx < vals.Length, vals(idx).Trim(), "")
                        End Function
                Dim msg = AddEmployee(v, ceg)
                If msg Is Nothing Then n += 1 Else AddLog(_Log, $"{i + 1}. sor: {msg}")
            Next
            Cursor = Cursors.Default
            AddLog(_Log, $"Kész. Felvett dolgozók: {n} / {lines.Count - 1}.")
        End Sub

        ''' <summary>Adds the employee of one row; Nothing when done, else why not.</summary>
        Private Function AddEmployee(v As Func(Of String, String), ceg As KeyValuePair(Of Long, String)) As String
            Dim taj = Base.TAJ.ToTaj9(v("TAJSZAM").Replace("-", " "))
            If taj Is Nothing OrElse Not Base.TAJ.CheckDigitOK(taj) Then Return $"hibás TAJ szám ({v("TAJSZAM")}), kihagyva."
            If v("CSALADI_NEV") = "" OrElse v("KERESZTNEV") = "" Then Return "hiányzó név, kihagyva."
            Dim szul As Date
            Dim szulIdo = If(Date.TryParse(v("SZUL_IDO").TrimEnd("."c), New CultureInfo("hu-HU"), DateTimeStyles.None, szul), szul.ToString("yyyy.MM.dd"), "")
            Dim nem = v("NEM").ToUpperInvariant()
            nem = If(nem.StartsWith("1") OrElse nem.StartsWith("F"), "1 - Férfi", If(nem.StartsWith("2") OrElse nem.StartsWith("N"), "2 - Nő", ""))
            Dim nev = $"{v("CSALADI_NEV")} {v("KERESZTNEV")}"
            If FindPatient(NucleusApplication.NucleusApp.DBConn.DBClient, New Person With {.TAJ = taj, .CsaladiNev = v("CSALADI_NEV"), .KeresztNev = v("KERESZTNEV"), .SzulIdo = szulIdo}) > 0 Then
                Return $"{nev} már szerepel az adatbázisban, kihagyva."
            End If

            Dim today = Date.Today.ToString("yyyy.MM.dd")
            Dim reg = NucleusApplication.NucleusApp.NewRegiszter().ToString("00000")
            Dim erv = If(NucleusApplication.CalcTorzskartErv(today, szulIdo), "")
            Dim szem = Rec(SzemMezok, v)
            szem.SetAttributeValue("TAJSZAM", Base.TAJ.ToTaj11(taj))
            szem.SetAttributeValue("SZUL_IDO", szulIdo)
            szem.SetAttributeValue("NEM", nem)
            Dim mh = Rec(MunkahelyMezok, v)
            mh.SetAttributeValue("MUNKALTATO", ceg.Value)
            Dim doc As New XElement("TKExport", New XAttribute("Version", 1), New XAttribute("PID", 1),
                Data(1, "Regiszter", reg, 0, 0, New XElement("Record", New XAttribute("REGISZTERSZAM", reg), New XAttribute("STATUSZ", "Aktív dolgozó"), New XAttribute("BEJELENT_IDO", today))),
                Data(2, "Torzskart", erv, 1, 1, New XElement("Record", New XAttribute("TORZSKART_KITOLT", today), New XAttribute("TORZSKART_LEJAR", erv))),
                Data(3, "SzemAdatok", $"{nev} ({szulIdo})", 1, 1, szem),
                Data(5, "DolgMunkh", "", 1, 1, mh),
                Data(6, "Beosztas", v("BEOSZTAS"), 1, 1, Rec({"BEOSZTAS"}, v)),
                New XElement("Kartonok", New XAttribute("RecordID", 2), New XAttribute("Root", 1), New XAttribute("Type", If(nem.StartsWith("1"), "Törzskarton_FI", "Törzskarton_NO")),
                             New XAttribute("Status", 0), New XAttribute("DateOpen", Date.Today.ToString("yyyyMMdd")), New XAttribute("ExtraID", ceg.Key),
                             New XAttribute("Prx", NucleusApplication.NucleusApp.LoggedInUser.Praxis)),
                New XElement("TAJ", New XAttribute("Root", 1), New XAttribute("TAJ", Base.TAJ.ToTaj11(taj))))
            If CimMezok.Any(Function(m) v(m) <> "") Then doc.Add(Data(4, "Lakcim", "Állandó lakcím", 1, 1, Rec(CimMezok, v)))
            Dim root = ImportRoot(doc)
            If root <= 0 Then Return $"{nev} felvétele nem sikerült."
            Person.AddTAJ(root, Base.TAJ.ToTaj11(taj), True)
            Return Nothing
        End Function

        ''' <summary>A Record element with the given fields of the row.</summary>
        Private Shared Function Rec(mezok As IEnumerable(Of String), v As Func(Of String, String)) As XElement
            Return New XElement("Record", mezok.Select(Function(m) New XAttribute(m, v(m))))
        End Function

        ''' <summary>A Data row of the export.</summary>
        Private Shared Function Data(id As Integer, recordType As String, key As String, root As Integer, parent As Integer, xml As XElement) As XElement
            Return New XElement("Data", New XAttribute("ID", id), New XAttribute("RecordType", recordType), New XAttribute("Version", 1), New XAttribute("RecordKey", If(key, "")),
                                New XAttribute("Root", root), New XAttribute("Parent", parent), New XAttribute("XML", xml.ToString(SaveOptions.DisableFormatting)),
                                New XAttribute("Created", Date.Now.ToString("s", CultureInfo.InvariantCulture)))
        End Function

        ''' <summary>The fields of a CSV line; a field in double quotes may hold the separator and doubled quotes.</summary>
        Private Shared Function SplitLine(line As String, sep As Char) As String()
            Dim fields As New List(Of String)
            Dim sb As New StringBuilder
            Dim quoted = False
            For i = 0 To line.Length - 1
                Dim ch = line(i)
                If ch = """"c Then
                    If quoted AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        sb.Append(ch)
                        i += 1
                    Else
                        quoted = Not quoted
                    End If
                ElseIf ch = sep AndAlso Not quoted Then
                    fields.Add(sb.ToString())
                    sb.Clear()
                Else
                    sb.Append(ch)
                End If
            Next
            fields.Add(sb.ToString())
            Return fields.ToArray()
        End Function

    End Class

End Namespace
