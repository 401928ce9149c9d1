Imports System.Globalization
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' Opening sick-leave sheets and checking them. A sheet is its root record (the TAPPENZNAPLO
    ''' panel's Data record: NEV, SZUL_IDO, TAJSZAM, FOGLALKOZAS, TP_DATUM yyyy.MM.dd, HET
    ''' "yyyy / w" the ISO week of the start, TPNAPLOSORSZAM, NAPLOID the examination it was
    ''' started from, GONDOZOTT "child's name (TAJ)" on a carer's sheet, TP_JELL, FELV_MOD, BNO …)
    ''' and its Kartonok row (Type 'TáppénzesLap', or 'TáppénzesLap_GY' for a carer's sheet: Root 0,
    ''' ExtraID the child). The journal number (TPNAPLOSORSZAM, four digits) runs per practice
    ''' and year of HET in the series "[Prx]TP[yyyy]" (no Prx for practice 0).
    ''' </summary>
    Partial Public Class TappenzLap

        Private Shared ReadOnly Property Client As telroZo.DBConn.DBClient
            Get
                Return NucleusApplication.NucleusApp.DBConn.DBClient
            End Get
        End Property

        ''' <summary>
        ''' Puts the patient of <paramref name="frm"/> (an examination sheet or card; with
        ''' <paramref name="gondviselo"/> the patient's carer) on sick leave: a new numbered sheet
        ''' starting on <paramref name="kezdet"/> (yyyy.MM.dd; Nothing = today), filled from the
        ''' patient's data. Called with a sick-leave sheet's own form, it opens the sheet that
        ''' continues it (same person, child and practice, its values copied). Returns the new
        ''' sheet's record ID, the open sheet's ID when the person is already on sick leave, 0
        ''' when none was made.
        ''' </summary>
        Public Shared Function TappenzreVetel(frm As nedForm, gondviselo As Boolean, kezdet As String) As Long
            If frm Is Nothing Then Return 0
            Dim nap = Today
            If Not String.IsNullOrEmpty(kezdet) AndAlso Not TryDatum(kezdet, nap) Then Return 0
            Dim naplo = frm.FindPanel("TAPPENZNAPLO")
            If naplo IsNot Nothing Then
                Dim k = Client.RunSqlToRow("SELECT Root, Type, ExtraID, Prx FROM Kartonok WHERE RecordID=@ID", "@ID", frm.RecID)
                If k Is Nothing Then Return 0
                Return UjLap(CLng(k(0)), CStr(k(1)), CLng(k(2)), CInt(k(3)), nap, XElement.Parse(naplo.CreateXML()), naplo.RecordType, frm)
            End If

            Dim beteg = frm.ExtraID
            Dim root = If(gondviselo, 0L, beteg), gyermek = If(gondviselo, beteg, 0L)
            Dim nyitott = Client.RunParametricScalar("SELECT RecordID FROM Kartonok WHERE Type LIKE 'TáppénzesLap%' AND (DateClose IS NULL OR DateClose='') AND Root=@Root AND ExtraID=@Gy ORDER BY RecordID DESC",
                                                     "@Root", root, "@Gy", gyermek)
            If nyitott IsNot Nothing AndAlso Not IsDBNull(nyitott) Then
                NucleusApplication.ShowInfo("Táppénzre vétel", If(gondviselo, "A beteg gondviselője", "A beteg") & " már táppénzen van, a táppénzes lap megnyílik.", frm)
                Return CLng(nyitott)
            End If

            Dim rec As New XElement("Record")
            Dim p = Person.GetPerson(beteg, True)
            If gondviselo Then
                Dim taj = If(p?.TAJ, "")
                rec.SetAttributeValue("GONDOZOTT", $"{p?.Nev} ({If(taj.Length = 9, taj, "000000000")})")
                rec.SetAttributeValue("TP_JELL", "5")
            ElseIf p IsNot Nothing Then
                rec.SetAttributeValue("NEV", p.Nev)
                rec.SetAttributeValue("SZUL_IDO", p.SzulIdo)
                rec.SetAttributeValue("TAJSZAM", p.TAJ)
                rec.SetAttributeValue("FOGLALKOZAS", If(p.Foglalkozas, ""))
            End If
            If frm.RecID > 0 Then rec.SetAttributeValue("NAPLOID", frm.RecID)
            Return UjLap(root, If(gondviselo, "TáppénzesLap_GY", "TáppénzesLap"), gyermek, NucleusApplication.NucleusApp.LoggedInUser.Praxis, nap, rec, "", frm)
        End Function

        ''' <summary>
        ''' Opens a new case of the saved sheet of <paramref name="tForm"/> for another employment:
        ''' a copy of its sick-leave data on a new journal number (same start, person and practice),
        ''' shown through the program's callback. Returns the new sheet's record ID (0 = none).
        ''' </summary>
        Public Shared Function Duplicate(tForm As nedForm) As Long
            Dim naplo = tForm?.FindPanel("TAPPENZNAPLO")
            If naplo Is Nothing Then Return 0
            Dim k = Client.RunSqlToRow("SELECT Root, Type, ExtraID, Prx, DateOpen FROM Kartonok WHERE RecordID=@ID", "@ID", tForm.RecID)
            If k Is Nothing Then
                NucleusApplication.ShowWarrning("További jogviszony", "Új eset nyitása előtt a táppénzes lapot el kell menteni!", tForm)
                Return 0
            End If
            Dim nap As Date
            If Not TryDatum(naplo.GetControlValue("TP_DATUM"), nap) AndAlso Not TryDatum(CStr(k(4)), nap) Then nap = Today
            Dim id = UjLap(CLng(k(0)), CStr(k(1)), CLng(k(2)), CInt(k(3)), nap, XElement.Parse(naplo.CreateXML()), naplo.RecordType, tForm)
            If id > 0 Then
                NucleusApplication.ShowInfo("További jogviszony", $"Az új eset naplósorszáma: {NucleusApplication.NucleusApp.DBConn.GetRecordKey(id)}", tForm)
                NucleusApplication.NucleusApp.ExtCallBackHandler?.Invoke(tForm, New nedEventArgs(EventTypes.TreeItemDoubleClick, id))
            End If
            Return id
        End Function

        ''' <summary>
        ''' True when practice <paramref name="prax"/> has a sick-leave sheet with journal number
        ''' <paramref name="naplo"/> (four digits) in the year <paramref name="serie"/> (yyyy, the year of its HET).
        ''' </summary>
        Public Shared Function IsNaploInUse(naplo As String, serie As String, prax As Integer) As Boolean
            Dim dt = Client.RunSqlToTable("SELECT D.XML FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID WHERE K.Type LIKE 'TáppénzesLap%' AND K.Prx=@Prx AND D.XML LIKE @Minta",
                                          "@Prx", prax, "@Minta", $"%TPNAPLOSORSZAM=""{naplo}""%")
            If dt Is Nothing Then Return False
            Return dt.Rows.Cast(Of DataRow)().Any(Function(r) GetXMLAttribute(r(0), "TPNAPLOSORSZAM") = naplo AndAlso GetXMLAttribute(r(0), "HET").StartsWith(serie))
        End Function

        ''' <summary>
        ''' Checks the sick-leave sheet before it is saved and tells the user what is wrong: the
        ''' start (a date, not after today), TAJ number, BNO, admission mode and kind must be given;
        ''' child care (kind 5) only on a carer's sheet; a closing in use needs its date (not before
        ''' the start) and its mode. True when it may be saved.
        ''' </summary>
        Public Shared Function TPChecks(oForm As nedForm, rootPanel As nedFormPanel) As Boolean
            Dim hiba = TPHiba(oForm, rootPanel)
            If hiba = "" Then Return True
            NucleusApplication.ShowWarrning("Táppénzes lap mentése", hiba, oForm)
            Return False
        End Function

        Private Shared Function TPHiba(oForm As nedForm, rootPanel As nedFormPanel) As String
            Dim kezd As Date
            Dim hianyzik = {"TAJSZAM|TAJ szám", "BNO|a táppénzre vétel oka (BNO)", "FELV_MOD|a felvétel módja", "TP_JELL|a táppénz jellege"}.
                Where(Function(f) rootPanel.GetControlValue(f.Split("|"c)(0)).Trim() = "").Select(Function(f) f.Split("|"c)(1)).ToList()
            If Not TryDatum(rootPanel.GetControlValue("TP_DATUM"), kezd) Then hianyzik.Insert(0, "a táppénz kezdete")
            If hianyzik.Count > 0 Then Return "Hiányzó adatok: " & String.Join(", ", hianyzik) & "."
            If kezd > Today Then Return "A táppénz kezdete nem lehet későbbi a mai napnál!"
            If rootPanel.GetControlValue("TP_JELL").StartsWith("5") AndAlso GondozottID(oForm, rootPanel) <= 0 Then
                Return "Gyermekápolási táppénz csak a gondviselő táppénzes lapján adható meg!"
            End If
            Dim lezaras = oForm.FindPanel("TP_LEZARAS")
            If lezaras IsNot Nothing AndAlso lezaras.Enabled Then
                Dim veg As Date
                If Not TryDatum(lezaras.GetControlValue("LezarDatum"), veg) Then Return "A táppénz lezárásának dátuma hiányzik!"
                If veg < kezd Then Return "A táppénz lezárása nem eshet a táppénz kezdete elé!"
                If lezaras.GetControlValue("MEGSZ_MOD").Trim() = "" Then Return "A keresőképtelenség megszűnésének módja hiányzik!"
            End If
            Return ""
        End Function

        ''' <summary>The child cared for on the sheet: its card's ExtraID, for a new sheet the root panel's Param.</summary>
        Private Shared Function GondozottID(oForm As nedForm, rootPanel As nedFormPanel) As Long
            If oForm.RecID > 0 Then
                Dim v = Client.RunParametricScalar("SELECT ExtraID FROM Kartonok WHERE RecordID=@ID", "@ID", oForm.RecID)
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToInt64(v)
            End If
            Dim n As Long
            Return If(Long.TryParse(rootPanel.Param, n), n, 0)
        End Function

        ''' <summary>
        ''' Saves a new sheet: the record <paramref name="rec"/> (of <paramref name="recordType"/>,
        ''' "" = the root panel's type in the form definition of <paramref name="tipus"/>) with the
        ''' start, its week and the next journal number, and its Kartonok row. The record's ID, 0 on failure.
        ''' </summary>
        Private Shared Function UjLap(root As Long, tipus As String, gyermek As Long, prax As Integer, nap As Date, rec As XElement, recordType As String, owner As Object) As Long
            If String.IsNullOrEmpty(recordType) Then recordType = NaploRecordType(tipus)
            If recordType = "" Then
                NucleusApplication.ShowError("Táppénzre vétel", $"A(z) {tipus} űrlap nincs beállítva, a táppénzes lap nem hozható létre.", owner)
                Return 0
            End If
            Dim het = HetSzam(nap)
            Dim n = NucleusApplication.NucleusApp.DBConn.GetNewSerieNum(If(prax = 0, "", prax.ToString()) & "TP" & het.Substring(0, 4))
            If n <= 0 Then
                NucleusApplication.ShowWarrning("Naplósorszám generálási hiba", "A táppénznapló sorszámának generálása nem sikerült!", owner)
                Return 0
            End If
            Dim sorszam = Right("0000" & n, 4)
            rec.SetAttributeValue("TP_DATUM", nap.ToString("yyyy.MM.dd"))
            rec.SetAttributeValue("HET", het)
            rec.SetAttributeValue("TPNAPLOSORSZAM", sorszam)
            Dim id = NucleusApplication.NucleusApp.DBConn.RunSqlAddRecord(recordType, 1, sorszam, root, 0, rec.ToString(SaveOptions.DisableFormatting))
            If id <= 0 Then Return 0
            If Not Client.RunParametricSql("INSERT INTO Kartonok (RecordID, Root, Type, Status, DateOpen, ExtraID, Prx) VALUES (@ID, @Root, @Type, 0, @Open, @Gy, @Prx)",
                                           "@ID", id, "@Root", root, "@Type", tipus, "@Open", nap.ToString("yyyyMMdd"), "@Gy", gyermek, "@Prx", prax) Then
                Data.Delete(id)
                Return 0
            End If
            Return id
        End Function

        ''' <summary>The RecordType of the root panel of the card type's form definition (Config → Resources); "" when unknown.</summary>
        Private Shared Function NaploRecordType(tipus As String) As String
            Dim cp As New NucleusApplication.ConfigPar(tipus)
            If cp.Version <= 0 Then Return ""
            Dim def = Definicio("nedForm", cp.Resource, cp.Version)
            If def Is Nothing Then Return ""
            Dim panels = def.Descendants("Panel").ToList()
            Dim nev = If(def.Attribute("RootPanel")?.Value, panels.FirstOrDefault()?.Attribute("Name")?.Value)
            Dim p = panels.FirstOrDefault(Function(e) e.Attribute("Name")?.Value = nev)
            If p Is Nothing Then Return ""
            Dim rt = p.Attribute("RecordType")?.Value
            If String.IsNullOrEmpty(rt) Then rt = Definicio("nedPanel", If(p.Attribute("Panel")?.Value, nev), If(CType(p.Attribute("Version"), Integer?), 1))?.Attribute("RecordType")?.Value
            Return If(rt, "")
        End Function

        Private Shared Function Definicio(tipus As String, nev As String, verzio As Integer) As XElement
            Dim v = Client.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType=@Type AND ResourceName=@Name AND Version=@Ver", "@Type", tipus, "@Name", nev, "@Ver", verzio)
            If v Is Nothing OrElse IsDBNull(v) OrElse CStr(v).Trim() = "" Then Return Nothing
            Return XElement.Parse(CStr(v))
        End Function

        ''' <summary>The ISO week of a day as "yyyy / w": the year and week of the Thursday of its Monday-based week.</summary>
        Private Shared Function HetSzam(nap As Date) As String
            Dim d = If(nap.DayOfWeek = DayOfWeek.Sunday, 7, CInt(nap.DayOfWeek))
            Dim csut = nap.AddDays(4 - d)
            Return $"{csut.Year} / {(csut.DayOfYear - 1) \ 7 + 1}"
        End Function

        ''' <summary>A yyyy.MM.dd (or yyyyMMdd, or readable) date.</summary>
        Private Shared Function TryDatum(s As String, ByRef d As Date) As Boolean
            s = If(s, "").Trim()
            Return Date.TryParseExact(s, {"yyyy.MM.dd", "yyyyMMdd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse
                (s <> "" AndAlso Date.TryParse(s, d))
        End Function

    End Class

End Namespace
