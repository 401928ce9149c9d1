' One-off conversion, repair and import routines for the NucleusGP form. Each one asks for a
' Yes/No confirmation, shows the wait cursor, and loads its rows through NucleusApp.DBConn. The
' conversion and repair routines rewrite, update or delete existing rows of the Data table. The
' import routines read staging tables ordered by root and datum, then add Data records,
' Dokumentumok rows or archived files. OpenEmedWorksDialog keeps one MedworksComm window, held in
' NucleusApp.AppForms.
Imports System.IO
Imports System.Text
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Partial Public Class NucleusGP

#Region "Helper functions"
    ''' <summary>
    ''' Turns DiagnozisX, PanaszX, VizsgalatX and TerapiaX rows into Diagnozis, Panasz, Vizsgalat
    ''' and Terapia records. Each row is rewritten in place under its own ID (column 0). Columns 3,
    ''' 4 and 5 pass through unchanged, and column 6 supplies the text.
    ''' </summary>
    Private Sub PraxiDocUtoKonv()
        If MsgBox("Biztos, hogy futattja a konvertálás utófeladatait?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            ' SELECT * is read by column position below, so the column order of Data must match
            ' those indexes.
            Dim TableRek As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE RecordType in ('DiagnozisX','PanaszX','VizsgalatX','TerapiaX')")
            Cursor.Current = Cursors.WaitCursor
            If TableRek IsNot Nothing Then
                Dim xx As IEnumerator = TableRek.Rows.GetEnumerator
                Dim row As DataRow
                Dim s As Object
                While xx.MoveNext
                    row = xx.Current
                    ' s is an Object, so the string comparisons in the branches are late-bound. A
                    ' row whose type matches none of the four is left untouched.
                    s = row.Item(1)
                    If s = "DiagnozisX" Then
                        '<Record ORVOSIVELEMENY="" _ORVOSIVELEMENY="">
                        '  <List Name = "DIAGNOZIS" >
                        '       < ListItem Flag= "" BNO_NEV= "Gasztritisz" BNO= "K29-9" ELL_OK= "3 - Gondozás" />       
                        Dim rek As New DataXml("ORVOSIVELEMENY", "_ORVOSIVELEMENY")
                        ' Each record stores the text twice: plain in the underscore attribute and
                        ' as RTF in the other. The three branches below follow the same pattern.
                        rek.Value("_ORVOSIVELEMENY") = row(6).ToString
                        rek.Value("ORVOSIVELEMENY") = NucleusApp.TextToRtf(row(6).ToString)
                        ' The diagnosis codes come from PraxiDocB, keyed by the value in column 4.
                        ' An empty list still yields an empty DIAGNOZIS list.
                        Dim BNOList As List(Of String) = NucleusApp.DBConn.RunSqlToList(String.Format("SELECT BNO FROM PraxiDocB WHERE RecordID={0}", row(4)))
                        ' The self-closing Record element is opened up so List items can be
                        ' appended. For example, `<Record ORVOSIVELEMENY="x" _ORVOSIVELEMENY="y"
                        ' />` becomes `<Record ORVOSIVELEMENY="x" _ORVOSIVELEMENY="y"><List
                        ' Name="DIAGNOZIS">`.
                        Dim rekXml As String = rek.XML.Replace(" />", "><List Name=""DIAGNOZIS"">")
                        For Each s1 As String In BNOList
                            ' SecurityElement.Escape turns &, <, >, quotes and apostrophes into
                            ' entities, so code and name can sit inside attribute values. ELL_OK
                            ' is the same fixed value for every item.
                            rekXml = rekXml & "<ListItem Flag="""" BNO_NEV=""" & System.Security.SecurityElement.Escape(Lists.GetBNOText(s1)) & """ BNO=""" & System.Security.SecurityElement.Escape(s1) & """ ELL_OK=""3 - Gondozás"" />"
                        Next
                        ' The closing tags here match the opening added by the Replace above.
                        ' Without them the stored XML would be unbalanced.
                        NucleusApp.DBConn.RunSqlUpdtRecord(CLng(row(0)), "Diagnozis", 1, CStr(row(3)), CLng(row(4)), CLng(row(5)), rekXml & "</List></Record>")
                    ElseIf s = "PanaszX" Then
                        '<Record PANASZOK="" _PANASZOK="">
                        Dim rek As New DataXml("PANASZOK", "_PANASZOK")
                        rek.Value("_PANASZOK") = row(6).ToString
                        rek.Value("PANASZOK") = NucleusApp.TextToRtf(row(6).ToString)
                        NucleusApp.DBConn.RunSqlUpdtRecord(CLng(row(0)), "Panasz", 1, CStr(row(3)), CLng(row(4)), CLng(row(5)), rek.XML)
                    ElseIf s = "VizsgalatX" Then
                        '<Record VIZSGALATOK="" _VIZSGALATOK="">
                        Dim rek As New DataXml("VIZSGALATOK", "_VIZSGALATOK")
                        rek.Value("_VIZSGALATOK") = row(6).ToString
                        rek.Value("VIZSGALATOK") = NucleusApp.TextToRtf(row(6).ToString)
                        NucleusApp.DBConn.RunSqlUpdtRecord(CLng(row(0)), "Vizsgalat", 1, CStr(row(3)), CLng(row(4)), CLng(row(5)), rek.XML)
                    ElseIf s = "TerapiaX" Then
                        '<Record TERAPIAK="" _TERAPIAK="">
                        Dim rek As New DataXml("TERAPIAK", "_TERAPIAK")
                        ' The source holds the two-character sequences backslash-r and backslash-n
                        ' as literal text. They are turned into real line breaks before both the
                        ' plain and RTF forms are built.
                        Dim s1 As String = row(6).ToString.Replace("\r\n", vbCrLf)
                        rek.Value("_TERAPIAK") = s1
                        rek.Value("TERAPIAK") = NucleusApp.TextToRtf(s1)
                        NucleusApp.DBConn.RunSqlUpdtRecord(CLng(row(0)), "Terapia", 1, CStr(row(3)), CLng(row(4)), CLng(row(5)), rek.XML)
                    End If
                End While
                ' The table is cleared and disposed here, on every path that loaded one, before
                ' the cursor is reset.
                TableRek.Clear()
                TableRek.Dispose()
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Removes list items with an empty BNO from Gondozasok records. A record whose items all end
    ''' up removed is deleted.
    ''' </summary>
    Private Sub GondListKorr()
        If MsgBox("Biztos, hogy futattja a gondozási listák javítását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            ' In the VB string each doubled quote becomes one quote, so SQL matches BNO="". Only
            ' records holding at least one empty BNO attribute are loaded.
            Dim TableRek As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID,XML FROM Data WHERE RecordType='Gondozasok' AND XML like '%BNO=""""%'")
            Cursor.Current = Cursors.WaitCursor
            If TableRek IsNot Nothing Then
                Dim xx As IEnumerator = TableRek.Rows.GetEnumerator
                While xx.MoveNext
                    Dim row As DataRow = xx.Current
                    Dim TableDiag As DataTable = XmlFunctions.GetXMLAllListItems(CStr(row(1)), "Gondozások")
                    ' Walking backwards keeps RemoveAt from shifting rows not yet checked. With
                    ' four items where item 1 is empty, removing index 1 leaves index 0 still to
                    ' be visited.
                    For i As Integer = TableDiag.Rows.Count - 1 To 0 Step -1
                        If TableDiag.Rows(i).Item("BNO").ToString = "" Then TableDiag.Rows.RemoveAt(i)
                    Next
                    ' With three items of which one is empty, the record is rewritten with two. If
                    ' all three are empty, the Data row is deleted instead.
                    If TableDiag.Rows.Count > 0 Then
                        Dim XmlTeszt As String = XmlFunctions.CreateXMLListFromDataTable(TableDiag, "Gondozások")
                        DataModel.Data.Update(CLng(row(0)), XmlTeszt)
                    Else
                        DataModel.Data.Delete(CLng(row(0)))
                    End If
                End While
                TableRek.Clear()
                TableRek.Dispose()
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub
#End Region

#Region "EMedworks"
    ''' <summary>
    ''' Shows the single EMedworksKomm window. An open one is restored and brought forward;
    ''' otherwise a new one is created.
    ''' </summary>
    Private Sub OpenEmedWorksDialog(ByVal name As String)
        If NucleusApp.AppForms.EMedworksKomm IsNot Nothing Then
            NucleusApp.AppForms.EMedworksKomm.WindowState = FormWindowState.Normal
            NucleusApp.AppForms.EMedworksKomm.BringToFront()
        Else
            ' Only the button and menu names "Btn" and "EMEDW" open the window without a first
            ' constructor argument. Any other name is passed in as that argument.
            If name = "Btn" OrElse name = "EMEDW" Then
                NucleusApp.AppForms.EMedworksKomm = New MedworksComm(Nothing, Nothing)
            Else
                NucleusApp.AppForms.EMedworksKomm = New MedworksComm(name, Nothing)
            End If
            ' Patient searches from the window go to NucleusApp.PatientSearch. Closing it runs
            ' EMedworksCommW_Closed.
            AddHandler NucleusApp.AppForms.EMedworksKomm.SearchForPatient, AddressOf NucleusApp.PatientSearch
            AddHandler NucleusApp.AppForms.EMedworksKomm.FormClosed, AddressOf EMedworksCommW_Closed
            NucleusApp.AppForms.EMedworksKomm.Show()
        End If
    End Sub

#End Region

#Region "Import prg"
    ''' <summary>
    ''' Groups staging lab results by patient root and date, writing one Labor record per group with
    ''' a LABORLIST of test, value and an empty unit.
    ''' </summary>
    Private Sub ImportLabor()
        If MsgBox("Biztos, hogy futattja a laboreredmények importálását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            ' The ORDER BY matters: grouping only compares each row with the previous one, so rows
            ' of a group must be contiguous.
            Dim TableLab As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Lab_Import ORDER BY root, datum")
            ' The starting values make the first row open a new group. Nothing is written for it,
            ' because labTable is still empty.
            Dim lastRoot As Long = 0
            Dim lastDate As Date = Now
            Cursor.Current = Cursors.WaitCursor
            If TableLab IsNot Nothing Then
                Dim labTable As New DataTable
                labTable.Columns.Add("VIZSGALAT", GetType(String))
                labTable.Columns.Add("ERTEK", GetType(String))
                labTable.Columns.Add("MEGYS", GetType(String))

                For Each row As DataRow In TableLab.Rows
                    ' DirectCast needs root to come back as Long and datum as Date; other column
                    ' types throw. For rows (5,d1,A), (5,d1,B), (7,d1,C), the third row writes
                    ' root 5 with A and B, then starts root 7 with C.
                    If lastRoot <> DirectCast(row("root"), Long) Or lastDate <> DirectCast(row("datum"), Date) Then
                        If labTable.Rows.Count > 0 Then
                            Dim xml As String = XmlFunctions.CreateXMLListFromDataTable(labTable, "LABORLIST")
                            ' The record key is the group date as yyyy.MM.dd, and the parent is
                            ' always 0.
                            NucleusApp.DBConn.RunSqlAddRecord("Labor", 1, lastDate.ToString("yyyy.MM.dd"), lastRoot, 0, xml)
                        End If
                        labTable.Rows.Clear()
                        lastRoot = CLng(row("root"))
                        lastDate = CDate(row("datum"))
                    End If
                    labTable.Rows.Add(row("labkod"), row("ertek"), "")
                Next
                ' The last group has no following row to trigger its write, so it is flushed here.
                If labTable.Rows.Count > 0 Then
                    Dim xml As String = XmlFunctions.CreateXMLListFromDataTable(labTable, "LABORLIST")
                    NucleusApp.DBConn.RunSqlAddRecord("Labor", 1, lastDate.ToString("yyyy.MM.dd"), lastRoot, 0, xml)
                End If
                labTable.Clear()
                labTable.Dispose()
                TableLab.Clear()
                TableLab.Dispose()
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Appends each staged vaccination to the patient's top-level Oltasok record (Parent=0). The
    ''' record is created when the patient has none.
    ''' </summary>
    Private Sub ImportOltasok()
        If MsgBox("Biztos, hogy futattja az oltások importálását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Dim TableOlt As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Oltas_Import ORDER BY root, datum")
            Cursor.Current = Cursors.WaitCursor
            If TableOlt IsNot Nothing Then
                Dim oltId As Long
                For Each row As DataRow In TableOlt.Rows
                    ' The record is looked up again for every staging row. A first row that
                    ' creates the record lets later rows of the same root find and update it, so
                    ' entries accumulate.
                    oltId = CLng(NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE Root=" & CStr(CLng(row("Root"))) & " AND RecordType='Oltasok' AND Parent=0"))
                    Dim oltXml As String = NucleusApp.DBConn.GetDataXML("ID=" & oltId)
                    Dim oltTable As DataTable
                    Dim add As Boolean
                    ' add decides between insert and update further down. It is True only when no
                    ' stored XML was found.
                    If String.IsNullOrEmpty(oltXml) Then
                        oltTable = New DataTable
                        oltTable.Columns.Add("DATUM", GetType(String))
                        oltTable.Columns.Add("Oltóanyag", GetType(String))
                        oltTable.Columns.Add("OLT_A_SZ", GetType(String))
                        oltTable.Columns.Add("Megjegyzés", GetType(String))
                        add = True
                    Else
                        oltTable = XmlFunctions.GetXMLAllListItems(oltXml, "OLTASOK")
                        add = False
                    End If
                    ' A stored record whose OLTASOK list gives a table without columns gets the
                    ' four standard columns. add stays False, so that existing record is
                    ' overwritten.
                    If oltTable.Columns.Count = 0 Then
                        oltTable.Dispose()
                        oltTable = New DataTable
                        oltTable.Columns.Add("DATUM", GetType(String))
                        oltTable.Columns.Add("Oltóanyag", GetType(String))
                        oltTable.Columns.Add("OLT_A_SZ", GetType(String))
                        oltTable.Columns.Add("Megjegyzés", GetType(String))
                    End If
                    ' DATUM, Oltóanyag and OLT_A_SZ come from the staging row; Megjegyzés is left
                    ' empty.
                    oltTable.Rows.Add(row("datum"), row("nev"), row("szam"), "")
                    oltXml = XmlFunctions.CreateXMLListFromDataTable(oltTable, "OLTASOK")
                    If add Then
                        NucleusApp.DBConn.RunSqlAddRecord("Oltasok", 1, "Oltások", CLng(row("Root")), 0, oltXml)
                    Else
                        NucleusApp.DBConn.RunSqlUpdtRecord(oltId, "Oltasok", 1, "Oltások", CLng(row("Root")), 0, oltXml)
                    End If
                    oltTable.Clear()
                    oltTable.Dispose()
                Next
                TableOlt.Clear()
                TableOlt.Dispose()
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' For each staged referral, adds a Report record with print fields and a FormData Tovabbkuldes
    ''' record, both under the day's examination sheet. A Dokumentumok row then links the two.
    ''' </summary>
    Private Sub ImportBEU()
        If MsgBox("Biztos, hogy futattja az beutalók importálását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Dim TableLab As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Beu_Import ORDER BY root, datum")
            Dim lastDate As Date
            If TableLab IsNot Nothing Then
                ' Unlike the other imports, the wait cursor is set only once the table has loaded.
                Cursor.Current = Cursors.WaitCursor
                ' betegAdat is reloaded only when the root changes. Because rows are ordered by
                ' root, each patient is fetched once per run of rows.
                Dim betegAdat As New Person
                ' Both DataXml objects are built once and reused. Fields not reassigned inside the
                ' loop keep the constant values set just below.
                Dim beutXml As New DataXml("BEUT_AZON", "TOV_OK", "_TOV_OK", "SURGTOV_OK", "_SURGTOV_OK", "BNO", "BNO_NEV", "TEK", "KGY_KOD", "KGY_NEV", "TOV_ESZK", "_TOV_ESZK", "KT_UT")
                Dim repXml As New DataXml("BETEG_NEVE", "SZUL_HELY", "SZUL_IDO", "INT_AGAZATI_AZON", "TAJ_SZAM", "NAPLOSSZ", "ANYJA_NEVE", "EID", "LAKCIM", "DIAG", "TOV_IR", "TEK", "SURGTXT", "KELTEZES", "text")
                ' Indexed by the value in column 7, so valid indexes run from 0 to 6. Index 0 is
                ' an empty text.
                Dim kondok() As String = {"", "Útiköltség utalvánnyal", "Útiköltség utalvánnyal", "OEP által finanszírozott betegszállító gépjárművel", "Nem térített utazással", "Nem térített utazással", "Utazási Költségtérítési Utalvánnyal"}
                ' Indexed by column 4 minus 6, so source codes 6 to 13 map to indexes 0 to 7. For
                ' example, code 8 gives index 2.
                Dim kondok2() As String = {"Nem történt továbbküldés", "Labor diagnosztika", "Képalkotó diagnosztika", "Egyéb diagnosztika", "Konzílium", "Terápia", "Adminisztratív ok", "Saját labor és eszköz - diagnosztika"}
                Dim beutID As Long
                Dim recId As Long
                Dim recWord As Long
                Dim root As Long
                repXml.Value("INT_AGAZATI_AZON") = NucleusApp.SzolgaltatoAdatok.Azonosito
                repXml.Value("EID") = ""
                repXml.Value("SURGTXT") = ""
                beutXml.Value("SURGTOV_OK") = "Nem sürgős továbbküldés"
                beutXml.Value("_SURGTOV_OK") = "0"
                beutXml.Value("KT_UT") = ""
                For Each row As DataRow In TableLab.Rows
                    root = CLng(row(0))
                    lastDate = CDate(row(2))
                    ' recId is the first VizsgalatiLap karton opened on the referral day, compared
                    ' as a yyyyMMdd string. It is 0 when the query returns Nothing.
                    recId = CLng(If(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT TOP(1) RecordID FROM Kartonok WHERE Root={0} AND [Type]='VizsgalatiLap' AND DateOpen='{1:yyyyMMdd}'", root, lastDate)), 0))
                    If betegAdat.OldID <> root Then betegAdat = Person.GetPerson(root, True)
                    Dim reasonIndex As String = CStr(CInt(row(4)) - 6)
                    Dim bno As String = CStr(row(5))
                    Dim bnoText As String = CStr(row(6))
                    ' Column 6 holds the institution code despite the variable name. Its name is
                    ' looked up with quotes doubled for the SQL literal, falling back to an empty
                    ' string.
                    Dim intNev As String = CStr(If(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT TOP(1) KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='{0}'", bnoText.Replace("'", "''"))), ""))
                    Dim kondokInd As String = CStr(row(7))
                    Dim text As String = CStr(row(9))
                    ' Text that is not already RTF is wrapped in a one-paragraph RTF document, so
                    ' the report always receives RTF.
                    If Not text.StartsWith("{\rtf") Then
                        Dim rtf As New RtfWriter.RtfDocument
                        rtf.addParagraph.AddText(text)
                        text = rtf.render
                    End If
                    repXml.Value("BETEG_NEVE") = betegAdat.Nev
                    repXml.Value("SZUL_HELY") = betegAdat.SzulHely
                    repXml.Value("SZUL_IDO") = betegAdat.SzulDatum.ToString("yyyy.MM.dd")
                    repXml.Value("TAJ_SZAM") = betegAdat.TAJ
                    ' The NAPLOSSZ field comes from the RecordKey of the linked karton record.
                    repXml.Value("NAPLOSSZ") = If(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey FROM DAta WHERE ID={0}", recId)), "")
                    repXml.Value("ANYJA_NEVE") = betegAdat.AnyjaNeve
                    repXml.Value("LAKCIM") = betegAdat.Lakcim
                    repXml.Value("DIAG") = $"{bno} - {Lists.GetBNOText(bno)}"
                    repXml.Value("TOV_IR") = $"{bnoText} - {intNev}"
                    ' The report gets a readable sentence for the territorial flag, while the form
                    ' data below stores the same flag as "True" or "False".
                    repXml.Value("TEK") = IIf(CInt(row(8)) = 1, "Területi ellátásra kötelezett", "Területi ellátásra NEM kötelezett")
                    repXml.Value("KELTEZES") = $"{NucleusApp.SzolgaltatoAdatok.Telepules}, {lastDate:yyyy.MM.dd}"
                    repXml.Value("text") = text
                    beutXml.Value("BEUT_AZON") = row(3)
                    beutXml.Value("TOV_OK") = kondok2(CInt(reasonIndex))
                    ' Underscore fields hold the code or index next to the displayed text, as with
                    ' _SURGTOV_OK and _TOV_ESZK.
                    beutXml.Value("_TOV_OK") = reasonIndex.ToString
                    beutXml.Value("BNO") = bno
                    beutXml.Value("BNO_NEV") = Lists.GetBNOText(bno)
                    beutXml.Value("TEK") = IIf(CInt(row(8)) = 1, "True", "False")
                    beutXml.Value("KGY_KOD") = bnoText
                    beutXml.Value("KGY_NEV") = intNev
                    beutXml.Value("TOV_ESZK") = kondok(CInt(kondokInd))
                    beutXml.Value("_TOV_ESZK") = kondokInd.ToString
                    ' The IDs returned for the Report and FormData records are stored in the
                    ' Dokumentumok row, which links them as one referral document.
                    beutID = NucleusApp.DBConn.RunSqlAddRecord("Report", 1, "Orvosi beutaló", root, recId, repXml.XML)
                    recWord = NucleusApp.DBConn.RunSqlAddRecord("FormData", 1, "Tovabbkuldes", root, recId, beutXml.XML)
                    ' The Description is "code - institution name" with quotes doubled. Created
                    ' and LastUpdated both take the referral date, and Status is 0.
                    NucleusApp.DBConn.RunSqlCmdID($"INSERT INTO Dokumentumok (Root,Parent,Description,ReportRecordID,FormDataRecID,DocType,ReportName,ReportVersion,Status,Created,LastUpdated) Values({root},{recId},'{bnoText.Replace("'", "''")} - {intNev.Replace("'", "''")}',{beutID},{recWord},'Beutaló','rtf_Beut',1,0,'{lastDate:yyyy.MM.dd}','{lastDate:yyyy.MM.dd}')")
                Next
                TableLab.Clear()
                TableLab.Dispose()
                Cursor.Current = Cursors.Arrow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Imports brought-in documents. Rows without an image path become text reports with a
    ''' Dokumentumok row; rows with a path are archived as files.
    ''' </summary>
    Private Sub ImportDocs()
        If MsgBox("Biztos, hogy futattja a dokumentumok importálását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Dim TableLab As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Dok_Import ORDER BY root, datum")
            Cursor.Current = Cursors.WaitCursor
            If TableLab IsNot Nothing Then
                Dim sb As New StringBuilder(256)
                For Each row As DataRow In TableLab.Rows
                    Dim root As Long = CLng(row("root"))
                    Dim desc As String = CStr(row("intezet"))
                    ' Concatenated unquoted into the INSERT below, so ArchiveFile receives SQL
                    ' NULL.
                    Dim archFile As String = "null"
                    Dim repDate As String = DirectCast(row("datum"), Date).ToString("yyyy.MM.dd")
                    Dim recId As Long
                    If Not IsDBNull(row("dok_cim")) AndAlso Not String.IsNullOrEmpty(CStr(row("dok_cim"))) Then
                        desc = desc & " - " & row("dok_cim").ToString
                    End If
                    ' The description is intezet plus " - dok_cim" when a title exists, cut to 120
                    ' characters, then quote-doubled for the SQL literal.
                    desc = Strings.Left(desc, 120).Replace("'", "''")
                    If IsDBNull(row("kep")) Then 'Lelet
                        Dim txt As String = row("lelet").ToString
                        If Not txt.StartsWith("{\rtf") Then
                            Dim rtf As New RtfWriter.RtfDocument
                            rtf.addParagraph.AddText(txt)
                            txt = rtf.render
                        End If
                        ' The report XML is a single Record element whose TEXT attribute holds the
                        ' RTF, escaped by StrToXmlStr.
                        sb.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
                        sb.Append("<Record TEXT=""")
                        sb.Append(XmlFunctions.StrToXmlStr(txt).Replace("'", "''"))
                        sb.Append(""" />")
                        recId = NucleusApp.DBConn.RunSqlAddRecord("Report", 1, "Hozott lelet", root, 0, sb.ToString)
                        ' The builder is shared across rows, so it is emptied right after each
                        ' use.
                        sb.Remove(0, sb.Length)
                        ' Created is today's date and LastUpdated the document date. ReportName
                        ' '__empty' and FormDataRecID 0 mark a report with no form behind it.
                        NucleusApp.DBConn.RunSqlCmdID("INSERT INTO Dokumentumok (Root,Parent,Description,ReportRecordID,FormDataRecID,ArchiveFile,DocType,ReportName,ReportVersion,Status,Created,LastUpdated) Values(" & root.ToString & ",0,'" & desc & "'," & recId.ToString & ",0," & archFile & ",'Hozott lelet','__empty',1,0,'" &
                                                    Date.Today.ToString("yyyy.MM.dd") & "','" & repDate & "')")
                    Else
                        Dim archiveFile As String = row("kep").ToString
                        ' Rows whose file does not exist on disk are skipped, with no record
                        ' written.
                        If File.Exists(archiveFile) Then
                            NucleusApp.AddFileToArchive(root, 0, archiveFile, "Hozott lelet", desc, repDate, 0)
                        End If
                    End If
                Next
                TableLab.Clear()
                TableLab.Dispose()
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Archives each existing staged file. The intezet column is passed in the argument position
    ''' where ImportDocs passes "Hozott lelet", and dok_cim is used as the description. Rows without
    ''' a file on disk are skipped.
    ''' </summary>
    Private Sub ImportDocsMM()
        If MsgBox("Biztos, hogy futattja a dokumentumok importálását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Dim TableLab As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Dok_Import ORDER BY root, datum")
            Cursor.Current = Cursors.WaitCursor
            If TableLab IsNot Nothing Then
                For Each row As DataRow In TableLab.Rows
                    Dim root As Long = CLng(row("root"))
                    Dim archiveFile As String = row("kep").ToString
                    Dim repDate As String = DirectCast(row("datum"), Date).ToString("yyyy.MM.dd")
                    If File.Exists(archiveFile) Then
                        NucleusApp.AddFileToArchive(root, 0, row("kep").ToString, row("intezet").ToString, row("dok_cim").ToString, repDate, 0)
                    End If
                Next
                TableLab.Clear()
                TableLab.Dispose()
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Does the same work as ImportDocsMM, on the same __Dok_Import staging table and with the same
    ''' archive arguments.
    ''' </summary>
    Private Sub ImportDocsSZ()
        If MsgBox("Biztos, hogy futattja a dokumentumok importálását?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Dim TableLab As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM __Dok_Import ORDER BY root, datum")
            Cursor.Current = Cursors.WaitCursor
            If TableLab IsNot Nothing Then
                For Each row As DataRow In TableLab.Rows
                    Dim root As Long = CLng(row("root"))
                    Dim archiveFile As String = row("kep").ToString
                    Dim repDate As String = DirectCast(row("datum"), Date).ToString("yyyy.MM.dd")
                    If File.Exists(archiveFile) Then
                        NucleusApp.AddFileToArchive(root, 0, row("kep").ToString, row("intezet").ToString, row("dok_cim").ToString, repDate, 0)
                    End If
                Next
                TableLab.Clear()
                TableLab.Dispose()
            End If
            Cursor.Current = Cursors.Arrow
        End If
    End Sub
#End Region

End Class
