Imports System.Globalization
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The data conversion window of a version change: it turns the old list records of one
    ''' kind (Data rows) into the rows that the current code reads, and removes each old record
    ''' once its rows are written (in one transaction per record):
    ''' 1 'Oltasok' (list OLTASOK) → XMLSD 'OL' rows; 2 'Allergiak' (lists ALT_ALLERGIAK,
    ''' GYOGYSZ_ALLERGIAK) → XMLSD 'AL' rows (KEY the group "A"/"G", XML &lt;Record ALLERGEN
    ''' REAKCIO MEGJEGYZES/&gt;, as the card writes them); 3 'KronBetegs'/'KorBetegs' (KRON_/KOR_BETEGSEGEK) → DIAG 'K'/'A';
    ''' 4 'Alapstat' → XMLSD 'ST' rows (KEY the status time); 5 'Munkahely' → XMLSD 'MH' rows
    ''' (KEY the workplace's number); 6 'Gondozasok' (list Gondozasok) → DIAG 'G' (CMT
    ''' "type|start|end").
    ''' </summary>
    Partial Public Class DBConvert
        Inherits Form

        Private ReadOnly _Info As New Label With {.Dock = DockStyle.Top, .Height = 40, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _Bar As New ProgressBar With {.Dock = DockStyle.Top, .Height = 24}
        Private _Mode As Integer

        ''' <summary>The number of old records that could not be converted in the last run.</summary>
        Public ReadOnly Property Failed As Integer

        ''' <summary>A conversion window; the kind is given to <see cref="ShowDialog(Integer)"/>.</summary>
        Public Sub New()
            Text = "Adatbázis konvertálása"
            FormBorderStyle = FormBorderStyle.FixedDialog
            ControlBox = False
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(420, 76)
            Padding = New Padding(8)
            Controls.Add(_Bar)
            Controls.Add(_Info)
        End Sub

        ''' <summary>Tells the user once, before the first conversion, that the data are being converted for the new version.</summary>
        Public Shared Sub ShowVerzioValtWarrning()
            NucleusApplication.ShowWarrning("Verzióváltás", "Az új programverzió a régi formátumú adatokat átalakítja. " &
                "Az átalakítás több percig is eltarthat, ne kapcsolja ki a számítógépet és ne állítsa le a programot!", Nothing)
        End Sub

        ''' <summary>
        ''' Shows the window and converts the old records of the kind <paramref name="mode"/>
        ''' (1 vaccinations, 2 allergies, 3 diseases, 4 basic status, 5 workplace, 6 cares).
        ''' OK when every record was converted, Abort when some were left.
        ''' </summary>
        Public Overloads Function ShowDialog(mode As Integer) As DialogResult
            _Mode = mode
            Return ShowDialog()
        End Function

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            Refresh()
            Convert(_Mode)
            DialogResult = If(Failed = 0, DialogResult.OK, DialogResult.Abort)
        End Sub

        ''' <summary>The old record types and the caption of the kind.</summary>
        Private Shared Function Kind(mode As Integer, ByRef caption As String) As String()
            Select Case mode
                Case 1 : caption = "Oltások" : Return {"Oltasok"}
                Case 2 : caption = "Allergiák" : Return {"Allergiak"}
                Case 3 : caption = "Krónikus és korábbi betegségek" : Return {"KronBetegs", "KorBetegs"}
                Case 4 : caption = "Alapstátuszok" : Return {"Alapstat"}
                Case 5 : caption = "Munkahelyek" : Return {"Munkahely"}
                Case 6 : caption = "Gondozások" : Return {"Gondozasok"}
            End Select
            caption = ""
            Return New String() {}
        End Function

        ''' <summary>Converts every old record of the kind; returns the number converted.</summary>
        Public Function Convert(mode As Integer) As Integer
            _Failed = 0
            Dim caption = ""
            Dim types = Kind(mode, caption)
            Dim db = NucleusApplication.NucleusApp.DBConn
            If types.Length = 0 OrElse db Is Nothing Then Return 0
            Dim c = db.DBClient
            Dim rows = c.RunSqlToTable("SELECT ID, RecordType, Root, XML, LargeXml, RecordKey, Created FROM Data WHERE RecordType IN ('" & String.Join("','", types) & "') ORDER BY ID")
            If rows Is Nothing Then Return 0
            _Bar.Value = 0
            _Bar.Maximum = rows.Rows.Count
            Dim done = 0
            For Each r As DataRow In rows.Rows
                _Info.Text = $"{caption} átalakítása: {_Bar.Value + 1} / {rows.Rows.Count}"
                Application.DoEvents()
                db.BeginTransaction()
                If TryConvert(mode, r) AndAlso c.RunParametricSql("DELETE FROM Data WHERE ID=@ID", "@ID", r("ID")) Then
                    db.CommitTransaction()
                    done += 1
                Else
                    db.RollbackTransaction()
                    _Failed += 1
                    NucleusApplication.NucleusApp.AddLogEntry(2, $"DBConvert: a(z) {r("ID")} azonosítójú {r("RecordType")} rekord nem alakítható át ({c.LastError}).")
                End If
                _Bar.Value += 1
            Next
            If _Failed > 0 Then NucleusApplication.ShowError("Adatbázis konvertálása", $"{caption}: {_Failed} régi rekordot nem sikerült átalakítani.", Me)
            Return done
        End Function

        Private Shared Function Str(v As Object) As String
            Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
        End Function

        Private Shared Function Cut(s As String, n As Integer) As String
            Return If(s.Length > n, s.Substring(0, n), s)
        End Function

        ''' <summary>A "yyyy.MM.dd[ HH:mm]" text as a date; <paramref name="fallback"/> when it is none.</summary>
        Private Shared Function ToDate(s As String, fallback As Object) As Date
            Dim d As Date
            If Date.TryParse(s.Trim().TrimEnd("."c), CultureInfo.GetCultureInfo("hu-HU"), DateTimeStyles.None, d) Then Return d
            Return If(TypeOf fallback Is Date, CDate(fallback), Date.Now)
        End Function

        ''' <summary>ConvertRecord; False also when the old record's XML is broken.</summary>
        Private Function TryConvert(mode As Integer, r As DataRow) As Boolean
            Try
                Return ConvertRecord(mode, r)
            Catch ex As Exception
                NucleusApplication.NucleusApp.AddLogEntry(2, "DBConvert: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>Writes the new rows of one old record (a Data row); True when all were written.</summary>
        Private Function ConvertRecord(mode As Integer, r As DataRow) As Boolean
            Dim c = NucleusApplication.NucleusApp.DBConn.DBClient
            Dim xml = Str(r("XML"))
            If xml = "" Then xml = Str(r("LargeXml"))
            If xml.Trim() = "" Then Return True ' an empty record carries nothing over
            Dim dataRoot = CLng(r("Root"))
            ' A record under a card (sheet) belongs to the card's patient; the card is its reference.
            Dim v = c.RunParametricScalar("SELECT Root FROM Kartonok WHERE RecordID=@R", "@R", dataRoot)
            Dim root = If(v Is Nothing OrElse IsDBNull(v), dataRoot, CLng(v))
            Dim sheet = If(root <> dataRoot, dataRoot, 0L)
            Dim ok = True
            Select Case mode
                Case 1
                    ' REF: the sheet, or for the patient's own list the master card (the patient window's key).
                    Dim ref = sheet
                    If ref = 0 Then
                        Dim k = c.RunParametricScalar("SELECT TOP(1) RecordID FROM Kartonok WHERE Root=@R AND (Type LIKE 'Törzs%' OR Type='AmbulansBetegKarton') ORDER BY ID", "@R", root)
                        ref = If(k Is Nothing OrElse IsDBNull(k), 0L, CLng(k))
                    End If
                    For Each it As DataRow In XmlFunctions.GetXMLAllListItems(xml, "OLTASOK").Rows
                        Dim nev = Item(it, "Oltóanyag")
                        Dim datum = Item(it, "DATUM")
                        If nev = "" AndAlso datum = "" Then Continue For
                        Dim rec As New XElement("Record", New XAttribute("DATUM", datum), New XAttribute("Oltóanyag", nev),
                                                New XAttribute("OLT_A_SZ", Item(it, "OLT_A_SZ")), New XAttribute("Megjegyzés", Item(it, "Megjegyzés")))
                        Dim rcr = ToDate(datum, r("Created"))
                        ok = ok AndAlso AddXmlsd(root, "OL", ref, nev, rec, rcr)
                    Next
                Case 2
                    For Each lst In {New String() {"ALT_ALLERGIAK", "Ált_Allergiák", "A"}, New String() {"GYOGYSZ_ALLERGIAK", "Gyógyszerallergiák", "G"}}
                        For Each it As DataRow In XmlFunctions.GetXMLAllListItems(xml, lst(0)).Rows
                            Dim allergen = Item(it, lst(1))
                            If allergen = "" Then Continue For
                            Dim rec As New XElement("Record", New XAttribute("ALLERGEN", allergen),
                                                    New XAttribute("REAKCIO", ""), New XAttribute("MEGJEGYZES", ""))
                            ok = ok AndAlso AddXmlsd(root, "AL", 0, lst(2), rec, ToDate("", r("Created")))
                        Next
                    Next
                Case 3, 6
                    Dim listName = If(mode = 6, "Gondozasok", If(Str(r("RecordType")) = "KronBetegs", "KRON_BETEGSEGEK", "KOR_BETEGSEGEK"))
                    Dim items = XmlFunctions.GetXMLAllListItems(xml, listName)
                    If mode = 6 AndAlso items.Rows.Count = 0 Then items = XmlFunctions.GetXMLAllListItems(xml, "Gondozások")
                    For Each it As DataRow In items.Rows
                        Dim d As Diag
                        If mode = 6 Then
                            d = New Diag("G", Item(it, "BNO")) With {.BNONev = Item(it, "BNO_NEV"), .Felfedezve = Cut(Item(it, "KEZD"), 10),
                                .Megjegyzes = Cut($"{Item(it, "GOND_TIPUS")}|{Item(it, "KEZD")}|{Item(it, "VEGE")}", 200)}
                            If Item(it, "GOND_TIPUS") = "" AndAlso d.BNO = "" Then Continue For
                        Else
                            d = New Diag(If(listName = "KRON_BETEGSEGEK", "K", "A"), Item(it, "BNO")) With {.BNONev = Item(it, "BNO_NEV"),
                                .Felfedezve = Cut(Item(it, "Felfedezve"), 10), .Megjegyzes = Cut(Item(it, "Lefolyása"), 200)}
                            If d.BNO = "" AndAlso d.BNONev = "" Then Continue For
                        End If
                        ok = ok AndAlso d.Save(root, sheet)
                    Next
                Case 4
                    Dim ido = XmlFunctions.GetXMLAttribute(xml, "ALAPSTATUS_IDO")
                    If ido = "" Then ido = Str(r("RecordKey"))
                    ok = AddXmlsd(root, "ST", sheet, ido, XElement.Parse(xml), ToDate(ido, r("Created")))
                Case 5
                    Dim n = c.RunParametricScalar("SELECT COUNT(1) FROM XMLSD WHERE PID=@P AND XTY='MH'", "@P", root)
                    Dim key = (If(n Is Nothing OrElse IsDBNull(n), 0, CInt(n)) + 1).ToString()
                    ok = AddXmlsd(root, "MH", 0, key, XElement.Parse(xml), ToDate("", r("Created")))
            End Select
            Return ok
        End Function

        ''' <summary>The value of an item column; "" when the list has no such column.</summary>
        Private Shared Function Item(row As DataRow, name As String) As String
            Return If(row.Table.Columns.Contains(name), Str(row(name)).Trim(), "")
        End Function

        ''' <summary>Inserts an XMLSD row of the patient; True when written.</summary>
        Private Shared Function AddXmlsd(pid As Long, xty As String, ref As Long, key As String, rec As XElement, rcr As Date) As Boolean
            Return NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlCmdID("INSERT INTO XMLSD (PID, XTY, [REF], [KEY], [XML], RCR, RCH) VALUES (@PID, @XTY, @REF, @KEY, @XML, @RCR, @RCH)",
                "@PID", pid, "@XTY", xty, "@REF", ref, "@KEY", Cut(If(key, ""), 50), "@XML", rec.ToString(SaveOptions.DisableFormatting), "@RCR", rcr, "@RCH", Date.Now) > 0
        End Function

    End Class

End Namespace
