' Edits the macro records of the Data table that GetMakroText reads. Picking a name in the list
' loads its newest row into the fields, Save adds a new row or updates the loaded one and reloads
' the list, and Delete removes the loaded row and clears the form. The loaded row's ID in _id ties
' these steps together, and 0 means the fields hold a new macro. The two sheet check boxes map to
' the Version bits: 1 for the master sheet, 2 for the exam sheet.
Imports telroZo.Common

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The editor of the text macros (<see cref="MacroFunctions"/>, Data rows 'Makro'): a list of
    ''' the macros, and the chosen one's name, the sheets it is offered on and its text. F1/F2 in
    ''' the text go to the program's list callback (oEventArgs "F1Pressed"/"F2Pressed", Source
    ''' "MAKRO", Target the text box), so the program's lists help writing it.
    ''' </summary>
    Partial Public Class MakroEdit
        Inherits Form

        Private ReadOnly _list As New ListBox With {.Dock = DockStyle.Left, .Width = 200, .IntegralHeight = False}
        Private ReadOnly _name As New TextBox With {.Width = 300}
        Private ReadOnly _torzs As New CheckBox With {.Text = "Törzslap", .AutoSize = True}
        Private ReadOnly _vizsg As New CheckBox With {.Text = "Vizsgálati lap", .AutoSize = True}
        Private ReadOnly _text As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True}
        Private ReadOnly _callback As EventHandler
        ''' <summary>
        ''' ID of the row being edited. It stays 0 until a macro is loaded or first saved.
        ''' </summary>
        Private _id As Long

        ''' <summary>The editor; <paramref name="callback"/> gets the F1/F2 keys of the text (Nothing: none).</summary>
        Public Sub New(callback As EventHandler)
            _callback = callback
            Text = "Makrók kezelése"
            Size = New Size(760, 480)
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False : ShowInTaskbar = False
            Dim head As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
            head.Controls.AddRange({New Label With {.Text = "Makró neve:", .AutoSize = True}, _name, _torzs, _vizsg})
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            Dim bClose As New Button With {.Text = "Bezárás", .Width = 90, .DialogResult = DialogResult.Cancel}
            Dim bSave As New Button With {.Text = "Mentés", .Width = 90}
            Dim bDel As New Button With {.Text = "Törlés", .Width = 90}
            Dim bNew As New Button With {.Text = "Új makró", .Width = 90}
            bar.Controls.AddRange({bClose, bSave, bDel, bNew})
            AddHandler bSave.Click, Sub() Save()
            AddHandler bDel.Click, Sub() Delete()
            AddHandler bNew.Click, Sub() Clear()
            AddHandler _list.SelectedIndexChanged, Sub() LoadMakro()
            AddHandler _text.KeyDown, AddressOf TextKeyDown
            Dim right As New Panel With {.Dock = DockStyle.Fill}
            right.Controls.Add(_text)
            right.Controls.Add(head)
            Controls.Add(right)
            Controls.Add(_list)
            ' The bar is added last, so it is docked first and spans the whole width under the
            ' list and the editor.
            Controls.Add(bar)
            CancelButton = bClose
            FillList()
        End Sub

        Private ReadOnly Property Db As DBConn.DBClient
            Get
                ' Read anew on each use. It is Nothing when there is no connection, and the
                ' methods check this before querying.
                Return NucleusApplication.NucleusApp.DBConn?.DBClient
            End Get
        End Property

        Private Sub FillList()
            _list.Items.Clear()
            If Db Is Nothing Then Return
            _list.Items.AddRange(Db.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='Makro' ORDER BY RecordKey").ToArray())
        End Sub

        Private Sub Clear()
            _id = 0
            _name.Text = "" : _text.Text = ""
            _torzs.Checked = False : _vizsg.Checked = False
            ' _id is reset first. Clearing the selection raises SelectedIndexChanged, and
            ' LoadMakro then returns at once because nothing is selected.
            _list.ClearSelected()
            _name.Focus()
        End Sub

        Private Sub LoadMakro()
            If _list.SelectedItem Is Nothing OrElse Db Is Nothing Then Return
            ' When several rows share the name, the one with the highest ID is loaded.
            Dim row = Db.RunSqlToRow("SELECT ID, Version, XML FROM Data WHERE RecordType='Makro' AND RecordKey=@Key ORDER BY ID DESC", "@Key", CStr(_list.SelectedItem))
            If row Is Nothing Then Return
            _id = CLng(row(0))
            ' A NULL Version reads as no sheet. For example, Version 3 ticks both boxes and 2
            ' ticks only the exam sheet.
            Dim bits = If(IsDBNull(row(1)), 0, CInt(row(1)))
            _name.Text = CStr(_list.SelectedItem)
            _torzs.Checked = (bits And 1) <> 0
            _vizsg.Checked = (bits And 2) <> 0
            _text.Text = NucleusApplication.XmlAttr(If(IsDBNull(row(2)), "", CStr(row(2))), "MAKRO")
        End Sub

        Private Sub Save()
            Const Caption = "Makró mentése"
            Dim name = _name.Text.Trim()
            If name = "" OrElse Db Is Nothing Then
                NucleusApplication.ShowWarrning(Caption, "Adja meg a makró nevét!", Me)
                Return
            End If
            Dim other = Db.RunParametricScalar("SELECT ID FROM Data WHERE RecordType='Makro' AND RecordKey=@Key", "@Key", name)
            ' A row of the same name with another ID blocks the save. The loaded macro's own row
            ' does not, so resaving it under its name works.
            If other IsNot Nothing AndAlso Not IsDBNull(other) AndAlso CLng(other) <> _id Then
                NucleusApplication.ShowWarrning(Caption, "Ilyen nevű makró már van!", Me)
                Return
            End If
            Dim bits = If(_torzs.Checked, 1, 0) Or If(_vizsg.Checked, 2, 0)
            ' XAttribute escapes quotes and markup in the text, so XmlAttr reads back what was
            ' typed.
            Dim xml = New XElement("Record", New XAttribute("MAKRO", _text.Text)).ToString()
            Dim conn = NucleusApplication.NucleusApp.DBConn
            ' After the first save of a new macro, _id holds its new ID, so the next Save updates
            ' that row instead of adding another.
            If _id > 0 Then conn.RunSqlUpdtRecord(_id, "Makro", bits, name, 0, 0, xml) Else _id = conn.RunSqlAddRecord("Makro", bits, name, 0, 0, xml)
            FillList()
            ' Reselecting the name raises SelectedIndexChanged, which reloads the saved row from
            ' the database.
            _list.SelectedItem = name
        End Sub

        Private Sub Delete()
            If _id <= 0 OrElse Db Is Nothing Then Return
            If Not NucleusApplication.ShowYesNoQuestion("Makró törlése", $"Biztos, hogy törli a(z) {_name.Text} makrót?", Me) Then Return
            Db.RunParametricSql("DELETE FROM Data WHERE ID=@ID AND RecordType='Makro'", "@ID", _id)
            FillList()
            ' Clear sets _id to 0, so a later Save adds a new row rather than updating the deleted
            ' one.
            Clear()
        End Sub

        Private Sub TextKeyDown(sender As Object, e As KeyEventArgs)
            If _callback Is Nothing OrElse (e.KeyCode <> Keys.F1 AndAlso e.KeyCode <> Keys.F2) Then Return
            ' Handled stops the text box from also processing F1/F2. The callback gets the form as
            ' its sender.
            e.Handled = True
            _callback(Me, New oEventArgs(If(e.KeyCode = Keys.F1, "F1Pressed", "F2Pressed"), _text, "MAKRO"))
        End Sub

    End Class

End Namespace
