Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The editor of RTF text templates kept as Lists rows (Name the list, Code the template's
    ''' name, Value its RTF): the document templates (RTFSablonok, with the referral and
    ''' certificate groups RTFSablonokB and RTFSablonokI) or the magistral preparations
    ''' (Magisztrális, names of at most 25 characters). Fields of <see cref="ToolList"/> are
    ''' inserted as &lt;#CODE&gt; text fields.
    ''' </summary>
    Partial Public Class RTFSablon
        Inherits Form

        Private ReadOnly _group As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 160}
        Private ReadOnly _list As New ListBox With {.Dock = DockStyle.Left, .Width = 220, .IntegralHeight = False}
        Private ReadOnly _name As New TextBox With {.Width = 260}
        Private ReadOnly _box As New RichTextBox With {.Dock = DockStyle.Fill, .AcceptsTab = True}
        Private ReadOnly _fields As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220}
        Private ReadOnly _fieldBar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .Visible = False}
        Private ReadOnly _noun As String
        Private ReadOnly _maxName As Integer

        ''' <summary>
        ''' The editor of the list <paramref name="listName"/>.
        ''' </summary>
        ''' <param name="prompt">The label of the name field.</param>
        ''' <param name="title">The window title.</param>
        ''' <param name="noun">What a template is called in the messages.</param>
        ''' <param name="listName">The Lists Name of the templates.</param>
        Public Sub New(prompt As String, title As String, noun As String, listName As String)
            Text = title
            _noun = noun
            _maxName = If(listName = "Magisztrális", 25, 100)
            _name.MaxLength = _maxName
            Size = New Size(900, 600)
            StartPosition = FormStartPosition.CenterParent
            ShowInTaskbar = False
            _group.Items.Add(listName)
            If listName = "RTFSablonok" Then _group.Items.AddRange({"RTFSablonokB", "RTFSablonokI"})
            _group.SelectedIndex = 0
            Dim head As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
            If _group.Items.Count > 1 Then head.Controls.AddRange({New Label With {.Text = "Csoport:", .AutoSize = True}, _group})
            head.Controls.AddRange({New Label With {.Text = prompt, .AutoSize = True}, _name})
            Dim bIns As New Button With {.Text = "Mező beszúrása", .AutoSize = True}
            _fieldBar.Controls.AddRange({New Label With {.Text = "Mező:", .AutoSize = True}, _fields, bIns})
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            Dim bClose As New Button With {.Text = "Bezárás", .Width = 90, .DialogResult = DialogResult.Cancel}
            Dim bSave As New Button With {.Text = "Mentés", .Width = 90}
            Dim bDel As New Button With {.Text = "Törlés", .Width = 90}
            Dim bNew As New Button With {.Text = "Új", .Width = 90}
            bar.Controls.AddRange({bClose, bSave, bDel, bNew})
            AddHandler bSave.Click, Sub() SaveMagiRcpt()
            AddHandler bDel.Click, Sub() Delete()
            AddHandler bNew.Click, Sub() Clear()
            AddHandler bIns.Click, Sub()
                                       Dim f = TryCast(_fields.SelectedItem, nedFormPanel.ComboItem)
                                       If f IsNot Nothing Then _box.SelectedText = "<#" & f.Value & ">"
                                   End Sub
            AddHandler _group.SelectedIndexChanged, Sub() FillList()
            AddHandler _list.SelectedIndexChanged, Sub() LoadItem()
            Dim right As New Panel With {.Dock = DockStyle.Fill}
            right.Controls.Add(_box)
            right.Controls.Add(_fieldBar)
            right.Controls.Add(head)
            Controls.Add(right)
            Controls.Add(_list)
            Controls.Add(bar)
            CancelButton = bClose
            FillList()
        End Sub

        ''' <summary>The fields that can be inserted into a template (Value the field's code, Text its label).</summary>
        Public Property ToolList As List(Of nedFormPanel.ComboItem)
            Get
                Return _fields.Items.Cast(Of nedFormPanel.ComboItem).ToList()
            End Get
            Set(value As List(Of nedFormPanel.ComboItem))
                _fields.Items.Clear()
                If value IsNot Nothing Then _fields.Items.AddRange(value.ToArray())
                If _fields.Items.Count > 0 Then _fields.SelectedIndex = 0
                _fieldBar.Visible = _fields.Items.Count > 0
            End Set
        End Property

        Private ReadOnly Property ListName As String
            Get
                Return CStr(_group.SelectedItem)
            End Get
        End Property

        Private Sub FillList()
            _list.Items.Clear()
            _list.Items.AddRange(Sablonok.GetList(ListName).ToArray())
            Clear()
        End Sub

        Private Sub Clear()
            _list.ClearSelected()
            _name.Text = ""
            _box.Clear()
        End Sub

        Private Sub LoadItem()
            If _list.SelectedItem Is Nothing Then Return
            _name.Text = CStr(_list.SelectedItem)
            Dim v = If(Sablonok.GetListItem(ListName, _name.Text), "")
            If v.StartsWith("{\rtf") Then _box.Rtf = v Else _box.Text = v
        End Sub

        ''' <summary>Stores the template in the editor under its name (a new one or the one of that name rewritten).</summary>
        Public Sub SaveMagiRcpt()
            Dim name = _name.Text.Trim()
            If name = "" Then
                NucleusApplication.ShowWarrning(Text, $"Adja meg a {_noun} nevét!", Me)
                Return
            End If
            If name.Length > _maxName Then name = name.Substring(0, _maxName)
            If Sablonok.AddOrUpdateSablonItem(0, ListName, "CodedItem", name, Global.telroZo.Common.nedForms.Controls.nedFormattedTextBox.RtfOf(_box)) Then
                If Not _list.Items.Contains(name) Then _list.Items.Add(name)
                NucleusApplication.ShowInfo(Text, $"A(z) {name} {_noun} mentése megtörtént.", Me)
            End If
        End Sub

        Private Sub Delete()
            If _list.SelectedItem Is Nothing Then Return
            Dim name = CStr(_list.SelectedItem)
            If Not NucleusApplication.ShowYesNoQuestion(Text, $"Biztos, hogy törli ezt: {name}?", Me) Then Return
            NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricSql("DELETE FROM Lists WHERE Name=@Name AND Code=@Code", "@Name", ListName, "@Code", name)
            FillList()
        End Sub

    End Class

End Namespace
