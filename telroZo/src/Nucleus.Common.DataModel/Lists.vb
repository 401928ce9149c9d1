Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>Fixed lists and code look-ups.</summary>
    Public Class Lists

        ''' <summary>Month names by month number (1 = január … 12 = december; 0 is "").</summary>
        Public Shared ReadOnly Honapok As String() = {"", "január", "február", "március", "április", "május", "június",
                                                      "július", "augusztus", "szeptember", "október", "november", "december"}

        ''' <summary>The name of a BNO code from the BNO table; "" when the code is unknown.</summary>
        Public Shared Function GetBNOText(bno As String) As String
            If String.IsNullOrEmpty(bno) Then Return ""
            Dim v = NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricScalar("SELECT NEV FROM BNO WHERE BNO=@BNO", "@BNO", bno.Trim())
            Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
        End Function


        ''' <summary>Number words by number (1 = "egy" … 7 = "hét"; 0 is "").</summary>
        Public Shared ReadOnly Szamok As String() = {"", "egy", "kettő", "három", "négy", "öt", "hat", "hét"}

        ''' <summary>The sections of the national economy (TEÁOR) by their letter.</summary>
        Public Shared ReadOnly NemzGazdAg As New Dictionary(Of Char, String) From {
            {"A"c, "Mezőgazdaság, erdőgazdálkodás, halászat"}, {"B"c, "Bányászat, kőfejtés"}, {"C"c, "Feldolgozóipar"},
            {"D"c, "Villamosenergia-, gáz-, gőzellátás, légkondicionálás"}, {"E"c, "Vízellátás; szennyvíz gyűjtése, kezelése, hulladékgazdálkodás, szennyeződésmentesítés"},
            {"F"c, "Építőipar"}, {"G"c, "Kereskedelem, gépjárműjavítás"}, {"H"c, "Szállítás, raktározás"}, {"I"c, "Szálláshely-szolgáltatás, vendéglátás"},
            {"J"c, "Információ, kommunikáció"}, {"K"c, "Pénzügyi, biztosítási tevékenység"}, {"L"c, "Ingatlanügyletek"},
            {"M"c, "Szakmai, tudományos, műszaki tevékenység"}, {"N"c, "Adminisztratív és szolgáltatást támogató tevékenység"},
            {"O"c, "Közigazgatás, védelem; kötelező társadalombiztosítás"}, {"P"c, "Oktatás"}, {"Q"c, "Humán-egészségügyi, szociális ellátás"},
            {"R"c, "Művészet, szórakoztatás, szabadidő"}, {"S"c, "Egyéb szolgáltatás"}, {"T"c, "Háztartás munkaadói tevékenysége"},
            {"U"c, "Területen kívüli szervezet"}}

        ''' <summary>
        ''' The point-of-care (quick) tests by code. One-letter codes are single tests; the codes
        ''' starting with "V" are the fields of the urine strip, which are added together.
        ''' </summary>
        Public Shared ReadOnly POCT As New Dictionary(Of String, String) From {
            {"A", "SARS-CoV-2 antigén gyorsteszt"}, {"C", "CRP"}, {"D", "D-dimer"}, {"F", "Influenza A/B gyorsteszt"},
            {"G", "Vércukor"}, {"H", "HbA1c"}, {"I", "INR"}, {"K", "Koleszterin"}, {"S", "Streptococcus A gyorsteszt"}, {"T", "Troponin"},
            {"VG", "Vizelet glükóz"}, {"VF", "Vizelet fehérje"}, {"VK", "Vizelet keton"}, {"VV", "Vizelet vér"}, {"VL", "Vizelet leukocita"},
            {"VN", "Vizelet nitrit"}, {"VP", "Vizelet pH"}, {"VS", "Vizelet fajsúly"}, {"VB", "Vizelet bilirubin"}, {"VU", "Vizelet urobilinogén"}}

        ''' <summary>The name of the quick test requested by a menu code ("P" and the test's code, e.g. "PC"); "" when unknown.</summary>
        Public Shared Function GetPOCTText(refer As String) As String
            If String.IsNullOrEmpty(refer) OrElse refer.Length < 2 OrElse refer(0) <> "P"c Then Return ""
            Dim nev As String = Nothing
            Return If(POCT.TryGetValue(refer.Substring(1), nev), nev, "")
        End Function

        ''' <summary>
        ''' The menu items of the quick tests for a table's toolbar: the two-character code
        ''' ("P" and the test's code) followed by the name; the urine strip is one item, "PV".
        ''' </summary>
        Public Shared Function GetPOCTVizsgalatok() As String()
            Dim items = POCT.Where(Function(p) Not p.Key.StartsWith("V")).OrderBy(Function(p) p.Value).Select(Function(p) $"P{p.Key}{p.Value}").ToList()
            items.Add("PVVizelet gyorsteszt")
            Return items.ToArray()
        End Function

        ''' <summary>
        ''' A BNO code as the reports want it: upper case without spaces, dots, daggers and stars.
        ''' With <paramref name="check"/> an unknown code falls back to the nearest shorter code
        ''' in the BNO table (5, 4, then 3 characters); "" when none is known.
        ''' </summary>
        Public Shared Function ValidBNO(bno As Object, check As Boolean) As String
            Dim kod = If(bno Is Nothing OrElse IsDBNull(bno), "", CStr(bno)).ToUpperInvariant()
            kod = New String(kod.Where(Function(ch) Char.IsLetterOrDigit(ch)).ToArray())
            If Not check OrElse kod = "" Then Return kod
            Dim client = NucleusApplication.NucleusApp.DBConn?.DBClient
            If client Is Nothing Then Return kod
            For n = Math.Min(kod.Length, 5) To 3 Step -1
                Dim v = client.RunParametricScalar("SELECT BNO FROM BNO WHERE REPLACE(BNO,'.','')=@BNO", "@BNO", kod.Substring(0, n))
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return kod.Substring(0, n)
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Shows the BNO codes by their Latin names: the name of each BNO row becomes the Latin
        ''' name that the dictionary 'BNOLat' (Lists: Code the BNO code, Value the Latin name) holds
        ''' for it; codes without one keep their name.
        ''' </summary>
        Public Shared Sub UpdtBNOLat()
            NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricSql(
                "UPDATE BNO SET NEV=(SELECT MAX(L.Value) FROM Lists L WHERE L.Name=@Name AND L.Code=BNO.BNO) WHERE EXISTS (SELECT 1 FROM Lists L WHERE L.Name=@Name AND L.Code=BNO.BNO)", "@Name", "BNOLat")
        End Sub

    End Class

End Namespace
