Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The popup of an EÜ indication point field of a drug proposal document: it lists the
    ''' indication points (PUPHAX_KATEGTAM.KIHI, with the subsidy category) valid today for the
    ''' product written in the document's GYSZ field of the same number (a field ending in 2: GYSZ2), or for
    ''' every product when that field is empty. The points ticked (or the one double-clicked)
    ''' are written into the field, joined by "; ". The popup stays open until a pick or Escape.
    ''' </summary>
    Public Class EUPontKereso
        Inherits UserControl

        Private ReadOnly _doc As RTFDocument
        Private ReadOnly _field As String
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .CheckBoxes = True, .HideSelection = False}

        ''' <summary>The popup of the text field <paramref name="fieldName"/> of <paramref name="doc"/>.</summary>
        Public Sub New(doc As RTFDocument, fieldName As String)
            _doc = doc
            _field = If(fieldName, "")
            Size = New Size(460, 280)
            _list.Columns.Add("EÜ pont", 160)
            _list.Columns.Add("Kategória", 80)
            _list.Columns.Add("Termék", 200)
            Dim ok As New Button With {.Text = "Beírás", .Dock = DockStyle.Bottom}
            AddHandler ok.Click, Sub() Apply(_list.CheckedItems.Cast(Of ListViewItem)())
            AddHandler _list.ItemActivate, Sub() Apply(_list.SelectedItems.Cast(Of ListViewItem)())
            AddHandler _list.KeyDown, Sub(s, e) If e.KeyCode = Keys.Escape Then FieldHistoryCtl.ClosePopup(Me)
            Controls.Add(_list)
            Controls.Add(ok)
            Fill()
            ActiveControl = _list
        End Sub

        ''' <summary>The product of the field's row: GYSZ with the field name's trailing digits.</summary>
        Private Function Termek() As String
            If _doc Is Nothing Then Return ""
            Dim n = New String(_field.Reverse().TakeWhile(AddressOf Char.IsDigit).Reverse().ToArray())
            Return _doc.GetTextField("GYSZ" & n).Trim()
        End Function

        Private Sub Fill()
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing OrElse Not db.IsTableExists("PUPHAX_KATEGTAM") Then Return
            Dim nev = Termek()
            Dim dt = db.DBClient.RunSqlToTable("SELECT DISTINCT K.KIHI, K.KATEGORIA, T.NEV FROM PUPHAX_TERMEK T INNER JOIN PUPHAX_TAMALAP A ON A.TERMEK_ID=T.ID_TERMEK " &
                                               "INNER JOIN PUPHAX_KATEGTAM K ON K.TAMALAP_ID=A.ID_TAMALAP WHERE K.KIHI IS NOT NULL AND K.KIHI<>'' AND A.ERV_VEGE>=@Ma AND T.ERV_VEGE>=@Ma " &
                                               "AND (@Nev='' OR T.NEV=@Nev) ORDER BY K.KIHI, T.NEV", "@Ma", Date.Today, "@Nev", nev)
            If dt Is Nothing Then Return
            ' The points already in the field come ticked.
            Dim megvan = _doc.GetTextField(_field).Split(";"c).Select(Function(p) p.Trim()).ToList()
            _list.BeginUpdate()
            For Each r As DataRow In dt.Rows
                Dim it As New ListViewItem({CStr(r(0)).Trim(), CStr(r(1)), CStr(r(2))})
                it.Checked = megvan.Contains(it.Text)
                _list.Items.Add(it)
            Next
            _list.EndUpdate()
        End Sub

        Private Sub Apply(items As IEnumerable(Of ListViewItem))
            Dim pontok = items.Select(Function(i) i.Text).Distinct().ToList()
            If pontok.Count = 0 OrElse _doc Is Nothing Then Return
            _doc.SetTextField(_field, String.Join("; ", pontok))
            FieldHistoryCtl.ClosePopup(Me)
        End Sub

    End Class

End Namespace
