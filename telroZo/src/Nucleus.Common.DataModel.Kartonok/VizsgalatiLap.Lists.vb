Imports telroZo.Common.Models
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>The sheet's window (given by <see cref="Init"/>).</summary>
        Public ReadOnly Property Form As nedForm

        ''' <summary>The patient's permanent medication as of the sheet.</summary>
        Public ReadOnly Property AllGyogyszerek As New RecordList
        ''' <summary>The acute prescriptions written on the sheet.</summary>
        Public ReadOnly Property AkutGyogyszerek As New RecordList
        ''' <summary>The vaccinations given on the sheet (new ones are saved by <see cref="SaveAll"/>).</summary>
        Public ReadOnly Property BeadottOltasok As New RecordList
        ''' <summary>The referrals written on the sheet.</summary>
        Public ReadOnly Property Tovabbkuldesek As New RecordList
        ''' <summary>The documents shown on the sheet.</summary>
        Public ReadOnly Property Dokumentumok As New RecordList

        ''' <summary>Ties the sheet to its window; a saved window gives the sheet its record ID.</summary>
        Public Sub Init(frm As nedForm)
            _Form = frm
            If ID <= 0 AndAlso frm IsNot Nothing AndAlso frm.RecID > 0 Then ID = frm.RecID
        End Sub

        ''' <summary>
        ''' The patient's permanent medication (Receptek type 'A', Status 0) into
        ''' <paramref name="table"/> (Nothing: the table shown before): with <paramref name="refID"/>
        ''' 0 the current list, otherwise the list as it was on the sheet <paramref name="refID"/>
        ''' (taken on by then, not yet stopped).
        ''' </summary>
        Public Sub LoadAllGyogyszerLista(table As nedTableView, Optional refID As Long = 0)
            Dim recs = If(refID > 0,
                KartonData.Gyogyszerek("R.Root=@Root AND R.Type='A' AND R.Status=0 AND (R.FromID IS NULL OR R.FromID<=@Ref) AND (R.ToID IS NULL OR R.ToID>@Ref)", "@Root", Root, "@Ref", refID),
                KartonData.Gyogyszerek("R.Root=@Root AND R.Type='A' AND R.Status=0 AND R.ToID IS NULL", "@Root", Root))
            AllGyogyszerek.Show(recs, table)
        End Sub

        ''' <summary>The acute prescriptions written on the sheet (Receptek rows with it as Parent but its therapy rows, type 'A' with Status 0) into the table (Nothing: the one shown before).</summary>
        Public Sub LoadAkutGyogyszerLista(table As nedTableView)
            AkutGyogyszerek.Show(KartonData.Gyogyszerek("R.Parent=@Parent AND (R.Type<>'A' OR R.Status<>0)", "@Parent", ID), table)
        End Sub

        ''' <summary>
        ''' The referrals of the sheet into the table (Nothing: the one shown before, else the
        ''' _TOVABBKULDESEK table of the sheet's open window, or its list, filled as CO fills it on opening): its documents
        ''' whose form data key starts with "Tovabbkuld", with their day, reason and institution; the
        ''' EESZT mark follows the eBeutaló task ("BS").
        ''' </summary>
        Public Sub LoadTovkuldLista(table As nedTableView)
            Dim panel As nedFormPanel = Nothing
            If table Is Nothing AndAlso Tovabbkuldesek.Table Is Nothing Then
                Dim frm = TryCast(If(Form, NucleusApplication.NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, ID)), Control)
                table = TryCast(frm?.Controls.Find("_TOVABBKULDESEK", True).FirstOrDefault(), nedTableView)
                If table Is Nothing Then panel = TryCast(frm, nedForm)?.FindPanel("TOVABBKULDESEK")
            End If
            Dim list As New List(Of RecordView), dt As New DataTable
            For Each c In {"ID", "Továbbküldés oka", "Beut. azonosítója", "BNO", "Diagnózis", "Tov.küld iránya", "Tov.küld eszköze"}
                dt.Columns.Add(c)
            Next
            Dim rows = If(ID > 0, KartonData.Db.RunSqlToTable("SELECT D1.ID, D1.Created, D2.XML FROM Dokumentumok D1 INNER JOIN Data D2 ON D1.FormDataRecID=D2.ID WHERE D2.RecordKey LIKE 'Tovabbkuld%' AND D1.Parent=@Parent ORDER BY D2.Created", "@Parent", ID), Nothing)
            For Each r As DataRow In If(rows?.Rows.Cast(Of DataRow)(), Enumerable.Empty(Of DataRow)())
                Dim x = KartonData.Txt(r("XML"))
                Dim rec As New TovkuldesRec With {.ID = CLng(r("ID")), .Datum = New FieldView(r("Created")),
                    .Ok = New FieldView(XmlFunctions.GetXMLAttribute(x, "TOV_OK")), .Intezmeny = New FieldView(XmlFunctions.GetXMLAttribute(x, "KGY_NEV"))}
                KartonData.SetMark(rec, KartonData.EESZTMark("BS", rec.ID, "", "+"))
                list.Add(rec)
                dt.Rows.Add(rec.ID, rec.Ok.Value, XmlFunctions.GetXMLAttribute(x, "BEUT_OK"), XmlFunctions.GetXMLAttribute(x, "BNO"), XmlFunctions.GetXMLAttribute(x, "BNO_NEV"),
                            XmlFunctions.GetXMLFormatted(x, "{0} - {1}", "KGY_KOD", "KGY_NEV"), XmlFunctions.GetXMLAttribute(x, "TOV_ESZK"))
            Next
            Tovabbkuldesek.Show(list, table)
            panel?.PopulateListview("_TOVABBKULDESEK", dt)
        End Sub

        ''' <summary>The patient's documents (those under <see cref="PID"/>) chosen by <paramref name="filter"/> ("A vizs…" the sheet's, "Minden…" or "" all, else a type) into the table.</summary>
        Public Sub LoadDokumentumok(table As nedTableView, Optional filter As String = "")
            Dokumentumok.Show(KartonData.Dokumentumok(PID, ID, filter), table)
            If table IsNot Nothing Then table.Reload = Sub(pick) LoadDokumentumok(table, pick)
        End Sub

        ''' <summary>
        ''' The vaccinations given on the sheet (XMLSD rows 'OL' of the patient with the sheet as
        ''' REF) into the table; the EESZT mark follows the profile task ("PO").
        ''' </summary>
        Public Sub LoadOltasLista(table As nedTableView)
            Dim list As New List(Of RecordView)
            If ID > 0 Then
                Dim dt = KartonData.Db.RunSqlToTable("SELECT XID, [XML] FROM XMLSD WHERE PID=@PID AND XTY='OL' AND [REF]=@REF ORDER BY XID", "@PID", Root, "@REF", ID)
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        list.Add(ReadOltas(CLng(r("XID")), KartonData.Txt(r("XML"))))
                    Next
                End If
            End If
            BeadottOltasok.Show(list, table)
        End Sub

        ''' <summary>A vaccination record from its XMLSD row.</summary>
        Friend Shared Function ReadOltas(xid As Long, xml As String) As OltasRec
            Dim x As New DataXml(xml)
            Dim d As Date
            If Not Date.TryParse(CStr(x("DATUM")), d) Then d = Date.Today
            Dim rec As New OltasRec(CStr(xid), CStr(x("Oltóanyag")), CStr(x("OLT_A_SZ")), d, "", CStr(x("Megjegyzés")))
            KartonData.SetMark(rec, KartonData.EESZTMark("PO", xid, "", "?"))
            Return rec
        End Function

        ''' <summary>
        ''' Saves what the sheet's lists hold besides its panels: the vaccinations (new and changed
        ''' ones written, those marked for deletion removed) and the basic status panel.
        ''' </summary>
        Public Overrides Sub SaveAll()
            If ID <= 0 Then Return
            For Each rec In BeadottOltasok.Records.OfType(Of OltasRec)().ToList()
                If rec.MarkedForDelete Then
                    If rec.ID > 0 Then KartonData.Db.RunParametricSql("DELETE FROM XMLSD WHERE XID=@XID AND XTY='OL'", "@XID", rec.ID)
                    BeadottOltasok.Records.Remove(rec)
                Else
                    rec.Save(Root, ID)
                End If
            Next
            BeadottOltasok.Table?.RefreshTable()
            SaveStatusLap()
            SaveCoVidRec()
        End Sub

    End Class

End Namespace
