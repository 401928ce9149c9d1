' Edits any list kept in Lists. The combo holds the distinct Names; choosing one fills the item
' box with its Codes through GetList, and choosing an item loads its Value. Saving, deleting and
' clearing all work on the combo's text, so a typed name that does not exist yet becomes a new
' list once its first item is saved. All database access goes through the shared Client and the
' list functions of the other part of this class.
Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The window of the text templates (CO's settings, "Szöveg sablonok"): the lists of Lists
    ''' (the dictionaries F1/F2 offer and the template lists), the chosen list's items by name
    ''' (Code) and the chosen item's text (Value), stored, added (a new name, or a new list's name
    ''' typed) and deleted here.
    ''' </summary>
    Partial Public Class Sablonok

        ''' <summary>
        ''' Not a drop-down list, so a new list name can be typed; that is why the code reads
        ''' _lists.Text rather than SelectedItem.
        ''' </summary>
        Private ReadOnly _lists As New ComboBox With {.Width = 220}
        Private ReadOnly _items As New ListBox With {.Dock = DockStyle.Left, .Width = 220, .IntegralHeight = False}
        Private ReadOnly _code As New TextBox With {.Width = 300}
        ''' <summary>
        ''' AcceptsReturn lets Enter put line breaks into the item's text.
        ''' </summary>
        Private ReadOnly _value As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True}

        ''' <summary>The window, showing the lists of the database.</summary>
        Public Sub New()
            Text = "Szöveg sablonok"
            Size = New Size(820, 520)
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False : ShowInTaskbar = False
            Dim head As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
            head.Controls.AddRange({New Label With {.Text = "Lista:", .AutoSize = True}, _lists, New Label With {.Text = "Sablon neve:", .AutoSize = True}, _code})
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            Dim bClose As New Button With {.Text = "Bezárás", .Width = 90, .DialogResult = DialogResult.Cancel}
            Dim bSave As New Button With {.Text = "Mentés", .Width = 90}
            Dim bDel As New Button With {.Text = "Törlés", .Width = 90}
            Dim bNew As New Button With {.Text = "Új", .Width = 90}
            bar.Controls.AddRange({bClose, bSave, bDel, bNew})
            AddHandler bSave.Click, Sub() SaveItem()
            AddHandler bDel.Click, Sub() DeleteItem()
            AddHandler bNew.Click, Sub() ClearItem()
            AddHandler _lists.SelectedIndexChanged, Sub() FillItems()
            AddHandler _items.SelectedIndexChanged, Sub() LoadItem()
            ' Controls added later dock first, so bar and head take the edges, _items the left
            ' side, and _value, added first, fills what remains.
            Controls.Add(_value)
            Controls.Add(_items)
            Controls.Add(head)
            Controls.Add(bar)
            CancelButton = bClose
            ' Without a connection the combo stays empty and no list is selected.
            If Client IsNot Nothing Then _lists.Items.AddRange(Client.RunSqlToList("SELECT DISTINCT Name FROM Lists ORDER BY Name").ToArray())
            ' Setting the index raises SelectedIndexChanged, so the first list's items are already
            ' loaded when the window opens.
            If _lists.Items.Count > 0 Then _lists.SelectedIndex = 0
        End Sub

        Private Sub FillItems()
            _items.Items.Clear()
            ' A typed name that is not yet a list gives an empty item box.
            _items.Items.AddRange(GetList(_lists.Text).ToArray())
            ' Clearing after each fill keeps an item of the previous list from being saved into
            ' the new one.
            ClearItem()
        End Sub

        Private Sub ClearItem()
            _items.ClearSelected()
            _code.Text = "" : _value.Text = ""
        End Sub

        Private Sub LoadItem()
            If _items.SelectedItem Is Nothing Then Return
            _code.Text = CStr(_items.SelectedItem)
            ' An item that has disappeared from the database shows as empty text.
            _value.Text = If(GetListItem(_lists.Text, _code.Text), "")
        End Sub

        ''' <summary>Stores the item under its name in the list (rewriting one of that name); a list's items keep its type.</summary>
        Private Sub SaveItem()
            Dim list = _lists.Text.Trim(), code = _code.Text.Trim()
            If list = "" OrElse code = "" Then
                NucleusApplication.ShowWarrning(Text, "Adja meg a lista és a sablon nevét!", Me)
                Return
            End If
            ' The type is taken from any existing row of the list; a brand-new list gets
            ' "TextItem".
            Dim type = Client?.RunParametricScalar("SELECT TOP(1) ListType FROM Lists WHERE Name=@Name", "@Name", list)
            ' With id 0 the item is found by Name and Code, so an existing name is rewritten and a
            ' new one inserted; on failure no message appears and the boxes keep their text.
            If Not AddOrUpdateSablonItem(0, list, If(type Is Nothing OrElse IsDBNull(type), "TextItem", CStr(type)), code, _value.Text) Then Return
            ' The names are added locally rather than reloaded, so the selection and the typed
            ' text stay in place.
            If Not _lists.Items.Contains(list) Then _lists.Items.Add(list)
            If Not _items.Items.Contains(code) Then _items.Items.Add(code)
            NucleusApplication.ShowInfo(Text, $"A(z) {code} sablon mentése megtörtént.", Me)
        End Sub

        Private Sub DeleteItem()
            If _items.SelectedItem Is Nothing Then Return
            Dim code = CStr(_items.SelectedItem)
            If Not NucleusApplication.ShowYesNoQuestion(Text, $"Biztos, hogy törli ezt: {code}?", Me) Then Return
            ' Removes the rows of this Name and Code, then reloads from the database, which also
            ' empties the editor.
            Client?.RunParametricSql("DELETE FROM Lists WHERE Name=@Name AND Code=@Code", "@Name", _lists.Text, "@Code", code)
            FillItems()
        End Sub

    End Class

End Namespace
