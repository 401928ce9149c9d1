Imports System.Globalization
Imports telroZo.DBConn
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' One prescription: the drug (TTT code, name, pack, quantity, dosage, legal title), the
    ''' patient header and the record it is kept in (Data row of type "Recept", RecordKey the TTT,
    ''' XML a "Recept" element with one attribute per field). Receptek rows tie it to the sheets.
    ''' </summary>
    Partial Public Class nedRecept

        ''' <summary>The TTT code of a magistral (compounded) preparation.</summary>
        Public Const MagisztralisTTT As String = "000000000"

        Private ReadOnly _Datum As String
        Private ReadOnly _Naplo As String
        Private ReadOnly _PuphaDate As String
        Private ReadOnly _Client As DBClient
        Private _AdagMenny As String = ""

        ''' <summary>The Data record of the prescription (0 = not saved yet).</summary>
        Public Property RecordID As Long
        ''' <summary>The patient's root record.</summary>
        Public Property RecordRoot As Long
        ''' <summary>The sheet the prescription is written on.</summary>
        Public Property RecordParent As Long
        ''' <summary>The XML last loaded or saved (compared with <see cref="CreateXML"/> to see changes).</summary>
        Public Property DataXML As String
        ''' <summary>The extra XML of the prescription (eRecept data), kept in XMLSD as type "RS"; Nothing = none.</summary>
        Public Property EXML As String
        ''' <summary>"A" permanent, "T" acute, "G" group prescription.</summary>
        Public Property RCPT_TYPE As String = "T"

        ''' <summary>The drug's TTT code ("000000000" for a magistral).</summary>
        Public Property TTT As String = ""
        ''' <summary>The drug's name.</summary>
        Public Property GYOGYSZER_NEV As String = ""
        ''' <summary>The short name of a magistral preparation.</summary>
        Public Property MAGISZT_NEV As String = ""
        ''' <summary>The text (RTF) of a magistral preparation.</summary>
        Public Property MAGISTR As String = ""
        ''' <summary>The pack (kiszerelés).</summary>
        Public Property KISZERELES As String = ""
        ''' <summary>The number of packs.</summary>
        Public Property MENNYISEG As String = ""
        ''' <summary>The dosage ("1-0-1", "2x1" …).</summary>
        Public Property DOZIS As String = ""
        ''' <summary>The daily amount in units.</summary>
        Public Property NAPI_MENNY As String = ""
        ''' <summary>The legal title code ("ALT", "001" … "0NT").</summary>
        Public Property JOGCIM As String = ""
        ''' <summary>The expiry of the specialist's recommendation (yyyyMMdd).</summary>
        Public Property JAVERV As String = ""
        ''' <summary>The BNO code the drug is prescribed for.</summary>
        Public Property BNO As String = ""
        ''' <summary>The drug's ATC code.</summary>
        Public Property ATC As String = ""
        ''' <summary>The substitution is not allowed ("helyette nem adható").</summary>
        Public Property HELYETT As Boolean
        ''' <summary>The aid's ISO code (medical aids); Nothing for drugs.</summary>
        Public Property GYSECDE As String
        ''' <summary>The price is above 50 000 Ft.</summary>
        Public Property AR50K As Boolean
        ''' <summary>The number of days the prescribed amount lasts.</summary>
        Public Property ELLATOTT_NAPOK As Integer
        ''' <summary>Közgyógyellátás (exemption) applies.</summary>
        Public Property KGY As Boolean
        ''' <summary>The prescriber's stamp number.</summary>
        Public Property ORVOS As String = ""

        ''' <summary>Patient header: name.</summary>
        Public Property BETEG_NEV As String = ""
        ''' <summary>Patient header: address.</summary>
        Public Property BETEG_CIM As String = ""
        ''' <summary>Patient header: TAJ.</summary>
        Public Property BETEG_TAJ As String = ""
        ''' <summary>Patient header: birth date (yyyy.MM.dd).</summary>
        Public Property BETEG_SZUL As String = ""
        ''' <summary>Patient header: identity document type ("1" = TAJ).</summary>
        Public Property BETEG_AZTIP As String = ""

        ''' <summary>The day of the prescription (yyyyMMdd).</summary>
        Public ReadOnly Property Datum As String
            Get
                Return _Datum
            End Get
        End Property

        ''' <summary>The journal (naplósorszám) of the sheet.</summary>
        Public ReadOnly Property NaploSorszam As String
            Get
                Return _Naplo
            End Get
        End Property

        ''' <summary>
        ''' A prescription of record <paramref name="id"/> (0 = new) of patient <paramref name="root"/>
        ''' on sheet <paramref name="parent"/>, read from <paramref name="xml"/> when given.
        ''' </summary>
        Public Sub New(id As Long, root As Long, parent As Long, client As DBClient, xml As String, datum As String, naploSorszam As String, puphaDate As String)
            RecordID = id
            RecordRoot = root
            RecordParent = parent
            _Client = client
            _Datum = If(datum, "")
            _Naplo = If(naploSorszam, "")
            _PuphaDate = If(puphaDate, "")
            If Not String.IsNullOrEmpty(xml) Then
                ReadXML(xml)
                DataXML = xml
            End If
        End Sub

        ''' <summary>
        ''' A prescription of patient <paramref name="root"/> taken over from an import row: its
        ''' "XML" column when it has one, else the columns named as the fields (TTT, GYOGYSZER_NEV …).
        ''' </summary>
        Public Sub New(root As Long, row As DataRow, datum As String, naploSorszam As String, puphaDate As String)
            Me.New(0, root, 0, Nothing, Nothing, datum, naploSorszam, puphaDate)
            Dim cols = row.Table.Columns
            If cols.Contains("XML") AndAlso Not IsDBNull(row("XML")) Then
                ReadXML(CStr(row("XML")))
            Else
                Dim x As New XElement("Recept")
                For Each c As DataColumn In cols
                    If Not IsDBNull(row(c)) AndAlso FieldNames.Contains(c.ColumnName.ToUpperInvariant()) Then x.SetAttributeValue(c.ColumnName.ToUpperInvariant(), CStr(row(c)))
                Next
                ReadXML(x.ToString())
            End If
        End Sub

        Private Shared ReadOnly FieldNames As String() = {"TTT", "GYOGYSZER_NEV", "MAGISZT_NEV", "MAGISTR", "KISZERELES", "MENNYISEG", "DOZIS", "NAPI_MENNY",
            "JOGCIM", "JAVERV", "BNO", "ATC", "HELYETT", "GYSECDE", "AR50K", "ELLATOTT_NAPOK", "KGY", "ORVOS", "BETEG_NEV", "BETEG_CIM", "BETEG_TAJ", "BETEG_SZUL", "BETEG_AZTIP", "RCPT_TYPE"}

        Private Function Db() As DBClient
            Return If(_Client, NucleusApplication.NucleusApp.DBConn?.DBClient)
        End Function

        Private Sub ReadXML(xml As String)
            Dim r As XElement
            Try
                r = XElement.Parse(xml)
            Catch
                Return
            End Try
            Dim a = Function(n As String) CStr(r.Attribute(n))
            TTT = If(a("TTT"), "")
            GYOGYSZER_NEV = If(a("GYOGYSZER_NEV"), "")
            MAGISZT_NEV = If(a("MAGISZT_NEV"), "")
            MAGISTR = If(a("MAGISTR"), "")
            KISZERELES = If(a("KISZERELES"), "")
            MENNYISEG = If(a("MENNYISEG"), "")
            DOZIS = If(a("DOZIS"), "")
            NAPI_MENNY = If(a("NAPI_MENNY"), "")
            JOGCIM = If(a("JOGCIM"), "")
            JAVERV = If(a("JAVERV"), "")
            BNO = If(a("BNO"), "")
            ATC = If(a("ATC"), "")
            GYSECDE = a("GYSECDE")
            HELYETT = a("HELYETT") = "1"
            AR50K = a("AR50K") = "1"
            KGY = a("KGY") = "1"
            ELLATOTT_NAPOK = CInt(Val(If(a("ELLATOTT_NAPOK"), "0")))
            ORVOS = If(a("ORVOS"), "")
            BETEG_NEV = If(a("BETEG_NEV"), "")
            BETEG_CIM = If(a("BETEG_CIM"), "")
            BETEG_TAJ = If(a("BETEG_TAJ"), "")
            BETEG_SZUL = If(a("BETEG_SZUL"), "")
            BETEG_AZTIP = If(a("BETEG_AZTIP"), "")
            If a("RCPT_TYPE") IsNot Nothing Then RCPT_TYPE = a("RCPT_TYPE")
        End Sub

        ''' <summary>The prescription as the XML of its Data record.</summary>
        Public Function CreateXML() As String
            Dim x As New XElement("Recept",
                New XAttribute("TTT", If(TTT, "")), New XAttribute("GYOGYSZER_NEV", If(GYOGYSZER_NEV, "")), New XAttribute("MAGISZT_NEV", If(MAGISZT_NEV, "")),
                New XAttribute("MAGISTR", If(MAGISTR, "")), New XAttribute("KISZERELES", If(KISZERELES, "")), New XAttribute("MENNYISEG", If(MENNYISEG, "")),
                New XAttribute("DOZIS", If(DOZIS, "")), New XAttribute("NAPI_MENNY", If(NAPI_MENNY, "")), New XAttribute("JOGCIM", If(JOGCIM, "")),
                New XAttribute("JAVERV", If(JAVERV, "")), New XAttribute("BNO", If(BNO, "")), New XAttribute("ATC", If(ATC, "")),
                New XAttribute("HELYETT", If(HELYETT, "1", "0")), New XAttribute("AR50K", If(AR50K, "1", "0")), New XAttribute("KGY", If(KGY, "1", "0")),
                New XAttribute("ELLATOTT_NAPOK", ELLATOTT_NAPOK), New XAttribute("ORVOS", If(ORVOS, "")), New XAttribute("RCPT_TYPE", If(RCPT_TYPE, "")),
                New XAttribute("BETEG_NEV", If(BETEG_NEV, "")), New XAttribute("BETEG_CIM", If(BETEG_CIM, "")), New XAttribute("BETEG_TAJ", If(BETEG_TAJ, "")),
                New XAttribute("BETEG_SZUL", If(BETEG_SZUL, "")), New XAttribute("BETEG_AZTIP", If(BETEG_AZTIP, "")))
            If GYSECDE IsNot Nothing Then x.SetAttributeValue("GYSECDE", GYSECDE)
            Return x.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>The RecordKey of the Data record: the TTT code, or the magistral's name.</summary>
        Public Function CreateKey() As String
            If TTT = MagisztralisTTT OrElse String.IsNullOrEmpty(TTT) Then Return If(MAGISZT_NEV, "")
            Return TTT
        End Function

        ''' <summary>Fills the patient header from <paramref name="person"/>; <paramref name="azonTipus"/> is the identity document type ("1" = TAJ).</summary>
        Public Sub SetHeader(person As Person, azonTipus As String)
            If person Is Nothing Then Return
            SetHeader(person.Nev, person.Lakcim, person.TAJ, If(person.SzulDatum = Date.MinValue, person.SzulIdo, person.SzulDatum.ToString("yyyy.MM.dd")))
            BETEG_AZTIP = If(azonTipus, "")
        End Sub

        ''' <summary>Fills the patient header from its parts.</summary>
        Public Sub SetHeader(nev As String, lakcim As String, taj As String, szulIdo As String)
            BETEG_NEV = If(nev, "")
            BETEG_CIM = If(lakcim, "")
            BETEG_TAJ = If(taj, "")
            BETEG_SZUL = If(szulIdo, "")
        End Sub

        ''' <summary>Presets the BNO code.</summary>
        Public Sub SetBNO(bno As String)
            Me.BNO = If(bno, "").Trim()
        End Sub

        ''' <summary>Közgyógyellátás is set on the prescription.</summary>
        Public Function IsKGYSet() As Boolean
            Return KGY
        End Function

        ''' <summary>Sets közgyógyellátás on the prescription.</summary>
        Public Sub AddKGY()
            KGY = True
        End Sub

        ''' <summary>Removes közgyógyellátás from the prescription.</summary>
        Public Sub RemoveKGY()
            KGY = False
        End Sub

        ''' <summary>Reads the drug's name from the drug table (GYOGYSZ), keeps it and returns it; the old name when the code is not found.</summary>
        Public Function UpdateName(client As DBClient) As String
            Dim c = If(client, Db())
            If c IsNot Nothing AndAlso Not String.IsNullOrEmpty(TTT) AndAlso TTT <> MagisztralisTTT Then
                Dim n = c.RunParametricScalar("SELECT OEP_NEV FROM GYOGYSZ WHERE OEP_TTT=@TTT", "@TTT", TTT)
                If n IsNot Nothing AndAlso Not IsDBNull(n) AndAlso CStr(n).Trim() <> "" Then GYOGYSZER_NEV = CStr(n).Trim()
            End If
            Return GYOGYSZER_NEV
        End Function

        ''' <summary>
        ''' Rebuilds the Latin prescription text of a magistral (MAGISTR) from its name when it
        ''' has none; a drug's text is its name, pack and quantity.
        ''' </summary>
        Public Sub UpdateLatinStr()
            If TTT = MagisztralisTTT Then
                If String.IsNullOrEmpty(MAGISTR) Then MAGISTR = MAGISZT_NEV
            Else
                MAGISTR = $"Rp. {GYOGYSZER_NEV} {KISZERELES}".Trim() & If(MENNYISEG <> "", $" No. {MENNYISEG}", "") & If(DOZIS <> "", $" S.: {DOZIS}", "")
            End If
        End Sub

        ''' <summary>Loads the drug's data (name, pack, ATC, units per pack) from GYOGYSZ; False when the code is not there.</summary>
        Public Function LoadGyogyszer(client As DBClient) As Boolean
            Dim c = If(client, Db())
            If c Is Nothing OrElse String.IsNullOrEmpty(TTT) OrElse TTT = MagisztralisTTT Then Return False
            Dim r = c.RunSqlToRow("SELECT OEP_NEV, OEP_KSZ, OEP_ATC, ADAG_MENNY FROM GYOGYSZ WHERE OEP_TTT=@TTT", "@TTT", TTT)
            If r Is Nothing Then Return False
            If Not IsDBNull(r(0)) AndAlso CStr(r(0)).Trim() <> "" Then GYOGYSZER_NEV = CStr(r(0)).Trim()
            If Not IsDBNull(r(1)) AndAlso CStr(r(1)).Trim() <> "" Then KISZERELES = CStr(r(1)).Trim()
            If Not IsDBNull(r(2)) Then ATC = CStr(r(2)).Trim()
            _AdagMenny = If(IsDBNull(r(3)), "", CStr(r(3)).Trim())
            Return True
        End Function

        ''' <summary>
        ''' Loads the drug's data for the prescription window: <paramref name="megtekintes"/> (view
        ''' only) keeps the stored name; <paramref name="orvos"/> is the prescriber's stamp number;
        ''' with <paramref name="ellatottsag"/> the days supplied are recalculated.
        ''' </summary>
        Public Function LoadGyogyszer(megtekintes As Boolean, client As DBClient, frissit As Boolean, orvos As String, ellatottsag As Boolean) As Boolean
            Dim nev = GYOGYSZER_NEV
            Dim found = LoadGyogyszer(client)
            If megtekintes OrElse Not frissit Then GYOGYSZER_NEV = nev
            If Not megtekintes Then
                If Not String.IsNullOrEmpty(orvos) Then ORVOS = orvos
                If ellatottsag AndAlso found Then CalcEllatottsag()
            End If
            Return found
        End Function

        ''' <summary>
        ''' The days the prescription lasts: packs × units per pack (GYOGYSZ.ADAG_MENNY) / daily
        ''' amount (NAPI_MENNY, else the sum of the dosage "1-0-1" or the product of "2x1"). Left
        ''' as it is when a number is missing.
        ''' </summary>
        Public Sub CalcEllatottsag()
            Dim packs = ToNum(MENNYISEG), perPack = ToNum(_AdagMenny), daily = ToNum(NAPI_MENNY)
            If daily <= 0 Then daily = NapiAdag(DOZIS)
            If packs > 0 AndAlso perPack > 0 AndAlso daily > 0 Then ELLATOTT_NAPOK = CInt(Math.Floor(packs * perPack / daily))
        End Sub

        ''' <summary>The daily amount of a dosage text: "1-0-1" → 2, "2x1" → 2, "3" → 3; 0 when it can't be read.</summary>
        Friend Shared Function NapiAdag(dozis As String) As Double
            Dim d = If(dozis, "").Replace(" ", "").Replace(",", ".").ToLowerInvariant()
            If d = "" Then Return 0
            If d.Contains("x") Then
                Dim p = d.Split("x"c)
                If p.Length = 2 Then Return ToNum(p(0)) * ToNum(p(1))
                Return 0
            End If
            Return d.Split("-"c).Sum(Function(s) ToNum(s))
        End Function

        Private Shared Function ToNum(s As String) As Double
            Dim v As Double
            If Double.TryParse(If(s, "").Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return 0
        End Function

        ''' <summary>Saves <see cref="EXML"/> as the prescription's extra record (XMLSD type "RS") of record <paramref name="id"/>.</summary>
        Public Function SaveEXml(id As Long) As Boolean
            Dim c = Db()
            If c Is Nothing OrElse EXML Is Nothing OrElse id <= 0 Then Return False
            XmlData.Delete(c, "RS", RecordRoot, id)
            Return c.RunParametricSql("INSERT INTO XMLSD (PID, XTY, REF, [KEY], [XML], RCR, RCH) VALUES (@PID, 'RS', @REF, @KEY, @XML, @Now, @Now)",
                                      "@PID", RecordRoot, "@REF", id, "@KEY", CreateKey(), "@XML", EXML, "@Now", Date.Now)
        End Function

        ''' <summary>The version of the prescription module.</summary>
        Public Shared Function GetDLLVersion() As String
            Return GetType(nedRecept).Assembly.GetName().Version.ToString()
        End Function

    End Class

End Namespace
