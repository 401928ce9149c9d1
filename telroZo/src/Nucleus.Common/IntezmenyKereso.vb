Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The institution search popup of an institution code field (KGY_KOD): the INTEZMENYEK rows
    ''' of a kind (JEL, e.g. "JAR" outpatient) in the chosen county whose code starts with, or
    ''' whose institution or department name contains, the text typed. A double click or Enter
    ''' writes "code - institution, department" into the field, which the field's change handler
    ''' splits into the code and the name field.
    ''' </summary>
    Public Class IntezmenyKereso
        Inherits UserControl

        Private ReadOnly _target As Control
        Private ReadOnly _jel As String
        Private ReadOnly _megye As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 170}
        Private ReadOnly _search As New TextBox With {.Width = 330}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}

        ''' <summary>The popup of <paramref name="target"/>, starting in county <paramref name="megye"/> ("" = all) with institutions of kind <paramref name="jel"/> ("" = any).</summary>
        Public Sub New(target As Control, megye As String, jel As String)
            _target = target
            _jel = If(jel, "").Trim()
            Size = New Size(520, 320)
            _list.Columns.Add("Kód", 80)
            _list.Columns.Add("Intézmény", 220)
            _list.Columns.Add("Osztály", 200)
            _megye.Items.Add("")
            Dim megyek = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToList("SELECT DISTINCT MEGYE FROM INTEZMENYEK WHERE MEGYE IS NOT NULL ORDER BY MEGYE")
            If megyek IsNot Nothing Then _megye.Items.AddRange(megyek.ToArray())
            Dim i = _megye.Items.IndexOf(If(megye, "").Trim())
            _megye.SelectedIndex = Math.Max(0, i)
            Dim top As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 28, .WrapContents = False}
            top.Controls.AddRange({_megye, _search})
            Controls.Add(_list)
            Controls.Add(top)
            If target IsNot Nothing AndAlso TypeOf target IsNot Button Then _search.Text = target.Text.Trim()
            AddHandler _megye.SelectedIndexChanged, Sub() Search()
            AddHandler _search.TextChanged, Sub() Search()
            AddHandler _search.KeyDown, Sub(s, e) FieldHistoryCtl.SearchBoxKeys(Me, _list, AddressOf Pick, e)
            AddHandler _list.ItemActivate, Sub() Pick()
            ActiveControl = _search
            Search()
        End Sub

        ''' <summary>Lists the matching institutions (at most 300).</summary>
        Private Sub Search()
            Dim t = _search.Text.Trim()
            Dim sql = "SELECT TOP (300) KGY_KOD, INTEZMENY, KGY_NEV FROM INTEZMENYEK WHERE (@Megye='' OR MEGYE=@Megye) AND (@Jel='' OR JEL=@Jel)" &
                      " AND (@T='' OR KGY_KOD LIKE @Kod OR INTEZMENY LIKE @Nev OR KGY_NEV LIKE @Nev) ORDER BY KGY_KOD"
            Dim dt = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(sql, "@Megye", CStr(_megye.SelectedItem), "@Jel", _jel, "@T", t, "@Kod", t & "%", "@Nev", "%" & t & "%")
            _list.BeginUpdate()
            _list.Items.Clear()
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    _list.Items.Add(New ListViewItem({CStr(r(0)), If(IsDBNull(r(1)), "", CStr(r(1))), If(IsDBNull(r(2)), "", CStr(r(2)))}))
                Next
            End If
            _list.EndUpdate()
        End Sub

        Private Sub Pick()
            If _list.SelectedItems.Count = 0 OrElse _target Is Nothing Then Return
            Dim it = _list.SelectedItems(0)
            _target.Text = $"{it.Text} - {it.SubItems(1).Text}, {it.SubItems(2).Text}"
            FieldHistoryCtl.ClosePopup(Me)
        End Sub

    End Class

End Namespace
