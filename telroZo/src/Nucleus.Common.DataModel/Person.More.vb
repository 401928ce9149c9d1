Imports System.Globalization
Imports System.Text
Imports System.Net
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' Contacts, medication lists, the EU card, indicator flags, TAJ change and card merging.
    ''' Contacts are the 'Elerhet' record under the root (TELEFON, EMAIL); the EU card is the
    ''' 'EUCard' record (KARTYA_LEJARAT "dd.MM.yyyy").
    ''' </summary>
    Partial Public Class Person

        ' The personal record types that stay with the card they belong to when two cards are merged.
        Private Shared ReadOnly SajatRekordok As String() = {"Regiszter", "SzemAdatok", "Lakcim", "Elerhet", "Munkahely", "KozgyogyEl", "EUCard", "HaziOrvos"}

        Private _elerhet As String

        ''' <summary>The XML of the person's contact record, read once.</summary>
        Private ReadOnly Property ElerhetXml As String
            Get
                If _elerhet Is Nothing Then _elerhet = If(If(OldID > 0, NucleusApplication.NucleusApp.DBConn?.GetDataXML(OldID, "Elerhet"), Nothing), "")
                Return _elerhet
            End Get
        End Property

        ''' <summary>Phone number of the contact record; "" when none.</summary>
        Public ReadOnly Property Telefon As String
            Get
                Return GetXMLAttribute(ElerhetXml, "TELEFON")
            End Get
        End Property

        ''' <summary>E-mail address of the contact record; "" when none.</summary>
        Public ReadOnly Property Email As String
            Get
                Return GetXMLAttribute(ElerhetXml, "EMAIL")
            End Get
        End Property

        ''' <summary>
        ''' The person's card for a tooltip: name, birth, TAJ, address, phone and e-mail, one per
        ''' line (lines with no data are left out).
        ''' </summary>
        Public Function ContactsCard() As String
            Dim sorok As New List(Of String) From {Nev}
            If SzulIdo <> "" Then sorok.Add($"Szül.: {SzulIdo}{If(SzulHely <> "", ", " & SzulHely, "")}")
            If TAJ <> "" Then sorok.Add($"TAJ: {Base.TAJ.ToTaj11(TAJ)}")
            If Lakcim <> "" Then sorok.Add(Lakcim.Replace(vbCrLf, ", "))
            If Telefon <> "" Then sorok.Add($"Tel.: {Telefon}")
            If Email <> "" Then sorok.Add($"E-mail: {Email}")
            Return String.Join(vbCrLf, sorok)
        End Function

        ''' <summary>True when the person's EU card (KARTYA_LEJARAT, "dd.MM.yyyy") expired before today.</summary>
        Public ReadOnly Property EBiztExpired As Boolean
            Get
                If OldID <= 0 Then Return False
                Dim lejarat = GetXMLAttribute(NucleusApplication.NucleusApp.DBConn?.GetDataXML(OldID, "EUCard"), "KARTYA_LEJARAT")
                Dim d As Date
                Return Date.TryParseExact(lejarat, {"dd.MM.yyyy", "yyyy.MM.dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso d < Date.Today
            End Get
        End Property

        ''' <summary>The e-mail address of the person under the root; Nothing when none is recorded.</summary>
        Public Shared Function GeteMail(root As Long) As String
            Dim m = GetXMLAttribute(NucleusApplication.NucleusApp.DBConn?.GetDataXML(root, "Elerhet"), "EMAIL").Trim()
            Return If(m = "", Nothing, m)
        End Function

        ''' <summary>
        ''' The person's own password for the documents sent to them, made from data only they
        ''' know: kind 0 the date of birth (yyyyMMdd), any other kind the TAJ number's nine
        ''' digits. Nothing when that data is missing.
        ''' </summary>
        Public Shared Function CreatePersPwd(root As Long, kind As Integer) As String
            If kind = 0 Then
                Dim d = ParseDate(GetDOB(root))
                Return If(d.HasValue, d.Value.ToString("yyyyMMdd"), Nothing)
            End If
            Dim t = GetTAJ(root).Replace(" ", "")
            Return If(t = "", Nothing, t)
        End Function

        ''' <summary>
        ''' The indicator flags of the person with that TAJ number (TAJ.Indikacio: two bits per
        ''' indicator); 0 when there are none.
        ''' </summary>
        Public Shared Function GetFlags(taj As String) As Long
            Dim digits = If(taj, "").Replace(" ", "")
            If digits = "" Then Return 0
            Dim v = Client?.RunParametricScalar("SELECT MAX(Indikacio) FROM TAJ WHERE REPLACE(TAJ,' ','')=@TAJ", "@TAJ", digits)
            Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
        End Function

        ''' <summary>
        ''' The identifier number of an AZON_SZ field: the number without the issuer note that
        ''' AzonSzamExt writes after it in brackets ("AB123456 (HUN)"); <paramref name="ures"/>
        ''' when the field is empty.
        ''' </summary>
        Public Shared Function AzonSzam(azonSz As Object, ures As String) As String
            Dim s = If(azonSz Is Nothing OrElse IsDBNull(azonSz), "", CStr(azonSz)).Trim()
            Dim i = s.IndexOf("("c)
            If i >= 0 Then s = s.Substring(0, i).Trim()
            Return If(s = "", ures, s)
        End Function

#Region "Medication lists"

        ''' <summary>
        ''' The permanent prescriptions (Receptek type 'A', Status 0, no ToID) whose record key
        ''' (the drug's TTT code) starts with <paramref name="prefix"/>: record key, XML and ID.
        ''' </summary>
        Private Shared Function AllandoReceptek(root As Long, prefix As String) As DataTable
            Return Client?.RunSqlToTable("SELECT D.RecordKey, D.XML, D.ID FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE R.Root=@Root AND R.Type='A' AND R.Status=0 AND R.ToID IS NULL AND D.RecordKey LIKE @Prefix ORDER BY R.ID",
                                         "@Root", root, "@Prefix", prefix & "%")
        End Function

        ''' <summary>
        ''' The permanent drugs of the person (keys starting with "2") for certificates. Columns:
        ''' GYNEV (name), GYFORMA (pack, from GYOGYSZ), ATCNEV (active substance, from ATC),
        ''' ADAG (dosage, DOZIS), DDD (dose quantity, GYOGYSZ.ADAG_MENNY), then TTT, JOGCIM,
        ''' MENNYISEG (quantity), KISZERELES, MEGJEGYZES and ID (the prescription's record), the
        ''' columns the combined GP certificate puts the aids' rows into. Nothing when there is none.
        ''' </summary>
        Public Shared Function AllGyogyszerList(root As Long) As DataTable
            Dim recs = AllandoReceptek(root, "2")
            If recs Is Nothing OrElse recs.Rows.Count = 0 Then Return Nothing
            Dim dt As New DataTable("GYOGYSZEREK")
            For Each c In {"GYNEV", "GYFORMA", "ATCNEV", "ADAG", "DDD", "TTT", "JOGCIM", "MENNYISEG", "KISZERELES", "MEGJEGYZES", "ID"}
                dt.Columns.Add(c, GetType(String))
            Next
            For Each r As DataRow In recs.Rows
                Dim x = Text(r(1)), ttt = Text(r(0))
                Dim gy = Client.RunSqlToRow("SELECT TOP(1) G.OEP_KSZ, A.ATCNEV, G.ADAG_MENNY FROM GYOGYSZ G LEFT JOIN ATC A ON A.ATCKOD=G.OEP_ATC WHERE G.OEP_TTT=@TTT", "@TTT", ttt)
                Dim nev = GetXMLAttribute(x, "GYOGYSZER_NEV")
                If nev = "" Then nev = GetXMLAttribute(x, "MAGISZT_NEV")
                Dim col = Function(i As Integer) If(gy Is Nothing, "", If(Text(gy(i)), ""))
                dt.Rows.Add(nev, col(0), col(1), GetXMLAttribute(x, "DOZIS"), col(2), ttt, GetXMLAttribute(x, "JOGCIM"), GetXMLAttribute(x, "MENNYISEG"),
                            GetXMLAttribute(x, "KISZERELES"), GetXMLAttribute(x, "MEGJEGYZES"), Text(r(2)))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The permanent medical aids of the person (keys starting with "4"). Columns: SNEV (name),
        ''' ISO (the aid's ISO code, from PUPHAX_TERMEK when that table exists), ADAG (usage, DOZIS), MENNYISEG, MEGJEGYZES.
        ''' Nothing when there is none.
        ''' </summary>
        Public Shared Function AllSegedeszkList(root As Long) As DataTable
            Dim recs = AllandoReceptek(root, "4")
            If recs Is Nothing OrElse recs.Rows.Count = 0 Then Return Nothing
            Dim puphax = NucleusApplication.NucleusApp.DBConn.IsTableExists("PUPHAX_TERMEK")
            Dim dt As New DataTable("SEGEDESZKOZOK")
            For Each c In {"SNEV", "ISO", "ADAG", "MENNYISEG", "MEGJEGYZES"}
                dt.Columns.Add(c, GetType(String))
            Next
            For Each r As DataRow In recs.Rows
                Dim x = Text(r(1))
                Dim iso = If(puphax, Text(Client.RunParametricScalar("SELECT TOP(1) ISO FROM PUPHAX_TERMEK WHERE TTT=@TTT ORDER BY ERV_KEZD DESC", "@TTT", Text(r(0)))), Nothing)
                dt.Rows.Add(GetXMLAttribute(x, "GYOGYSZER_NEV"), If(iso, ""), GetXMLAttribute(x, "DOZIS"), GetXMLAttribute(x, "MENNYISEG"), GetXMLAttribute(x, "MEGJEGYZES"))
            Next
            Return dt
        End Function

        ''' <summary>
        ''' The anamnesis page of the person for the sheet's browser panel: chronic diseases,
        ''' allergies, permanent medication and vaccinations, each as a list ("nincs adat" when empty).
        ''' </summary>
        Public Shared Function CreateAnamnHTML(root As Long) As String
            Dim h As New StringBuilder("<html><head><meta charset=""utf-8""/></head><body style=""font-family:Segoe UI,Arial;font-size:9pt"">")
            Dim blokk = Sub(cim As String, elemek As IEnumerable(Of String))
                            h.Append("<h4>").Append(WebUtility.HtmlEncode(cim)).Append("</h4>")
                            Dim l = elemek.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()
                            If l.Count = 0 Then
                                h.Append("<p><i>nincs adat</i></p>")
                            Else
                                h.Append("<ul>")
                                For Each s In l
                                    h.Append("<li>").Append(WebUtility.HtmlEncode(s.Trim())).Append("</li>")
                                Next
                                h.Append("</ul>")
                            End If
                        End Sub
            blokk("Krónikus betegségek", GetKronbetegsList(root, 2))
            blokk("Allergiák", GetAllergiakList(root))
            blokk("Állandó gyógyszerek", NucleusApplication.CreateAllGyogyszerList(root, True).Rows.Cast(Of DataRow)().Select(Function(r) $"{r("Gyógyszer")} {r("Adagolás")}"))
            Dim oltasok = NucleusApplication.CreateOltasokList(root)
            blokk("Oltások", oltasok.Rows.Cast(Of DataRow)().Select(Function(r) String.Join(" ", r.ItemArray.Skip(1).Select(Function(o) CStr(o)).Where(Function(s) s <> ""))))
            h.Append("</body></html>")
            Return h.ToString()
        End Function

#End Region

#Region "TAJ change and merging"

        ''' <summary>
        ''' Changes the TAJ number of a saved card on the user's request: asks for the new number,
        ''' checks it, relinks the card (UpdateTAJ, sharing the person with the cards that already
        ''' have the number), writes it in the personal record and into the field.
        ''' </summary>
        ''' <param name="frm">The card's window (its ExtraID is the root).</param>
        ''' <param name="target">The TAJSZAM field.</param>
        ''' <param name="callback">The window's event handler (unused by the dialog).</param>
        Public Shared Sub TAJChange(frm As nedForm, target As Control, callback As EventHandler)
            Const Cim = "TAJ szám módosítása"
            Dim root = If(frm Is Nothing, 0L, frm.ExtraID)
            If root <= 0 OrElse target Is Nothing Then Return
            Dim uj As String
            Using dlg As New TextBoxDlg
                uj = dlg.ShowDialog(Cim, "Az új TAJ szám:", "000 000 000", target.Text)
            End Using
            If String.IsNullOrWhiteSpace(uj) Then Return
            Dim taj9 = Base.TAJ.ToTaj9(uj)
            If taj9 Is Nothing Then Return
            Dim taj11 = Base.TAJ.ToTaj11(taj9)
            If taj11 = target.Text OrElse Not TAJCheckCDV(taj11, True) Then Return
            Dim masik = Client.RunParametricScalar("SELECT Root FROM TAJ WHERE REPLACE(TAJ,' ','')=@TAJ AND Root<>@Root", "@TAJ", taj11.Replace(" ", ""), "@Root", root)
            Dim letezik = masik IsNot Nothing AndAlso Not IsDBNull(masik)
            If letezik AndAlso Not NucleusApplication.ShowYesNoQuestion(Cim, $"A {taj11} TAJ szám már egy másik kartonhoz tartozik. A kartont ahhoz a személyhez kapcsolja?", frm) Then Return
            If Not UpdateTAJ(root, taj11, letezik) Then
                NucleusApplication.ShowError(Cim, "A TAJ szám módosítása nem sikerült!", frm)
                Return
            End If
            Dim x = NucleusApplication.NucleusApp.DBConn.GetDataXML(root, "SzemAdatok")
            If Not String.IsNullOrEmpty(x) Then
                Dim doc = XDocument.Parse(x)
                doc.Root.SetAttributeValue("TAJSZAM", taj11)
                Data.Update(root, "SzemAdatok", doc.ToString(SaveOptions.DisableFormatting))
            End If
            target.Text = taj11
            NucleusApplication.NucleusApp.AddLogEntry(0, $"TAJ szám módosítva ({root}): {taj11}")
        End Sub

        ''' <summary>
        ''' Merges the card <paramref name="fromID"/> into <paramref name="toID"/>: every record,
        ''' sheet, document, prescription and structured row of the first moves to the second
        ''' (its personal records stay), its TAJ numbers are linked to the second and its master
        ''' card is closed. Runs in one transaction.
        ''' </summary>
        Public Shared Function Merge(fromID As Long, toID As Long) As Boolean
            Const Cim = "Törzskartonok összevonása"
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing OrElse fromID <= 0 OrElse toID <= 0 OrElse fromID = toID Then Return False
            Dim c = db.DBClient
            Dim sajat = String.Join(",", SajatRekordok.Select(Function(s) $"'{s}'"))
            Dim lepesek As New List(Of String) From {
                $"UPDATE Data SET Root=@To WHERE Root=@From AND ID<>@From AND RecordType NOT IN ({sajat})",
                "UPDATE Kartonok SET Root=@To WHERE Root=@From AND NOT (Type LIKE 'Törzs%' OR Type='AmbulansBetegKarton')",
                "UPDATE Kartonok SET DateClose=@Today WHERE Root=@From AND DateClose IS NULL",
                "DELETE FROM TAJ WHERE Root=@From AND REPLACE(TAJ,' ','') IN (SELECT REPLACE(TAJ,' ','') FROM TAJ WHERE Root=@To)",
                "UPDATE TAJ SET Root=@To WHERE Root=@From"}
            For Each t In {"Dokumentumok", "Receptek", "Eletut", "Gyogyszereles"}
                If db.IsTableExists(t) Then lepesek.Add($"UPDATE {t} SET Root=@To WHERE Root=@From")
            Next
            For Each t In {"XMLSD", "DIAG"}
                If db.IsTableExists(t) Then lepesek.Add($"UPDATE {t} SET PID=@To WHERE PID=@From")
            Next
            db.BeginTransaction()
            For Each lepes In lepesek
                If Not c.RunParametricSql(lepes, "@To", toID, "@From", fromID, "@Today", Date.Today.ToString("yyyyMMdd")) Then
                    db.RollbackTransaction()
                    NucleusApplication.ShowError(Cim, "Az összevonás nem sikerült, az adatok nem változtak.", Nothing)
                    Return False
                End If
            Next
            db.CommitTransaction()
            NucleusApplication.NucleusApp.AddLogEntry(0, $"Törzskartonok összevonva: {fromID} -> {toID}")
            NucleusApplication.ShowInfo(Cim, "A két törzskarton összevonása megtörtént.", Nothing)
            Return True
        End Function

#End Region

    End Class

End Namespace
