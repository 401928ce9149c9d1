Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The popup of the identifier number field (AZON_SZ): the number and the issuer of the
    ''' document (a country code of the EUCARD_OKOD list or any text) are written into the field
    ''' as "number (issuer)", the form <see cref="DataModel.Person.AzonSzam"/> reads back.
    ''' </summary>
    Public Class AzonSzamExt
        Inherits UserControl

        Private ReadOnly _target As Control
        Private ReadOnly _szam As New TextBox With {.Width = 160}
        Private ReadOnly _kiallito As New ComboBox With {.Width = 120, .DropDownStyle = ComboBoxStyle.DropDown}

        ''' <summary>The popup of the field <paramref name="target"/>, filled from its text.</summary>
        Public Sub New(target As Control)
            _target = target
            Dim kodok = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToList("SELECT DISTINCT Value FROM Lists WHERE Name='EUCARD_OKOD' AND Value IS NOT NULL ORDER BY Value")
            If kodok IsNot Nothing Then _kiallito.Items.AddRange(kodok.ToArray())
            ' The field holds "number (issuer)" or the number alone.
            Dim s = If(target?.Text, "").Trim()
            Dim i = s.IndexOf("("c)
            If i >= 0 Then
                _szam.Text = s.Substring(0, i).Trim()
                _kiallito.Text = s.Substring(i + 1).TrimEnd(")"c, " "c).Trim()
            Else
                _szam.Text = s
            End If
            Dim ok As New Button With {.Text = "OK", .AutoSize = True}
            AddHandler ok.Click, Sub() Apply()
            For Each c As Control In {_szam, _kiallito}
                AddHandler c.KeyDown, AddressOf Field_KeyDown
            Next
            Dim grid As New TableLayoutPanel With {.ColumnCount = 2, .Dock = DockStyle.Fill, .Padding = New Padding(4)}
            grid.Controls.Add(New Label With {.Text = "Azonosító szám:", .AutoSize = True, .Anchor = AnchorStyles.Left})
            grid.Controls.Add(_szam)
            grid.Controls.Add(New Label With {.Text = "Kiállító:", .AutoSize = True, .Anchor = AnchorStyles.Left})
            grid.Controls.Add(_kiallito)
            grid.Controls.Add(ok)
            grid.SetColumnSpan(ok, 2)
            Controls.Add(grid)
            Size = New Size(290, 100)
            ActiveControl = _szam
        End Sub

        Private Sub Field_KeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.Handled = True
                Apply()
            ElseIf e.KeyCode = Keys.Escape Then
                FieldHistoryCtl.ClosePopup(Me)
            End If
        End Sub

        ''' <summary>Writes "number (issuer)" (the number alone without an issuer) into the field.</summary>
        Private Sub Apply()
            If _target Is Nothing Then Return
            Dim szam = _szam.Text.Trim(), kiallito = _kiallito.Text.Trim()
            _target.Text = If(szam = "" OrElse kiallito = "", szam, $"{szam} ({kiallito})")
            FieldHistoryCtl.ClosePopup(Me)
        End Sub

    End Class

End Namespace
