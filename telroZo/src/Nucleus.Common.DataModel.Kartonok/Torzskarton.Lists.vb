Imports telroZo.Common.Models
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class Torzskarton

        ''' <summary>The general allergies (XMLSD rows 'AL' with KEY "A").</summary>
        Public ReadOnly Property Allergiak As New RecordList
        ''' <summary>The drug allergies (XMLSD rows 'AL' with KEY "G").</summary>
        Public ReadOnly Property GyAllergiak As New RecordList
        ''' <summary>The chronic diseases (DIAG rows 'K').</summary>
        Public ReadOnly Property KronBetegsegek As New RecordList
        ''' <summary>The past diseases (DIAG rows 'A').</summary>
        Public ReadOnly Property KorBetegsegek As New RecordList
        ''' <summary>The vaccinations (XMLSD rows 'OL').</summary>
        Public ReadOnly Property Oltasok As New RecordList
        ''' <summary>The attendances: the patient's exam sheets, sent to the eKatalógus ("KS").</summary>
        Public ReadOnly Property Megjelenesek As New RecordList
        ''' <summary>The patient's permanent medication.</summary>
        Public ReadOnly Property AllGyogyszerek As New RecordList
        ''' <summary>The patient's documents.</summary>
        Public ReadOnly Property Dokumentumok As New RecordList

        ''' <summary>The card's record ID (Kartonok.RecordID; 0 while it is not saved).</summary>
        Public Property ID As Long

        ''' <summary>The card got its record ID on its first saving.</summary>
        Public Sub UpdateId(newID As Long)
            ID = newID
        End Sub

        ''' <summary>
        ''' The patient's allergies into the two tables (Nothing: the ones shown before): drug
        ''' allergies (KEY "G") and general ones, from the XMLSD rows 'AL' (&lt;Record ALLERGEN
        ''' REAKCIO MEGJEGYZES/&gt;); the EESZT mark follows the profile task ("PA").
        ''' </summary>
        Public Sub LoadAllergiak(gyTable As nedTableView, altTable As nedTableView)
            Dim gy As New List(Of RecordView), alt As New List(Of RecordView)
            Dim dt = KartonData.Db.RunSqlToTable("SELECT XID, [KEY], [XML] FROM XMLSD WHERE PID=@PID AND XTY='AL' ORDER BY XID", "@PID", Root)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    Dim x As New DataXml(KartonData.Txt(r("XML")))
                    Dim csop = KartonData.Txt(r("KEY")).Trim()
                    Dim rec As New AllergRec(csop, CStr(x("ALLERGEN")), CStr(x("REAKCIO")), "", CStr(x("MEGJEGYZES"))) With {.ID = CLng(r("XID"))}
                    KartonData.SetMark(rec, KartonData.EESZTMark("PA", rec.ID, "+", "?"))
                    If csop = "G" Then gy.Add(rec) Else alt.Add(rec)
                Next
            End If
            GyAllergiak.Show(gy, gyTable)
            Allergiak.Show(alt, altTable)
        End Sub

        ''' <summary>The patient's DIAG rows of one kind as disease records; the EESZT mark follows the profile task.</summary>
        Private Function Diags(tipus As String, taskType As String) As List(Of RecordView)
            Dim list As New List(Of RecordView)
            Dim dt = KartonData.Db.RunSqlToTable("SELECT DID, BNO, BNT, DTM, CMT FROM DIAG WHERE PID=@PID AND DGT=@DGT ORDER BY DTM, DID", "@PID", Root, "@DGT", tipus)
            If dt Is Nothing Then Return list
            For Each r As DataRow In dt.Rows
                Dim rec As New BetegsegRec(CLng(r("DID")), KartonData.Txt(r("BNO")).Trim(), KartonData.Txt(r("BNT")), KartonData.Txt(r("DTM")), KartonData.Txt(r("CMT")))
                KartonData.SetMark(rec, KartonData.EESZTMark(taskType, rec.ID, "+", "?"))
                list.Add(rec)
            Next
            Return list
        End Function

        ''' <summary>The chronic ("PB") and past ("PK") diseases into the two tables (Nothing: the ones shown before).</summary>
        Public Sub LoadDiags(kronTable As nedTableView, korTable As nedTableView)
            KronBetegsegek.Show(Diags("K", "PB"), kronTable)
            KorBetegsegek.Show(Diags("A", "PK"), korTable)
        End Sub

        ''' <summary>Every vaccination of the patient (XMLSD rows 'OL'), oldest first, into the table (Nothing: the one shown before).</summary>
        Public Sub LoadOltasok(table As nedTableView)
            Dim list As New List(Of RecordView)
            Dim dt = KartonData.Db.RunSqlToTable("SELECT XID, [XML] FROM XMLSD WHERE PID=@PID AND XTY='OL' ORDER BY XID", "@PID", Root)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    list.Add(VizsgalatiLap.ReadOltas(CLng(r("XID")), KartonData.Txt(r("XML"))))
                Next
            End If
            Oltasok.Show(list.OrderBy(Function(o) CType(o, OltasRec).Datum).ToList(), table)
        End Sub

        ''' <summary>
        ''' The attendances into the table (Nothing: the one shown before), newest first: the
        ''' patient's cases (Kartonok other than the master card: exam sheets, imaging, care,
        ''' screening, cytology, physiotherapy, nurse-log entries; ID the case, Tipus its form's
        ''' title, its reason of care and first diagnosis) and rapid antigen tests (Data 'RAT'; ID the record's ID negated);
        ''' <paramref name="osszes"/> False keeps those of the last year. The EESZT mark follows the
        ''' eKatalógus entry ("KS") of a case and the report ("RT") of a test.
        ''' </summary>
        Public Sub LoadMegjelenesek(table As nedTableView, Optional osszes As Boolean = False)
            Dim list As New List(Of Tuple(Of Date, RecordView))
            Dim from = Today.AddYears(-1)
            Dim cases = KartonData.Db.RunSqlToTable("SELECT K.RecordID, K.Type, K.DateOpen, D.Created, D.RecordKey, D.XML, G.XML AS DiagXML FROM Kartonok K LEFT JOIN Data D ON D.ID=K.RecordID " &
                                                    "LEFT JOIN Data G ON G.ID=(SELECT MIN(ID) FROM Data WHERE Root=K.RecordID AND RecordType='Diagnozis') " &
                                                    "WHERE K.Root=@Root AND K.Type NOT LIKE 'Törzskarton%' AND K.Type<>'AmbulansBetegKarton'" & If(osszes, "", " AND K.DateOpen>=@From"), "@Root", Root, "@From", from.ToString("yyyyMMdd"))
            Dim titles As New Dictionary(Of String, String)
            For Each r As DataRow In If(cases?.Rows, New DataTable().Rows)
                Dim tipus = KartonData.Txt(r("Type"))
                If Not titles.ContainsKey(tipus) Then
                    Dim form = KartonData.Txt(KartonData.Db.RunParametricScalar("SELECT R.XML FROM Config C INNER JOIN Resources R ON R.ResourceType='nedForm' AND R.ResourceName=C.ResourceName AND R.Version=C.Version WHERE C.ConfigPar=@T", "@T", tipus))
                    titles(tipus) = If(form = "", tipus, If(XElement.Parse(form).@Text, tipus))
                End If
                Dim d = If(TypeOf r("Created") Is Date, CDate(r("Created")), Date.ParseExact(KartonData.Txt(r("DateOpen")).PadRight(8, "0"c).Substring(0, 8), "yyyyMMdd", Nothing))
                Dim rec As New MegjelenesRec With {.ID = CLng(r("RecordID")), .Datum = New FieldView(d.ToString("yyyy.MM.dd HH:mm")), .Tipus = New FieldView(titles(tipus)), .Naplosorszam = New FieldView(KartonData.Txt(r("RecordKey"))),
                                                   .EllatasOka = New FieldView(XmlFunctions.GetXMLAttribute(KartonData.Txt(r("XML")), "ELL_OK"))}
                Dim diag = KartonData.Txt(r("DiagXML"))
                If diag <> "" Then rec.Diagnozis.Value = XmlFunctions.GetXMLListFirstItemFormatted(diag, "DIAGNOZIS", "{0} - {1}", "BNO", "BNO_NEV")
                KartonData.SetMark(rec, KartonData.EESZTMark("KS", rec.ID, "", "+"))
                list.Add(Tuple.Create(d, CType(rec, RecordView)))
            Next
            Dim tests = KartonData.Db.RunSqlToTable("SELECT ID, Created, XML FROM Data WHERE Root=@Root AND RecordType='RAT'" & If(osszes, "", " AND Created>=@From"), "@Root", Root, "@From", from)
            For Each r As DataRow In If(tests?.Rows, New DataTable().Rows)
                Dim d = CDate(r("Created"))
                Dim rec As New MegjelenesRec With {.ID = -CLng(r("ID")), .Datum = New FieldView(d.ToString("yyyy.MM.dd HH:mm")), .Tipus = New FieldView("CoVid gyorsteszt"),
                                                   .Eredmeny = New FieldView(XmlFunctions.GetXMLAttribute(KartonData.Txt(r("XML")), "EREDMENY"))}
                KartonData.SetMark(rec, KartonData.EESZTMark("RT", CLng(r("ID")), "", "+"))
                list.Add(Tuple.Create(d, CType(rec, RecordView)))
            Next
            Megjelenesek.Show(list.OrderByDescending(Function(t) t.Item1).ThenByDescending(Function(t) t.Item2.ID).Select(Function(t) t.Item2).ToList(), table)
        End Sub

        ''' <summary>A care (gondozás) of the patient: a DIAG row of kind 'G' (ID = DID), its comment "kind|start|end".</summary>
        Public Class GondozasRec
            Inherits RecordView

            ''' <summary>The BNO code of the care.</summary>
            Public Property BNO As FieldView
            ''' <summary>The name of the disease.</summary>
            Public Property BNO_NEV As FieldView
            ''' <summary>The kind of care.</summary>
            Public Property Gondozas As FieldView
            ''' <summary>The day the care began (the DIAG day when the comment has none).</summary>
            Public Property Kezdete As FieldView
            ''' <summary>The day the care ended ("" while it goes on).</summary>
            Public Property Vege As FieldView
        End Class

        ''' <summary>The patient's cares (gondozások).</summary>
        Public ReadOnly Property Gondozasok As New RecordList

        ''' <summary>
        ''' The patient's cares into the table (Nothing: the one shown before): the DIAG rows of
        ''' kind 'G', oldest first, the comment "kind|start|end" split into its columns.
        ''' </summary>
        Public Sub LoadGondozasok(table As nedTableView)
            Dim list As New List(Of RecordView)
            Dim dt = KartonData.Db.RunSqlToTable("SELECT DID, BNO, BNT, DTM, CMT FROM DIAG WHERE PID=@PID AND DGT='G' ORDER BY DTM, DID", "@PID", Root)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    Dim parts = (KartonData.Txt(r("CMT")) & "||").Split("|"c)
                    list.Add(New GondozasRec With {.ID = CLng(r("DID")), .BNO = New FieldView(KartonData.Txt(r("BNO")).Trim()), .BNO_NEV = New FieldView(KartonData.Txt(r("BNT"))),
                             .Gondozas = New FieldView(parts(0)), .Kezdete = New FieldView(If(parts(1).Trim() <> "", parts(1), KartonData.Txt(r("DTM")))), .Vege = New FieldView(parts(2))})
                Next
            End If
            Gondozasok.Show(list, table)
        End Sub

        ''' <summary>
        ''' Saves the cares of the card's table (a row typed in is a new care, a shown one is rewritten,
        ''' one taken off the table deleted) as DIAG rows of kind 'G', the comment "kind|start|end".
        ''' </summary>
        Private Sub SaveGondozasok()
            If Gondozasok.Table Is Nothing Then Return
            Dim db = KartonData.Db
            Dim lv = Gondozasok.Table.TableControl
            Dim cell = Function(it As ListViewItem, col As String) As String
                           Dim i = lv.ColumnIndexOf(col)
                           Return If(i >= 0 AndAlso i < it.SubItems.Count, it.SubItems(i).Text.Trim(), "")
                       End Function
            Dim kept As New List(Of Long)
            For Each it As ListViewItem In lv.Items
                If cell(it, "Gondozas") = "" AndAlso cell(it, "BNO") = "" Then Continue For
                Dim d As New Diag("G", cell(it, "BNO")) With {.BNONev = cell(it, "BNO_NEV"), .Felfedezve = cell(it, "Kezdete"),
                    .Megjegyzes = $"{cell(it, "Gondozas")}|{cell(it, "Kezdete")}|{cell(it, "Vege")}"}
                Dim rec = TryCast(it.Tag, GondozasRec)
                If rec IsNot Nothing AndAlso rec.ID > 0 Then
                    db.RunParametricSql("UPDATE DIAG SET BNO=@BNO, BNT=@BNT, DTM=@DTM, CMT=@CMT, RCH=@Now WHERE DID=@DID",
                                        "@BNO", d.BNO, "@BNT", d.BNONev, "@DTM", d.Felfedezve, "@CMT", d.Megjegyzes, "@Now", Date.Now, "@DID", rec.ID)
                    kept.Add(rec.ID)
                ElseIf d.Save(Root, 0) Then
                    kept.Add(d.ID)
                End If
            Next
            For Each x In db.RunSqlToList("SELECT DID FROM DIAG WHERE PID=@PID AND DGT='G'", "@PID", Root).Select(Function(v) CLng(v)).Where(Function(v) Not kept.Contains(v))
                db.RunParametricSql("DELETE FROM DIAG WHERE DID=@DID", "@DID", x)
            Next
            LoadGondozasok(Nothing)
        End Sub

        ''' <summary>The patient's permanent medication into the table (Nothing: the one shown before).</summary>
        Public Sub LoadAllGyogyszerLista(table As nedTableView)
            AllGyogyszerek.Show(KartonData.Gyogyszerek("R.Root=@Root AND R.Type='A' AND R.Status=0 AND R.ToID IS NULL", "@Root", Root), table)
        End Sub

        ''' <summary>The patient's documents chosen by <paramref name="filter"/> ("Minden…" or "" all, else a type) into the table.</summary>
        Public Sub LoadDokumentumok(table As nedTableView, Optional filter As String = "")
            Dokumentumok.Show(KartonData.Dokumentumok(Root, 0, filter), table)
            If table IsNot Nothing Then table.Reload = Sub(pick) LoadDokumentumok(table, pick)
        End Sub

        ''' <summary>
        ''' Saves what the card's lists hold besides its panels: the allergies (new ones added,
        ''' the others rewritten, those taken off a shown table deleted), the cares and the workplace panel.
        ''' </summary>
        Public Sub SaveAll()
            If Root <= 0 Then Return
            Dim db = KartonData.Db
            For Each lst In {GyAllergiak, Allergiak}
                If lst.Table Is Nothing Then Continue For
                Dim kept As New List(Of Long)
                For Each rec In lst.Records.OfType(Of AllergRec)()
                    Dim xml = New XElement("Record", New XAttribute("ALLERGEN", rec.Allergen.ToString()), New XAttribute("REAKCIO", rec.Reakcio.ToString()),
                                           New XAttribute("MEGJEGYZES", rec.Megjegyzes.ToString())).ToString(SaveOptions.DisableFormatting)
                    If rec.ID > 0 Then
                        db.RunParametricSql("UPDATE XMLSD SET [XML]=@XML, RCH=@Now WHERE XID=@XID", "@XML", xml, "@Now", Date.Now, "@XID", rec.ID)
                    Else
                        Dim xid = db.RunSqlCmdID("INSERT INTO XMLSD (PID, XTY, [REF], [KEY], [XML], RCR, RCH) VALUES (@PID, 'AL', 0, @KEY, @XML, @Now, @Now)",
                                                 "@PID", Root, "@KEY", If(lst Is GyAllergiak, "G", "A"), "@XML", xml, "@Now", Date.Now)
                        ' An allergy taken over from the eProfile ("X") is kept as sent there.
                        Dim atvett = rec.EESZT.Value.ToString() = "X"
                        If xid > 0 AndAlso atvett Then Global.telroZo.Nucleus.EESZT.EESZTService.SetTaskSent("PA", xid, Nothing)
                        If xid > 0 Then rec.ID = xid : rec.EESZT.Value = If(atvett, "X", "+")
                    End If
                    If rec.ID > 0 Then kept.Add(rec.ID)
                Next
                Dim old = db.RunSqlToList("SELECT XID FROM XMLSD WHERE PID=@PID AND XTY='AL' AND [KEY]=@KEY", "@PID", Root, "@KEY", If(lst Is GyAllergiak, "G", "A"))
                For Each x In old.Select(Function(s) CLng(s)).Where(Function(v) Not kept.Contains(v))
                    db.RunParametricSql("DELETE FROM XMLSD WHERE XID=@XID", "@XID", x)
                Next
                lst.Table.RefreshTable()
            Next
            SaveGondozasok()
            SaveMunkahely()
        End Sub

    End Class

End Namespace
