' The entry is edited in one category list and three text boxes. If the identifier is not new, the
' constructor reads the entry with the "PE" query and fills the fields from its attributes. The
' save button checks that a name is given, then sends every field with the "PW" query. A failed
' read or save is shown as an error and leaves the form open.
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The editor of one eProfile (eProfil) entry of a patient: a new one, or the EESZT entry
    ''' given by its identifier and version, which is read first; saving sends it to EESZT.
    ''' </summary>
    Public Class eProRecord
        Inherits Form

        Private ReadOnly _EESZT As EESZTService
        Private ReadOnly _Root As Long
        Private ReadOnly _ID As EESZTID
        Private ReadOnly _Kat As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}
        Private ReadOnly _Kod As New TextBox With {.Width = 120}
        Private ReadOnly _Nev As New TextBox With {.Width = 300}
        Private ReadOnly _Megj As New TextBox With {.Width = 300, .Height = 60, .Multiline = True}

        ''' <summary>Edits entry <paramref name="id"/> (empty: a new one) of patient <paramref name="root"/>.</summary>
        Public Sub New(eeszt As EESZTService, root As Long, id As EESZTID)
            _EESZT = eeszt
            _Root = root
            ' A missing id becomes a fresh EESZTID, whose IsNew then chooses the title and whether
            ' the entry is read.
            _ID = If(id, New EESZTID)
            Text = If(_ID.IsNew, "Új eProfil bejegyzés", "eProfil bejegyzés")
            Size = New Size(460, 320)
            StartPosition = FormStartPosition.CenterParent
            _Kat.Items.AddRange({"Allergia", "Gyógyszerallergia", "Krónikus betegség", "Korábbi betegség", "Oltás", "Implantátum", "Egyéb"})
            _Kat.SelectedIndex = 0
            Dim body As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(10)}
            ' The cast gives the array one element type, (String, Control), so the ComboBox and
            ' the TextBoxes fit in one list.
            For Each c In {("Kategória:", CType(_Kat, Control)), ("Kód (BNO/ATC):", _Kod), ("Megnevezés:", _Nev), ("Megjegyzés:", _Megj)}
                body.Controls.Add(New Label With {.Text = c.Item1, .AutoSize = True})
                body.Controls.Add(c.Item2)
            Next
            Dim save As New Button With {.Text = "Mentés az eProfilba", .Dock = DockStyle.Bottom, .Height = 30}
            AddHandler save.Click, AddressOf SaveEntry
            Controls.Add(body)
            ' The button is added after the body, so it is docked first and takes the bottom
            ' strip, and the body fills the rest.
            Controls.Add(save)
            If Not _ID.IsNew Then LoadEntry()
        End Sub

        Private Sub LoadEntry()
            Try
                Dim it = _EESZT.Query("PE", "EID", _ID.ID, "Ver", _ID.Version)
                Dim kat = CStr(it.Attribute("Kategoria"))
                ' A missing or unknown category leaves the first item, "Allergia", selected.
                If kat IsNot Nothing AndAlso _Kat.Items.Contains(kat) Then _Kat.SelectedItem = kat
                ' A missing attribute converts to Nothing and shows as "".
                _Kod.Text = If(CStr(it.Attribute("Kod")), "")
                _Nev.Text = If(CStr(it.Attribute("Nev")), "")
                _Megj.Text = If(CStr(it.Attribute("Megjegyzes")), "")
            Catch ex As Exception
                NucleusApplication.ShowError(Text, ex.Message, Me)
            End Try
        End Sub

        Private Sub SaveEntry(sender As Object, e As EventArgs)
            If _Nev.Text.Trim() = "" Then
                NucleusApplication.ShowWarrning(Text, "A megnevezés kötelező.", Me)
                Return
            End If
            Try
                ' The version is sent only for an existing entry. CObj makes both branches Object.
                ' The TAJ is looked up from the root at save time.
                _EESZT.Query("PW", "EID", _ID.ID, "Ver", If(_ID.IsNew, Nothing, CObj(_ID.Version)), "TAJ", Person.GetTAJ(_Root),
                             "Kategoria", _Kat.Text, "Kod", _Kod.Text.Trim(), "Nev", _Nev.Text.Trim(), "Megjegyzes", _Megj.Text.Trim())
                ' On a modal form this closes it with OK.
                DialogResult = DialogResult.OK
            Catch ex As Exception
                NucleusApplication.ShowError(Text, ex.Message, Me)
            End Try
        End Sub

    End Class

End Namespace
