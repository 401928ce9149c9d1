Imports System.Globalization
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.NucleusApplication

Partial Public Class NucleusMD

#Region "Oncocytology journal"

    ''' <summary>
    ''' Fills the oncocytology journal with the cytology documents (Dokumentumok, ReportName like
    ''' 'rtf_cyto%') of the period: the requests made on an exam sheet (the sheet's 'OnkoCyt'
    ''' record gives the sample day MINTA, AZON and ORVOS) and the brought results (DocType
    ''' "Hozott cytológiai lelet"). Keys: the document (opened by ItemSelected) and the patient.
    ''' A brought result counts as evaluated; a request counts as evaluated once a cytology case
    ''' ('PATO1') of the patient holds its smear number (KENETSZ, ORVOS/year of MINTA/AZON) and a
    ''' written finding ('cytores.tx' record). "Csak kóros" has no effect: the finding is stored
    ''' as free RTF text only, with no mark of a pathological result. The views other than
    ''' "Napló" (Szalay list, narrowed list, request sheets) print requests, so they list the
    ''' requests alone.
    ''' </summary>
    ''' <param name="tol">First day of the period (the sample day, else the document's date).</param>
    ''' <param name="ig">Last day of the period.</param>
    ''' <param name="connection">The journal's connection (-1: all practices; not used, the documents carry no practice).</param>
    ''' <param name="search">Text looked for in the name, TAJ, sample ID, smear number and document type.</param>
    ''' <param name="kiertekeletlen">Show the unevaluated ones (with <paramref name="kiertekelt"/>: both off shows all).</param>
    ''' <param name="kiertekelt">Show the evaluated ones.</param>
    ''' <param name="csakKoros">Only pathological results (no basis in the stored data, see above).</param>
    Private Sub RefreshCytoNaplo(naplo As Naplo, grid As DataGridView, view As String, tol As Date, ig As Date, connection As Integer, search As String,
                                 kiertekeletlen As Boolean, kiertekelt As Boolean, csakKoros As Boolean)
        Const Hozott As String = "Hozott cytológiai lelet"
        Dim t As New DataTable
        t.Columns.Add("_ID", GetType(Long))
        t.Columns.Add("_Root", GetType(Long))
        For Each c In {"Dátum", "Név", "TAJ", "Azonosító", "Kenetszám", "Dokumentum", "Állapot"}
            t.Columns.Add(c, GetType(String))
        Next
        Dim db = NucleusApp.DBConn?.DBClient
        Dim docs = db?.RunSqlToTable("SELECT D.ID, D.Root, D.DocType, D.LastUpdated, C.XML CXML, P.XML PXML FROM Dokumentumok D " &
                                     "LEFT JOIN Data C ON C.Root=D.Parent AND C.RecordType='OnkoCyt' LEFT JOIN Data P ON P.Root=D.Root AND P.RecordType='SzemAdatok' " &
                                     "WHERE D.ReportName LIKE 'rtf_cyto%' ORDER BY D.LastUpdated DESC, D.ID DESC")
        If docs IsNot Nothing Then
            ' The smear numbers of the in-house cases with a written finding, as "patient|smear".
            Dim kesz As New HashSet(Of String)
            Dim cases = db.RunSqlToTable("SELECT K.Root, V.XML FROM Kartonok K INNER JOIN Data V ON (V.ID=K.RecordID OR V.Root=K.RecordID) AND V.XML LIKE '%KENETSZ=%' " &
                                         "WHERE K.Type='PATO1' AND EXISTS (SELECT 1 FROM Data L WHERE L.Root=K.RecordID AND L.RecordType='cytores.tx')")
            If cases IsNot Nothing Then
                For Each r As DataRow In cases.Rows
                    Dim kenet = XmlFunctions.GetXMLAttribute(r("XML"), "Record", "KENETSZ").Trim()
                    If kenet <> "" Then kesz.Add($"{r("Root")}|{kenet}")
                Next
            End If
            Dim mind = Not kiertekeletlen AndAlso Not kiertekelt
            Dim seen As New HashSet(Of Long)
            For Each r As DataRow In docs.Rows
                Dim id = Convert.ToInt64(r("ID"))
                If Not seen.Add(id) Then Continue For
                Dim cx = r("CXML")
                Dim docType = If(IsDBNull(r("DocType")), "", CStr(r("DocType")))
                Dim keres = Not IsDBNull(cx)
                If Not keres AndAlso Not String.IsNullOrEmpty(view) AndAlso view <> "Napló" Then Continue For
                Dim minta = XmlFunctions.GetXMLAttribute(cx, "Record", "MINTA")
                Dim azon = XmlFunctions.GetXMLAttribute(cx, "Record", "AZON")
                Dim datum As Date
                If Not Date.TryParseExact(minta.Trim(), "yyyy.MM.dd", CultureInfo.InvariantCulture, DateTimeStyles.None, datum) Then
                    Dim nap = r("LastUpdated")
                    If TypeOf nap Is Date Then
                        datum = CDate(nap)
                    ElseIf IsDBNull(nap) OrElse Not Date.TryParse(CStr(nap), datum) Then
                        Continue For
                    End If
                End If
                If datum.Date < tol.Date OrElse datum.Date > ig.Date Then Continue For
                Dim kenetszam = If(azon = "", "", $"{XmlFunctions.GetXMLAttribute(cx, "Record", "ORVOS")}/{Left(minta, 4)}/{azon}")
                Dim kiert = docType = Hozott OrElse (kenetszam <> "" AndAlso kesz.Contains($"{r("Root")}|{kenetszam}"))
                If Not mind AndAlso Not (If(kiert, kiertekelt, kiertekeletlen)) Then Continue For
                Dim px = r("PXML")
                Dim nev = $"{XmlFunctions.GetXMLAttribute(px, "Record", "CSALADI_NEV")} {XmlFunctions.GetXMLAttribute(px, "Record", "KERESZTNEV")}".Trim()
                Dim taj = XmlFunctions.GetXMLAttribute(px, "Record", "TAJSZAM")
                Dim tipus = If(docType <> "", docType, If(keres, "Cytológiai kérőlap", "Cytológiai dokumentum"))
                If Not String.IsNullOrEmpty(search) AndAlso Not {nev, taj, azon, kenetszam, tipus}.Any(Function(s) s.IndexOf(search, StringComparison.CurrentCultureIgnoreCase) >= 0) Then Continue For
                t.Rows.Add(id, r("Root"), datum.ToString("yyyy.MM.dd"), nev, taj, azon, kenetszam, tipus, If(kiert, "Kiértékelt", "Kiértékeletlen"))
            Next
        End If
        telroZo.Nucleus.NucleusApplication.ShowInJournal(naplo, grid, t)
    End Sub

#End Region

End Class
