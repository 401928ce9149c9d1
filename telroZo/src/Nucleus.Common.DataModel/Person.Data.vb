Imports System.Globalization
Imports telroZo.DBConn
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A person as the master card keeps it. The patient's root record (Data.ID = root, type
    ''' 'Regiszter', RecordKey the register number or 'Ambuláns') holds under it: 'SzemAdatok'
    ''' (CSALADI_NEV, KERESZTNEV, SZULKORI_NEV, ANYJA_NEVE, SZUL_HELY, SZUL_IDO "yyyy.MM.dd",
    ''' NEM "1 - Férfi"/"2 - Nő", ALLAMPOLGARSAG, TAJSZAM "ddd ddd ddd"), 'Lakcim' records
    ''' (IR_SZAM, HELYSEG, CIMSOR1, CIMSOR2; the permanent one keyed 'Állandó lakcím'),
    ''' 'KozgyogyEl' (KOZGYOGYELL, KGY_SZAM, KGY_ERV) and the workplace ('Munkahely' record, or
    ''' the XMLSD rows of type 'MH'). The TAJ table links TAJ numbers to roots.
    ''' </summary>
    Partial Public Class Person

        Private Const AllandoLakcim As String = "Állandó lakcím"

        ''' <summary>The root ID the person was read from (0 for a new, empty person).</summary>
        Public Property OldID As Long
        ''' <summary>Family name (CSALADI_NEV).</summary>
        Public Property CsaladiNev As String = ""
        ''' <summary>Given name (KERESZTNEV).</summary>
        Public Property KeresztNev As String = ""
        ''' <summary>Name at birth (SZULKORI_NEV).</summary>
        Public Property SzulNev As String = ""
        ''' <summary>Place of birth (SZUL_HELY).</summary>
        Public Property SzulHely As String = ""
        ''' <summary>Date of birth as written, "yyyy.MM.dd" (SZUL_IDO).</summary>
        Public Property SzulIdo As String = ""
        ''' <summary>Mother's name (ANYJA_NEVE).</summary>
        Public Property AnyjaNeve As String = ""
        ''' <summary>Citizenship (ALLAMPOLGARSAG).</summary>
        Public Property Allampolg As String = ""
        ''' <summary>The TAJ number as nine digits (TAJSZAM without its spaces).</summary>
        Public Property TAJ As String = ""
        ''' <summary>Sex code: "1" male, "2" female (the first character of NEM), "" when unknown.</summary>
        Public Property Nem As String = ""
        ''' <summary>Occupation; Nothing when none is recorded.</summary>
        Public Property Foglalkozas As String
        ''' <summary>Postal code of the permanent address.</summary>
        Public Property Irszam As String = ""
        ''' <summary>Town of the permanent address.</summary>
        Public Property LcTelepules As String = ""
        ''' <summary>Street lines of the permanent address ("CIMSOR1 CIMSOR2").</summary>
        Public Property LcCimsor As String = ""
        ''' <summary>The permanent address in two lines, "IR_SZAM HELYSEG" CRLF "CIMSOR1 CIMSOR2"; "" when none.</summary>
        Public Property Lakcim As String = ""
        ''' <summary>The temporary address (the first address record not keyed 'Állandó lakcím') in the same two lines; "" when none.</summary>
        Public Property TartozkHely As String = ""
        ''' <summary>Every address of the person, permanent first, one per line ("IR_SZAM HELYSEG, CIMSOR1 CIMSOR2").</summary>
        Public Property AllLakcim As String = ""
        ''' <summary>The register number of the root record ('Regiszter' RecordKey; "Ambuláns" for outpatients), "" when none.</summary>
        Public Property Regiszter As String = ""
        ''' <summary>
        ''' The kind of identifier the person is cared for on: "8" when an EU card ('EUCard' record)
        ''' is recorded, else the first character of SZEM_AZON ("" when none).
        ''' </summary>
        Public Property IDTipus As String = ""
        ''' <summary>Number of the exemption certificate (KGY_SZAM); Nothing when the person has none.</summary>
        Public Property KozgyogyIg As String
        ''' <summary>Validity of the exemption certificate (KGY_ERV); Nothing when the person has none.</summary>
        Public Property KozgyogyErv As String

        ''' <summary>Full name: family name and given name.</summary>
        Public ReadOnly Property Nev As String
            Get
                Return $"{CsaladiNev} {KeresztNev}".Trim()
            End Get
        End Property

        ''' <summary>The date of birth as a date; Date.MinValue when SzulIdo is not a date.</summary>
        Public ReadOnly Property SzulDatum As Date
            Get
                Dim d = ParseDate(SzulIdo)
                Return If(d.HasValue, d.Value, Date.MinValue)
            End Get
        End Property

        ''' <summary>The person's age today in the given unit.</summary>
        Public Function Eletkor(interval As DateIntervals) As Integer
            Return CalcEletkor(SzulIdo, interval)
        End Function

#Region "Reading"

        Private Shared ReadOnly Property Client As DBClient
            Get
                Return NucleusApplication.NucleusApp.DBConn?.DBClient
            End Get
        End Property

        Private Shared Function Text(v As Object) As String
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, Convert.ToString(v))
        End Function

        ''' <summary>The person stored under the root; Nothing when the root has no 'SzemAdatok' record.</summary>
        Public Shared Function GetPerson(root As Long, full As Boolean) As Person
            Return GetPerson(Client, root)
        End Function

        ''' <summary>The person stored under the root (GetPerson), for the root found by GetID.</summary>
        Public Shared Function GetPersonAct(root As Long, full As Boolean) As Person
            Return GetPerson(Client, root)
        End Function

        ''' <summary>
        ''' The person stored under the root, read through the given client; Nothing when the root
        ''' has no 'SzemAdatok' record.
        ''' </summary>
        Public Shared Function GetPerson(client As DBClient, root As Long) As Person
            If client Is Nothing OrElse root <= 0 Then Return Nothing
            Dim x = Text(client.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType='SzemAdatok' ORDER BY ID DESC", "@Root", root))
            If x Is Nothing Then Return Nothing
            Dim p As New Person With {
                .OldID = root,
                .CsaladiNev = GetXMLAttribute(x, "CSALADI_NEV"),
                .KeresztNev = GetXMLAttribute(x, "KERESZTNEV"),
                .SzulNev = GetXMLAttribute(x, "SZULKORI_NEV"),
                .SzulHely = GetXMLAttribute(x, "SZUL_HELY"),
                .SzulIdo = GetXMLAttribute(x, "SZUL_IDO"),
                .AnyjaNeve = GetXMLAttribute(x, "ANYJA_NEVE"),
                .Allampolg = GetXMLAttribute(x, "ALLAMPOLGARSAG"),
                .TAJ = GetXMLAttribute(x, "TAJSZAM").Replace(" ", ""),
                .Nem = GetXMLAttribute(x, "NEM").Truncate(1),
                .Regiszter = If(Text(client.RunParametricScalar("SELECT RecordKey FROM Data WHERE ID=@Root AND RecordType='Regiszter'", "@Root", root)), ""),
                .IDTipus = If(client.RunParametricScalar("SELECT ID FROM Data WHERE Root=@Root AND RecordType='EUCard'", "@Root", root) IsNot Nothing, "8", GetXMLAttribute(x, "SZEM_AZON").Truncate(1))}

            ' Addresses: the permanent one first.
            Dim cimek = client.RunSqlToTable("SELECT RecordKey, XML FROM Data WHERE Root=@Root AND RecordType='Lakcim' ORDER BY ID", "@Root", root)
            If cimek IsNot Nothing Then
                Dim sorok As New List(Of String)
                For Each r In cimek.Rows.Cast(Of DataRow)().OrderBy(Function(c) If(Text(c(0)) = AllandoLakcim, 0, 1))
                    Dim cx = Text(r(1))
                    Dim cim = GetCim(cx)
                    If cim <> "" Then sorok.Add(cim)
                    If Text(r(0)) = AllandoLakcim Then
                        p.Irszam = GetXMLAttribute(cx, "IR_SZAM")
                        p.LcTelepules = GetXMLAttribute(cx, "HELYSEG")
                        p.LcCimsor = $"{GetXMLAttribute(cx, "CIMSOR1")} {GetXMLAttribute(cx, "CIMSOR2")}".Trim()
                        p.Lakcim = KetSor(cx)
                    ElseIf p.TartozkHely = "" Then
                        p.TartozkHely = KetSor(cx)
                    End If
                Next
                p.AllLakcim = String.Join(vbCrLf, sorok)
            End If

            Dim kgy = Text(client.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType='KozgyogyEl' ORDER BY ID DESC", "@Root", root))
            If GetXMLAttribute(kgy, "KOZGYOGYELL") = CStr(True) Then
                p.KozgyogyIg = GetXMLAttribute(kgy, "KGY_SZAM")
                p.KozgyogyErv = GetXMLAttribute(kgy, "KGY_ERV")
            End If

            ' Occupation: the 'Munkahely' record, else the first workplace row (XMLSD 'MH', KEY 1),
            ' else the position of an employee ('Beosztas').
            Dim fogl = GetXMLAttribute(Text(client.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType='Munkahely' ORDER BY ID DESC", "@Root", root)), "FOGLALKOZAS")
            If fogl = "" Then fogl = GetXMLAttribute(Text(client.RunParametricScalar("SELECT [XML] FROM XMLSD WHERE PID=@Root AND XTY='MH' AND [KEY]='1'", "@Root", root)), "FOGLALKOZAS")
            If fogl = "" Then fogl = GetXMLAttribute(Text(client.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType='Beosztas' ORDER BY ID DESC", "@Root", root)), "BEOSZTAS")
            If fogl <> "" Then p.Foglalkozas = fogl
            Return p
        End Function

        ''' <summary>An address record as "IR_SZAM HELYSEG" CRLF "CIMSOR1 CIMSOR2" ("" when empty).</summary>
        Private Shared Function KetSor(xml As String) As String
            Dim l1 = $"{GetXMLAttribute(xml, "IR_SZAM")} {GetXMLAttribute(xml, "HELYSEG")}".Trim()
            Dim l2 = $"{GetXMLAttribute(xml, "CIMSOR1")} {GetXMLAttribute(xml, "CIMSOR2")}".Trim()
            If l2 = "" Then Return l1
            Return l1 & vbCrLf & l2
        End Function

        ''' <summary>SZUL_IDO of the person under the root ("" when unknown).</summary>
        Public Shared Function GetDOB(root As Long) As String
            Return GetXMLAttribute(NucleusApplication.NucleusApp.DBConn?.GetDataXML(root, "SzemAdatok"), "SZUL_IDO")
        End Function

        ''' <summary>
        ''' The root of the person with that TAJ number (either written form); 0 when none.
        ''' </summary>
        Public Shared Function GetID(taj As String) As Long
            Dim digits = If(Base.TAJ.ToTaj9(taj), If(taj, "").Replace(" ", ""))
            If digits = "" Then Return 0
            Dim v = Client?.RunParametricScalar("SELECT Root FROM TAJ WHERE REPLACE(TAJ,' ','')=@TAJ ORDER BY ID", "@TAJ", digits)
            Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
        End Function

        ''' <summary>The TAJ number linked to the root (TAJ table, else the personal record); "" when none.</summary>
        Public Shared Function GetTAJ(root As Long) As String
            Dim t = Text(Client?.RunParametricScalar("SELECT TAJ FROM TAJ WHERE Root=@Root ORDER BY ID", "@Root", root))
            If String.IsNullOrEmpty(t) Then t = GetXMLAttribute(NucleusApplication.NucleusApp.DBConn?.GetDataXML(root, "SzemAdatok"), "TAJSZAM")
            Return If(t, "")
        End Function

        ''' <summary>
        ''' The registration of the root: {0} register number ('Regiszter' RecordKey, "Ambuláns"
        ''' for outpatients), {1} its XML, {2} DateClose of the patient's card (DBNull while it is
        ''' open), {3} the card's type, {4} the card's practice (Prx). Nothing when the root has
        ''' no registration.
        ''' </summary>
        Public Shared Function GetRegiszter(root As Long) As Object()
            Return Client?.RunSqlToRow("SELECT D.RecordKey, D.XML, K.DateClose, K.Type, K.Prx FROM Data D LEFT JOIN Kartonok K ON K.Root=D.ID AND (K.Type LIKE 'Törzs%' OR K.Type='AmbulansBetegKarton') WHERE D.ID=@Root AND D.RecordType='Regiszter' ORDER BY K.ID DESC", "@Root", root)
        End Function

        ''' <summary>The practice (Kartonok.Prx) of the patient's card; 0 when none.</summary>
        Public Shared Function GetPraxis(root As Long) As Integer
            Dim v = Client?.RunParametricScalar("SELECT Prx FROM Kartonok WHERE Root=@Root AND (Type LIKE 'Törzs%' OR Type='AmbulansBetegKarton') ORDER BY ID DESC", "@Root", root)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
        End Function

        ''' <summary>True when the person has more than one workplace (XMLSD rows of type 'MH').</summary>
        Public Shared Function HasMultipleWorkplaces(root As Long) As Boolean
            Dim v = Client?.RunParametricScalar("SELECT COUNT(1) FROM XMLSD WHERE PID=@Root AND XTY='MH'", "@Root", root)
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToInt32(v) > 1
        End Function

        ''' <summary>
        ''' The age in years, positive for a man ("1") and negative for anyone else; 0 when the
        ''' date of birth is unknown.
        ''' </summary>
        Public Shared Function GetSexAndAge(root As Long) As Integer
            Dim x = NucleusApplication.NucleusApp.DBConn?.GetDataXML(root, "SzemAdatok")
            Dim age = CalcEletkor(GetXMLAttribute(x, "SZUL_IDO"), DateIntervals.Years)
            Return If(GetXMLAttribute(x, "NEM").Truncate(1) = "1", age, -age)
        End Function

        ''' <summary>
        ''' True when the latest pregnancy-care record on the patient's sheets ('TerhGond') expects
        ''' the birth (VARHSZUL) later than one month ago.
        ''' </summary>
        Public Shared Function Terhes(root As Long) As Boolean
            Dim x = Text(Client?.RunParametricScalar("SELECT TOP(1) D.XML FROM Data D INNER JOIN Kartonok K ON D.Root=K.RecordID AND K.Type='VizsgalatiLap' AND D.RecordType='TerhGond' AND K.Root=@Root ORDER BY K.DateOpen DESC", "@Root", root))
            Dim d = ParseDate(GetXMLAttribute(x, "VARHSZUL"))
            Return d.HasValue AndAlso d.Value > Date.Now.AddMonths(-1)
        End Function

#End Region

#Region "Lists"

        ''' <summary>
        ''' The chronic diseases: the items of the 'KronBetegs' record's KRON_BETEGSEGEK list and
        ''' the DIAG rows of type 'K'. Format 0 "BNO - name", 1 "name, BNO kód: BNO | found",
        ''' 2 "name (BNO: BNO)", 3 "name, BNO kód: BNO, az észlelés ideje: found" with a line break.
        ''' </summary>
        Public Shared Function GetKronbetegsList(root As Long, Optional format As Integer = 0) As List(Of String)
            Dim fmt As String, names As String()
            Select Case format
                Case 1 : fmt = "{0}, BNO kód: {1} | {2}" : names = {"BNO_NEV", "BNO", "Felfedezve"}
                Case 2 : fmt = "{0} (BNO: {1})" : names = {"BNO_NEV", "BNO"}
                Case 3 : fmt = "{0}, BNO kód: {1}, az észlelés ideje: {2}" & vbCrLf : names = {"BNO_NEV", "BNO", "Felfedezve"}
                Case Else : fmt = "{0} - {1}" : names = {"BNO", "BNO_NEV"}
            End Select
            Dim list = GetXMLAllListItemsFormatted(NucleusApplication.NucleusApp.DBConn?.GetDataXML(root, "KronBetegs"), "KRON_BETEGSEGEK", fmt, names)
            Dim diags = Client?.RunSqlToTable("SELECT BNO, BNT, DTM FROM DIAG WHERE PID=@Root AND DGT='K' ORDER BY DID", "@Root", root)
            If diags IsNot Nothing Then
                For Each r As DataRow In diags.Rows
                    Dim vals As New Dictionary(Of String, String) From {{"BNO", If(Text(r(0)), "").Trim()}, {"BNO_NEV", If(Text(r(1)), "")}, {"Felfedezve", If(Text(r(2)), "").Trim()}}
                    list.Add(String.Format(fmt, names.Select(Function(n) CObj(vals(n))).ToArray()))
                Next
            End If
            Return list
        End Function

        ''' <summary>
        ''' The allergies of the 'Allergiak' record, general (ALT_ALLERGIAK) then drug allergies
        ''' (GYOGYSZ_ALLERGIAK): each item's first non-empty value; then the allergens of the XMLSD
        ''' rows 'AL' (where GP keeps them), general (KEY "A") before drug allergies ("G").
        ''' </summary>
        Public Shared Function GetAllergiakList(root As Long) As List(Of String)
            Dim x = NucleusApplication.NucleusApp.DBConn?.GetDataXML(root, "Allergiak")
            Dim list As New List(Of String)
            For Each name In {"ALT_ALLERGIAK", "GYOGYSZ_ALLERGIAK"}
                For Each r As DataRow In GetXMLAllListItems(x, name).Rows
                    Dim v = r.ItemArray.Select(Function(o) CStr(o)).FirstOrDefault(Function(s) s <> "")
                    If v IsNot Nothing Then list.Add(v)
                Next
            Next
            Dim al = Client?.RunSqlToList("SELECT [XML] FROM XMLSD WHERE PID=@Root AND XTY='AL' ORDER BY [KEY], XID", "@Root", root)
            If al IsNot Nothing Then list.AddRange(al.Select(Function(a) GetXMLAttribute(a, "ALLERGEN")).Where(Function(s) s <> ""))
            Return list
        End Function

        ''' <summary>
        ''' The latest basic status as record XML: the newest XMLSD row of type 'ST', else the
        ''' newest 'Alapstat' record; "" when none.
        ''' </summary>
        Public Shared Function GetLastStatus(root As Long) As String
            Dim x = Text(Client?.RunParametricScalar("SELECT [XML] FROM XMLSD WHERE PID=@Root AND XTY='ST' ORDER BY RCR DESC, XID DESC", "@Root", root))
            If String.IsNullOrEmpty(x) Then x = Text(Client?.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType='Alapstat' ORDER BY ID DESC", "@Root", root))
            Return If(x, "")
        End Function

        ''' <summary>The basic status recorded for the sheet recID (XMLSD 'ST' row with that REF); "" when none.</summary>
        Public Shared Function GetStatus(root As Long, recID As Long) As String
            Return If(Text(Client?.RunParametricScalar("SELECT [XML] FROM XMLSD WHERE PID=@Root AND XTY='ST' AND REF=@Ref ORDER BY XID DESC", "@Root", root, "@Ref", recID)), "")
        End Function

#End Region

#Region "TAJ"

        ''' <summary>
        ''' Links the root to the TAJ number: a new TAJ row when the root has none with that
        ''' number; with linkCard the card is also tied (SzemKarton) to the first TAJ row of that
        ''' number, so the cards of one person share it.
        ''' </summary>
        Public Shared Function AddTAJ(root As Long, taj As String, linkCard As Boolean) As Boolean
            Dim c = Client
            If c Is Nothing OrElse String.IsNullOrEmpty(taj) Then Return False
            Dim own = c.RunParametricScalar("SELECT ID FROM TAJ WHERE Root=@Root AND TAJ=@TAJ", "@Root", root, "@TAJ", taj)
            If own Is Nothing AndAlso c.RunSqlCmdID("INSERT INTO TAJ (TAJ, Root) VALUES (@TAJ, @Root)", "@TAJ", taj, "@Root", root) <= 0 Then Return False
            If linkCard Then
                Dim szid = c.RunParametricScalar("SELECT MIN(ID) FROM TAJ WHERE TAJ=@TAJ", "@TAJ", taj)
                If c.RunParametricScalar("SELECT 1 FROM SzemKarton WHERE SZID=@SZID AND KID=@KID", "@SZID", szid, "@KID", root) Is Nothing Then
                    Return c.RunParametricSql("INSERT INTO SzemKarton (SZID, KID) VALUES (@SZID, @KID)", "@SZID", szid, "@KID", root)
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Gives the card root a new TAJ number: its TAJ rows take the number and its card is
        ''' tied (SzemKarton) afresh, to the cards that already have the number when
        ''' <paramref name="exists"/> (the first TAJ row of that number), else to its own row.
        ''' </summary>
        Public Shared Function UpdateTAJ(root As Long, newTaj As String, exists As Boolean) As Boolean
            Dim c = Client
            If c Is Nothing OrElse String.IsNullOrEmpty(newTaj) Then Return False
            c.RunParametricSql("DELETE FROM SzemKarton WHERE KID=@Root", "@Root", root)
            ' A number in use: the card's own rows go, so that the first row of the number is the other cards'.
            If exists Then c.RunParametricSql("DELETE FROM TAJ WHERE Root=@Root", "@Root", root)
            c.RunParametricSql("UPDATE TAJ SET TAJ=@TAJ, Valid=NULL, LastChecked=NULL WHERE Root=@Root", "@TAJ", newTaj, "@Root", root)
            Return AddTAJ(root, newTaj, True)
        End Function

        ''' <summary>
        ''' The roots of every card of the person that the card root belongs to (SzemKarton), as a
        ''' comma-separated list for an IN clause; with includeSelf the root itself is always in it.
        ''' </summary>
        Public Shared Function GetSzemRoots(root As Long, includeSelf As Boolean) As String
            Dim roots = Client?.RunSqlToList("SELECT DISTINCT S2.KID FROM SzemKarton S1 INNER JOIN SzemKarton S2 ON S1.SZID=S2.SZID WHERE S1.KID=@Root", "@Root", root)
            If roots Is Nothing Then roots = New List(Of String)
            If includeSelf Then
                If Not roots.Contains(root.ToString()) Then roots.Insert(0, root.ToString())
            Else
                roots.Remove(root.ToString())
            End If
            If roots.Count = 0 Then roots.Add("0")
            Return String.Join(",", roots)
        End Function

#End Region

#Region "Age"

        Private Shared Function ParseDate(value As Object) As Date?
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            If TypeOf value Is Date Then Return CDate(value)
            Dim s = CStr(value).Trim()
            Dim d As Date
            If Date.TryParseExact(s, {"yyyy.MM.dd", "yyyy.MM.dd.", "yyyy.M.d", "yyyyMMdd", "yyyy-MM-dd", "yyyy.MM.dd HH:mm", "yyyy.MM.dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>The age today of someone born on birthDate (a date or "yyyy.MM.dd"); 0 when it is not a date.</summary>
        Public Shared Function CalcEletkor(birthDate As Object, interval As DateIntervals) As Integer
            Return CalcEletkor(birthDate, Date.Today, interval)
        End Function

        ''' <summary>
        ''' The age on refDate of someone born on birthDate (a date or "yyyy.MM.dd") in completed
        ''' years, completed months or days (see DateIntervals); 0 when birthDate is not a date.
        ''' </summary>
        Public Shared Function CalcEletkor(birthDate As Object, refDate As Date, interval As DateIntervals) As Integer
            Dim b = ParseDate(birthDate)
            If Not b.HasValue Then Return 0
            Dim born = b.Value.Date, at = refDate.Date
            Select Case interval
                Case DateIntervals.Day, DateIntervals.Days
                    Return CInt((at - born).TotalDays)
                Case DateIntervals.Month, DateIntervals.Months, DateIntervals.MonthsAndYears
                    Dim m = (at.Year - born.Year) * 12 + at.Month - born.Month
                    If at.Day < born.Day Then m -= 1
                    Return m
                Case Else
                    Dim y = at.Year - born.Year
                    If at.Month < born.Month OrElse (at.Month = born.Month AndAlso at.Day < born.Day) Then y -= 1
                    Return y
            End Select
        End Function

#End Region

    End Class

End Namespace
