' Stand-in for the national e-health service EESZT: what it holds (the data file's users, patients and entries and every submission) and the answers computed from it.
Imports System.Text.RegularExpressions

Namespace EESZTStandIn

    ''' <summary>A refused request: its HTTP status and the message the client shows.</summary>
    Public Class Refusal
        Inherits Exception
        Public ReadOnly Property Status As Integer
        Public Sub New(status As Integer, message As String)
            MyBase.New(message)
            Me.Status = status
        End Sub
    End Class

    ''' <summary>
    ''' What the stand-in holds. The data file has one line per fact, fields separated by ";",
    ''' blank lines and lines starting with # skipped:
    ''' <list type="bullet">
    ''' <item>USER;identifier;name — a user who may sign in;</item>
    ''' <item>BCP — sign-ins answer in business-continuity mode;</item>
    ''' <item>PATIENT;TAJ;name;birth date[;DOR] — a patient EESZT knows; DOR: the patient's
    ''' self-determination (DÖR) closes the eProfile and eHR documents to all but a break-glass query;</item>
    ''' <item>KIND;key;name=value;… — an entry EESZT already holds. KIND is RECEPT (eRecept), BEUTALO
    ''' (eBeutaló), EHR (eHR document), KATALOGUS (eKatalógus entry), PROFIL (eProfile entry), COVID
    ''' (CoVid test result), EDOK (eDocument) or NYILATKOZAT (NEAK social declaration) with the
    ''' patient's TAJ as key; SZERZODES (service contract) with the provider's identifier;
    ''' IDOPONT (a free appointment slot) with the specialty (KGY) code. The pairs become the
    ''' entry's attributes; EID= gives its identifier (else one is made), Allapot= its state.</item>
    ''' </list>
    ''' A submission (task RS, BS, KS, ES, MS, ZS, XS, PA, PB, PK, PO, PR, RT, SZ; query DS, PW) becomes an
    ''' entry with a new EID, its sender, record and the patient's TAJ; sending the same record
    ''' again makes a new version. Queries list a patient's entries (RQ, BQ, EQ, KQ, JQ, PG; RC,
    ''' KC, EC count them), read one by EID or by the sender's record (BG, EG, PE, PS, DC, DG),
    ''' change its state (RR, RK, BD, KD, ED, PX, RX, DR; task KE closes a catalogue entry), search
    ''' slots (IQ), book and link them (IF, IU) and contracts and declarations (SZ).
    ''' </summary>
    Public Class EESZTStore

        Private Class Entry
            Public Kind As String
            Public Institution As String = ""
            Public SentAs As String = ""
            Public RefID As String = ""
            Public Item As XElement
        End Class

        Private Class PatientInfo
            Public Name As String
            Public Birth As String
            Public Dor As Boolean
        End Class

        Private ReadOnly _Entries As New List(Of Entry)
        Private ReadOnly _Patients As New Dictionary(Of String, PatientInfo)
        Private _Counter As Integer

        ''' <summary>The users of the data file (identifier → name).</summary>
        Public ReadOnly Property Users As New Dictionary(Of String, String)
        ''' <summary>Sign-ins answer in business-continuity mode.</summary>
        Public Property BCP As Boolean

        Private Shared ReadOnly SentKind As New Dictionary(Of String, String) From {
            {"RS", "RECEPT"}, {"BS", "BEUTALO"}, {"KS", "KATALOGUS"}, {"ES", "EHR"}, {"MS", "EHR"}, {"ZS", "EHR"}, {"XS", "EHR"}, {"PA", "PROFIL"}, {"PB", "PROFIL"},
            {"PK", "PROFIL"}, {"PO", "PROFIL"}, {"PR", "PROFIL"}, {"PW", "PROFIL"}, {"RT", "COVID"}, {"SZ", "FERTOZO"}, {"DS", "EDOK"}}
        Private Shared ReadOnly FirstState As New Dictionary(Of String, String) From {
            {"RECEPT", "Felírt"}, {"BEUTALO", "Beküldött"}, {"KATALOGUS", "Nyitott"}, {"EHR", "Beküldött"}, {"PROFIL", "Aktív"},
            {"COVID", "Rögzített"}, {"FERTOZO", "Bejelentett"}, {"EDOK", "Beküldött"}, {"IDOPONT", "Szabad"}}
        Private Shared ReadOnly KindName As New Dictionary(Of String, String) From {
            {"RECEPT", "eRecept"}, {"BEUTALO", "eBeutaló"}, {"KATALOGUS", "eKatalógus bejegyzés"}, {"EHR", "eHR dokumentum"},
            {"PROFIL", "eProfil bejegyzés"}, {"COVID", "CoVid vizsgálati eredmény"}, {"FERTOZO", "fertőző betegség jelentés"},
            {"EDOK", "eDokumentum"}, {"IDOPONT", "időpont"}, {"NYILATKOZAT", "szociális nyilatkozat"}, {"SZERZODES", "szerződés"}}
        Private Shared ReadOnly ProfilKategoria As New Dictionary(Of String, String) From {
            {"PA", "Allergia"}, {"PB", "Krónikus betegség"}, {"PK", "Korábbi betegség"}, {"PO", "Oltás"}, {"PR", "Gyógyszer"}}
        ''' <summary>The patient's entries a query lists (or, for the checks, counts).</summary>
        Private Shared ReadOnly ListKind As New Dictionary(Of String, String) From {
            {"RQ", "RECEPT"}, {"BQ", "BEUTALO"}, {"EQ", "EHR"}, {"KQ", "KATALOGUS"}, {"JQ", "COVID"}, {"PG", "PROFIL"},
            {"RC", "RECEPT"}, {"KC", "KATALOGUS"}, {"EC", "EHR"}}
        ''' <summary>The entry a query reads, by EID or by the sender's record.</summary>
        Private Shared ReadOnly ReadKind As New Dictionary(Of String, String) From {
            {"BG", "BEUTALO"}, {"EG", "EHR"}, {"PE", "PROFIL"}, {"PS", "PROFIL"}, {"DC", "EDOK"}, {"DG", "EDOK"}}
        ''' <summary>The state a query gives an entry.</summary>
        Private Shared ReadOnly ChangeKind As New Dictionary(Of String, String()) From {
            {"RR", {"RECEPT", "Visszavont"}}, {"RK", {"RECEPT", "Kiváltott"}}, {"BD", {"BEUTALO", "Törölt"}}, {"KD", {"KATALOGUS", "Törölt"}},
            {"ED", {"EHR", "Törölt"}}, {"PX", {"PROFIL", "Törölt"}}, {"RX", {"COVID", "Visszavont"}}, {"DR", {"EDOK", "Visszavont"}}}
        ''' <summary>States after which an entry cannot change.</summary>
        Private Shared ReadOnly FinalStates As String() = {"Visszavont", "Kiváltott", "Törölt"}

        ''' <summary>Reads the data file's lines.</summary>
        Public Sub New(lines As IEnumerable(Of String))
            For Each raw In lines
                Dim line = raw.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                Dim f = line.Split(";"c).Select(Function(s) s.Trim()).ToArray()
                Dim kind = f(0).ToUpperInvariant()
                Select Case kind
                    Case "USER"
                        Users(f(1)) = If(f.Length > 2, f(2), f(1))
                    Case "BCP"
                        BCP = True
                    Case "PATIENT"
                        _Patients(Digits(f(1))) = New PatientInfo With {.Name = If(f.Length > 2, f(2), ""), .Birth = If(f.Length > 3, f(3), ""),
                                                                       .Dor = f.Length > 4 AndAlso f(4).ToUpperInvariant() = "DOR"}
                    Case Else
                        If f.Length < 2 Then Throw New FormatException("Hibás sor az EESZT adatfájlban: " & line)
                        Dim keyName = If(kind = "IDOPONT", "KGY", If(kind = "SZERZODES", "Azonosito", "TAJ"))
                        Dim it = NewItem(kind, kind.Substring(0, 2), If(keyName = "TAJ", New XElement("Record", New XAttribute("TAJ", f(1))), Nothing),
                                         If(keyName = "TAJ", Nothing, New XAttribute(keyName, f(1))))
                        For Each p In f.Skip(2).Where(Function(s) s.Contains("="))
                            Dim nv = p.Split({"="c}, 2)
                            it.SetAttributeValue(nv(0).Trim(), nv(1).Trim())
                        Next
                        If kind = "IDOPONT" Then it.SetAttributeValue("ID", it.@EID)
                        _Entries.Add(New Entry With {.Kind = kind, .Item = it})
                End Select
            Next
        End Sub

        Private Shared Function Digits(taj As String) As String
            Return Regex.Replace(If(taj, ""), "[\s-]", "")
        End Function

        ''' <summary>A new entry's item: EID, its key (else the patient's TAJ), state, day, version and the record's attributes and elements.</summary>
        Private Function NewItem(kind As String, prefix As String, record As XElement, Optional key As XAttribute = Nothing) As XElement
            _Counter += 1
            Dim it As New XElement("Item", New XAttribute("EID", $"{prefix}-{_Counter:D6}"), key)
            If record?.@TAJ IsNot Nothing Then it.SetAttributeValue("TAJ", Digits(record.@TAJ))
            it.Add(New XAttribute("Allapot", If(FirstState.ContainsKey(kind), FirstState(kind), "Rögzített")),
                   New XAttribute("Datum", Date.Now.ToString("yyyy.MM.dd HH:mm")), New XAttribute("Ver", 1))
            If record IsNot Nothing Then
                For Each a In record.Attributes().Where(Function(x) x.Value <> "" AndAlso it.Attribute(x.Name) Is Nothing)
                    it.Add(New XAttribute(a))
                Next
                it.Add(record.Elements())
            End If
            Return it
        End Function

#Region "Submissions (tasks)"

        ''' <summary>Stores a task's submission; answers Result with EID and Message.</summary>
        Public Function Submit(task As XElement) As XElement
            Dim type = If(task.@Type, "")
            Dim inst = If(task.@Institution, ""), ref = If(task.@RefID, "")
            If type = "KE" Then
                Dim kat = _Entries.LastOrDefault(Function(x) x.Kind = "KATALOGUS" AndAlso x.Institution = inst AndAlso x.RefID = ref)
                If kat Is Nothing Then Throw New Refusal(404, $"Nincs lezárható eKatalógus bejegyzés (#{ref}).")
                SetState(kat, "Lezárt")
                Return Result(kat.Item.@EID, $"Az eKatalógus bejegyzés lezárva: {kat.Item.@EID}")
            End If
            Dim kind = If(SentKind.ContainsKey(type), SentKind(type), type)
            Dim record = If(task.Element("Record"), New XElement("Record"))
            If ProfilKategoria.ContainsKey(type) AndAlso record.@Kategoria Is Nothing Then record.SetAttributeValue("Kategoria", ProfilKategoria(type))
            Dim e = Store(kind, type, inst, ref, record)
            e.Item.SetAttributeValue("Bekuldo", $"{inst} {task.@User}".Trim())
            Return Result(e.Item.@EID, $"{Capital(If(KindName.ContainsKey(kind), KindName(kind), kind))} beküldve: {e.Item.@EID}")
        End Function

        ''' <summary>Stores a sent record; the same record sent again keeps its EID in a new version.</summary>
        Private Function Store(kind As String, type As String, inst As String, ref As String, record As XElement) As Entry
            Dim old = If(ref = "" OrElse ref = "0", Nothing, _Entries.LastOrDefault(Function(x) x.SentAs = type AndAlso x.Institution = inst AndAlso x.RefID = ref))
            Dim it = NewItem(kind, type, record)
            If old IsNot Nothing Then
                it.SetAttributeValue("EID", old.Item.@EID)
                it.SetAttributeValue("Ver", CInt(old.Item.@Ver) + 1)
                old.Item = it
                Return old
            End If
            Dim e As New Entry With {.Kind = kind, .SentAs = type, .Institution = inst, .RefID = ref, .Item = it}
            _Entries.Add(e)
            Return e
        End Function

        Private Shared Function Result(eid As String, message As String) As XElement
            Return New XElement("Result", New XElement("EID", eid), New XElement("Message", message))
        End Function

        Private Shared Function Capital(s As String) As String
            Return If(s.Length < 2 OrElse Char.IsUpper(s(1)), s, Char.ToUpper(s(0)) & s.Substring(1))
        End Function

#End Region

#Region "Queries"

        ''' <summary>
        ''' Answers a query: Answer with Message, EID and Item elements (PE: the Item itself).
        ''' <paramref name="changed"/> tells that it stored or changed something.
        ''' </summary>
        Public Function Ask(q As XElement, ByRef changed As Boolean) As XElement
            Dim type = If(q.@Type, "")
            If ListKind.ContainsKey(type) Then
                Dim kind = ListKind(type)
                Dim taj = PatientTAJ(q, type = "PG" OrElse kind = "EHR")
                changed = type = "PG" AndAlso q.@BreakGlass = "true"
                Dim items = ItemsOf(kind).Where(Function(i) i.@TAJ = taj AndAlso Not (type = "PG" AndAlso i.@Allapot = "Törölt")).ToList()
                Dim msg = If(items.Count = 0, $"A páciensnek nincs {KindName(kind)} adata.",
                             $"{items.Count} {KindName(kind)}: " & String.Join(", ", items.GroupBy(Function(i) i.@Allapot).Select(Function(g) $"{g.Count()} {g.Key}")))
                Return Answer(msg, Nothing, If(type.EndsWith("C"), {}, items.ToArray()))
            End If
            If ReadKind.ContainsKey(type) Then
                Dim e = Find(ReadKind(type), q)
                If e.Kind = "EHR" Then CheckDor(e.Item.@TAJ, False)
                If type = "PE" Then Return New XElement(e.Item)
                Dim msg = If(type = "PS", $"Átvéve: {e.Item.@Kategoria} {e.Item.@Kod} {e.Item.@Nev}".Trim(), $"{Capital(KindName(e.Kind))} {e.Item.@EID}: {e.Item.@Allapot}")
                Return Answer(msg, e.Item.@EID, {e.Item})
            End If
            changed = True
            If ChangeKind.ContainsKey(type) Then
                Dim e = Find(ChangeKind(type)(0), q)
                SetState(e, ChangeKind(type)(1))
                Return Answer($"{Capital(KindName(e.Kind))} {e.Item.@EID}: {e.Item.@Allapot}", e.Item.@EID, {e.Item})
            End If
            Select Case type
                Case "DS"
                    Dim rec = If(q.Element("Record"), New XElement("Record", New XAttribute("TAJ", If(q.@TAJ, ""))))
                    Dim e = Store("EDOK", type, If(q.@Institution, ""), If(q.@ID, ""), rec)
                    Return Answer($"eDokumentum beküldve: {e.Item.@EID}", e.Item.@EID, {e.Item})
                Case "PW"
                    Dim fields = {"Kategoria", "Kod", "Nev", "Megjegyzes"}
                    Dim e As Entry
                    If String.IsNullOrEmpty(q.@EID) Then
                        Dim taj = Digits(q.@TAJ)
                        If taj = "" Then Throw New Refusal(400, "Adja meg a páciens TAJ számát.")
                        e = New Entry With {.Kind = "PROFIL", .Institution = If(q.@Institution, ""), .SentAs = type,
                                            .Item = NewItem("PROFIL", type, New XElement("Record", New XAttribute("TAJ", taj)))}
                        _Entries.Add(e)
                    Else
                        e = Find("PROFIL", q)
                        e.Item.SetAttributeValue("Ver", CInt(e.Item.@Ver) + 1)
                    End If
                    For Each n In fields
                        e.Item.SetAttributeValue(n, If(q.Attribute(n)?.Value, ""))
                    Next
                    Return Answer($"eProfil bejegyzés mentve: {e.Item.@EID}", e.Item.@EID, {e.Item})
                Case "IQ"
                    changed = False
                    Return Answer("", Nothing, ItemsOf("IDOPONT").Where(Function(i) i.@KGY = q.@Term AndAlso i.@Allapot = "Szabad").ToArray())
                Case "IF", "IU"
                    Dim slot = _Entries.FirstOrDefault(Function(x) x.Kind = "IDOPONT" AndAlso x.Item.@EID = q.@Slot)
                    If slot Is Nothing Then Throw New Refusal(404, $"Nincs ilyen időpont: {q.@Slot}")
                    If type = "IF" Then
                        If slot.Item.@Allapot <> "Szabad" Then Throw New Refusal(409, $"Az időpont már foglalt: {slot.Item.@Idopont}")
                        slot.Item.SetAttributeValue("Allapot", "Foglalt")
                        slot.Item.SetAttributeValue("TAJ", Digits(q.@TAJ))
                    End If
                    If Not String.IsNullOrEmpty(q.@EID) Then slot.Item.SetAttributeValue("BeutEID", q.@EID)
                    Return Answer($"Időpont {slot.Item.@Allapot}: {slot.Item.@Idopont}", slot.Item.@EID, {slot.Item})
                Case "SZ"
                    changed = False
                    Dim term = Digits(If(q.@Term, "")).ToLowerInvariant()
                    Return Answer("", Nothing, _Entries.Where(Function(x) x.Kind = "NYILATKOZAT" OrElse x.Kind = "SZERZODES").
                                  Select(Function(x) x.Item).Where(Function(i) term = "" OrElse i.Attributes().Any(Function(a) Digits(a.Value).ToLowerInvariant().Contains(term))).ToArray())
            End Select
            Throw New Refusal(400, $"Ismeretlen lekérdezés: {type}")
        End Function

        Private Function ItemsOf(kind As String) As IEnumerable(Of XElement)
            Return _Entries.Where(Function(e) e.Kind = kind).Select(Function(e) e.Item)
        End Function

        Private Shared Function Answer(message As String, eid As String, items As XElement()) As XElement
            Return New XElement("Answer", New XElement("Message", message), If(eid Is Nothing, Nothing, New XElement("EID", eid)), items.Select(Function(i) New XElement(i)))
        End Function

        ''' <summary>The known patient's TAJ of the query (TAJ or Term); with <paramref name="dor"/> the patient's DÖR applies.</summary>
        Private Function PatientTAJ(q As XElement, dor As Boolean) As String
            Dim taj = Digits(If(q.@TAJ, q.@Term))
            If taj = "" Then Throw New Refusal(400, "Adja meg a páciens TAJ számát.")
            If Not _Patients.ContainsKey(taj) AndAlso Not _Entries.Any(Function(e) e.Item.@TAJ = taj) Then
                Throw New Refusal(404, $"A páciens (TAJ {taj}) nem található az EESZT-ben.")
            End If
            If dor Then CheckDor(taj, q.@BreakGlass = "true")
            Return taj
        End Function

        Private Sub CheckDor(taj As String, breakGlass As Boolean)
            Dim p As PatientInfo = Nothing
            If Not breakGlass AndAlso taj IsNot Nothing AndAlso _Patients.TryGetValue(taj, p) AndAlso p.Dor Then
                Throw New Refusal(403, "A páciens önrendelkezési nyilatkozata (DÖR) nem engedi az adatok megtekintését; sürgős esetben a DÖR felülbírálásával kérhetők le.")
            End If
        End Sub

        ''' <summary>The entry of the kind by the query's EID, else by the sender's record (ID).</summary>
        Private Function Find(kind As String, q As XElement) As Entry
            Dim eid = If(q.@EID, ""), id = If(q.@ID, "")
            Dim e = If(eid <> "", _Entries.LastOrDefault(Function(x) x.Kind = kind AndAlso x.Item.@EID = eid),
                       _Entries.LastOrDefault(Function(x) x.Kind = kind AndAlso id <> "" AndAlso id <> "0" AndAlso x.RefID = id AndAlso x.Institution = If(q.@Institution, "")))
            If e Is Nothing Then Throw New Refusal(404, $"Nincs ilyen azonosítójú {KindName(kind)}: {If(eid <> "", eid, "#" & id)}")
            Return e
        End Function

        Private Shared Sub SetState(e As Entry, state As String)
            If FinalStates.Contains(e.Item.@Allapot) Then Throw New Refusal(409, $"{Capital(KindName(e.Kind))} {e.Item.@EID} állapota {e.Item.@Allapot}, nem módosítható.")
            e.Item.SetAttributeValue("Allapot", state)
        End Sub

#End Region

    End Class

End Namespace
