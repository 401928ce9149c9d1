Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The ISO code search popup of a medical-aid proposal document: the valid PUPHAX products
    ''' (PUPHAX_TERMEK) that have an ISO code, searched by code and by name; a double click or
    ''' Enter puts the ISO code into the document's ISO field and the product name into ISONEV.
    ''' </summary>
    Public Class ISOKereso
        Inherits UserControl

        Private ReadOnly _doc As RTFDocument
        Private ReadOnly _search As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}

        ''' <summary>The popup of document <paramref name="doc"/>, searching for its ISO field's text.</summary>
        Public Sub New(doc As RTFDocument)
            _doc = doc
            Size = New Size(560, 300)
            _list.Columns.Add("ISO", 110)
            _list.Columns.Add("Termék", 420)
            Controls.Add(_list)
            Controls.Add(_search)
            AddHandler _search.TextChanged, Sub() Search(_search.Text)
            AddHandler _search.KeyDown, Sub(s, e) FieldHistoryCtl.SearchBoxKeys(Me, _list, AddressOf Pick, e)
            AddHandler _list.ItemActivate, Sub() Pick()
            ActiveControl = _search
            If doc IsNot Nothing Then _search.Text = doc.GetTextField("ISO").Trim()
        End Sub

        ''' <summary>Lists the products whose ISO code starts with, or whose name contains, the text (at most 200).</summary>
        Private Sub Search(text As String)
            _list.BeginUpdate()
            _list.Items.Clear()
            Dim t = text.Trim()
            Dim db = NucleusApplication.NucleusApp.DBConn
            If t.Length > 0 AndAlso db IsNot Nothing AndAlso db.IsTableExists("PUPHAX_TERMEK") Then
                Dim dt = db.DBClient.RunSqlToTable("SELECT DISTINCT TOP (200) ISO, NEV FROM PUPHAX_TERMEK WHERE ISO IS NOT NULL AND ISO<>'' AND ERV_VEGE>=@Ma AND (ISO LIKE @Kod OR NEV LIKE @Nev) ORDER BY ISO, NEV",
                                                   "@Ma", Date.Today, "@Kod", t & "%", "@Nev", "%" & t & "%")
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        _list.Items.Add(New ListViewItem({CStr(r(0)).Trim(), CStr(r(1))}))
                    Next
                End If
            End If
            _list.EndUpdate()
        End Sub

        Private Sub Pick()
            If _list.SelectedItems.Count = 0 OrElse _doc Is Nothing Then Return
            _doc.SetTextField("ISO", _list.SelectedItems(0).Text)
            _doc.SetTextField("ISONEV", _list.SelectedItems(0).SubItems(1).Text)
            FieldHistoryCtl.ClosePopup(Me)
        End Sub

    End Class

End Namespace
