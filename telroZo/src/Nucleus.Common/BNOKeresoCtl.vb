Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The BNO (ICD-10) search popup of a field: what is typed is searched in the BNO table by
    ''' code and by name; a double click or Enter on a line puts the code into the field and the
    ''' name into the field that the popup names (its window's Tag, e.g. "BNO_Nev"), or, in a
    ''' report document, into its BNO and BNO_NEV text fields.
    ''' </summary>
    Partial Public Class BNOKeresoCtl
        Inherits UserControl

        Private ReadOnly _target As Control
        Private ReadOnly _search As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}

        ''' <summary>The search popup of the field.</summary>
        ''' <param name="target">The BNO field (or the report document).</param>
        Public Sub New(target As Control)
            _target = target
            Size = New Size(520, 300)
            _list.Columns.Add("BNO", 70)
            _list.Columns.Add("Megnevezés", 420)
            Controls.Add(_list)
            Controls.Add(_search)
            AddHandler _search.TextChanged, Sub() Search(_search.Text)
            AddHandler _search.KeyDown, Sub(s, e) FieldHistoryCtl.SearchBoxKeys(Me, _list, AddressOf Pick, e)
            AddHandler _list.ItemActivate, Sub() Pick()
            ActiveControl = _search
            If TypeOf target Is TextBoxBase AndAlso target.Text.Trim() <> "" Then _search.Text = target.Text.Trim()
        End Sub

        ''' <summary>Lists the codes starting with the text and the names containing it (at most 200), without the chapter and category rows (JEL 'FCS', 'ACS').</summary>
        Private Sub Search(text As String)
            _list.BeginUpdate()
            _list.Items.Clear()
            Dim t = text.Trim()
            If t.Length > 0 Then
                Dim dt = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable("SELECT TOP (200) BNO, NEV FROM BNO WHERE (BNO LIKE @Kod OR NEV LIKE @Nev) AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO", "@Kod", t.ToUpperInvariant() & "%", "@Nev", "%" & t & "%")
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        _list.Items.Add(New ListViewItem({CStr(r(0)), If(IsDBNull(r(1)), "", CStr(r(1)))}))
                    Next
                End If
            End If
            _list.EndUpdate()
        End Sub

        Private Sub Pick()
            If _list.SelectedItems.Count = 0 OrElse _target Is Nothing Then Return
            Dim code = _list.SelectedItems(0).Text, name = _list.SelectedItems(0).SubItems(1).Text
            Dim nameField = If(TryCast(FieldHistoryCtl.PopupHost(Me)?.Tag, String), "")
            If TypeOf _target Is TextBoxBase OrElse TypeOf _target Is ComboBox OrElse _target.GetType().GetMethod("SetTextField") Is Nothing Then
                _target.Text = code
                If nameField <> "" AndAlso _target.Parent IsNot Nothing Then
                    Dim found = _target.Parent.Controls.Find(nameField, True)
                    If found.Length > 0 Then found(0).Text = name
                End If
            Else
                Dim doc As Object = _target
                doc.SetTextField("BNO", code)
                doc.SetTextField("BNO_NEV", name)
            End If
            FieldHistoryCtl.ClosePopup(Me)
        End Sub

    End Class

End Namespace
