Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' A pick list shown in a popup under a field (NucleusApplication.ShowPopup). A pick (double
    ''' click or Enter) goes to the callback when there is one, as nedEventArgs whose Details are
    ''' { the target control, the popup's Name, the picked text }; the callback may open a next
    ''' level in the same popup (<see cref="ChildPopup"/>, whose Name gets "_P" appended) or end it
    ''' (<see cref="SetProcessed"/>, <see cref="Close"/>). Without a callback the pick is applied to
    ''' the target as the <see cref="Action"/> says (<see cref="ApplySelection"/>) and the popup closes.
    ''' </summary>
    Partial Public Class nedPopup
        Inherits UserControl

        ''' <summary>How the list is shown. The *Selection/*List modes with several picks show check boxes.</summary>
        Public Enum ListMode
            None
            Normal
            Simple
            SimpleList
            List
            Genereric
            Selection
            SingleSelection
            ShowList
            MultipleSelection
            MultiList
            DetailList
            AutoSelectedListView
        End Enum

        ''' <summary>What a pick does to the target control (flags; the callers may add two).</summary>
        <Flags>
        Public Enum SelectionAction
            Any = 0
            ReplaceText = 1
            Replace = 2
            SetTextField = 4
            SelChange = 8
            SelectValue = &H10
            SendValueToControl = &H20
            PopulateText = &H40
            FillText = &H80
            ReplaceListModeField = &H100
            InsertToCursor = &H200
            Insert = &H400
            SelectisInsert = &H800
            Clipboard = &H1000
            ClipboardInsStr = &H2000
            SaveasObjTag = &H4000
            PopulateCustom = &H8000
            Command = &H10000
            CallFunction = &H20000
            CallBack = &H40000
            SendValueToTemplate = &H80000
            OpenForm = &H100000
        End Enum

        Private Const TextActions As SelectionAction = SelectionAction.ReplaceText Or SelectionAction.Replace Or SelectionAction.SetTextField Or
            SelectionAction.SelChange Or SelectionAction.SelectValue Or SelectionAction.SendValueToControl Or SelectionAction.PopulateText Or
            SelectionAction.FillText Or SelectionAction.ReplaceListModeField Or SelectionAction.CallFunction
        Private Const InsertActions As SelectionAction = SelectionAction.InsertToCursor Or SelectionAction.Insert Or SelectionAction.SelectisInsert

        ''' <summary>How the list is shown.</summary>
        Public Property Mode As ListMode
        ''' <summary>What a pick does to the target.</summary>
        Public Property Action As SelectionAction

        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HeaderStyle = ColumnHeaderStyle.None, .MultiSelect = False, .HideSelection = False}
        Private ReadOnly _target As Control
        Private _callback As EventHandler

        ''' <summary>
        ''' A popup listing the items (copied: the callers clear their list afterwards).
        ''' </summary>
        ''' <param name="mode">How the list is shown.</param>
        ''' <param name="items">The lines to pick from.</param>
        ''' <param name="name">The popup's Name (the callbacks tell the lists apart by it).</param>
        ''' <param name="target">The field the list belongs to.</param>
        ''' <param name="action">What a pick does to the target.</param>
        ''' <param name="callback">Receives the picks (Nothing: the action is applied).</param>
        Public Sub New(mode As ListMode, items As IEnumerable(Of String), name As String, target As Control, action As SelectionAction, callback As EventHandler)
            _target = target
            Me.Name = name
            _list.Columns.Add("", 280)
            Controls.Add(_list)
            ActiveControl = _list
            AddHandler _list.ItemActivate, Sub() Pick()
            AddHandler _list.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Escape Then Close()
                                      End Sub
            Fill(mode, items, action, callback)
        End Sub

        Private Sub Fill(mode As ListMode, items As IEnumerable(Of String), action As SelectionAction, callback As EventHandler)
            Me.Mode = mode
            Me.Action = action
            _callback = callback
            Dim multi = mode = ListMode.MultipleSelection OrElse mode = ListMode.MultiList OrElse mode = ListMode.DetailList OrElse mode = ListMode.AutoSelectedListView
            _list.BeginUpdate()
            _list.Items.Clear()
            _list.CheckBoxes = multi
            For Each s In If(items, Enumerable.Empty(Of String)())
                _list.Items.Add(New ListViewItem(s) With {.Checked = mode = ListMode.AutoSelectedListView})
            Next
            _list.EndUpdate()
            If _list.Items.Count > 0 Then _list.Items(0).Selected = True : _list.Items(0).Focused = True
            Size = New Size(Math.Max(300, If(_target?.Width, 0)), Math.Min(300, _list.Items.Count * 18 + 8))
            _list.Columns(0).Width = Width - 24
        End Sub

        Private Sub Pick()
            Dim sel = GetSelectionResult()
            If sel.Length = 0 Then Return
            If _callback Is Nothing Then
                If Mode <> ListMode.ShowList Then ApplySelection(String.Join(", ", sel))
                Close()
                Return
            End If
            Dim args As New nedEventArgs(EventTypes.ItemSelected, 0, sel)
            args.Details = New Object() {_target, Name, sel(0)}
            _callback(Me, args)
        End Sub

        ''' <summary>The picked lines: the checked ones in a list with check boxes, else the selected one.</summary>
        Public Function GetSelectionResult() As String()
            Dim items = If(_list.CheckBoxes AndAlso _list.CheckedItems.Count > 0, _list.CheckedItems.Cast(Of ListViewItem)(), _list.SelectedItems.Cast(Of ListViewItem)())
            Return items.Select(Function(i) i.Text).ToArray()
        End Function

        ''' <summary>The field the list belongs to.</summary>
        Public Function GetTargetCtl() As Control
            Return _target
        End Function

        ''' <summary>
        ''' Shows a next-level list in this popup; its picks come with the popup's Name + "_P".
        ''' </summary>
        ''' <param name="mode">How the list is shown.</param>
        ''' <param name="items">The lines.</param>
        ''' <param name="parent">The popup that asks (this one).</param>
        ''' <param name="action">What a pick does to the target.</param>
        ''' <param name="callback">Receives the picks.</param>
        Public Sub ChildPopup(mode As ListMode, items As IEnumerable(Of String), parent As Control, action As SelectionAction, callback As EventHandler)
            Name = If(parent?.Name, Name) & "_P"
            Fill(mode, items, action, callback)
            _list.Focus()
        End Sub

        ''' <summary>
        ''' Applies a picked text to the target: sets its text (CallFunction: the last level of a list whose picks go to a
        ''' function), inserts it at the caret (SelectisInsert: in place of the
        ''' field's text the list was searched by, when the pick holds it), copies it
        ''' to the clipboard or stores it in the target's Tag, as <see cref="Action"/> says.
        ''' </summary>
        Public Sub ApplySelection(text As String)
            If _target Is Nothing Then Return
            If (Action And SelectionAction.SelectisInsert) <> 0 AndAlso TypeOf _target Is TextBoxBase AndAlso text.IndexOf(_target.Text, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                ' The list was searched by the field's text: the pick takes its place.
                _target.Text = text
            ElseIf (Action And InsertActions) <> 0 AndAlso TypeOf _target Is TextBoxBase Then
                CType(_target, TextBoxBase).SelectedText = text
            ElseIf (Action And (SelectionAction.Clipboard Or SelectionAction.ClipboardInsStr)) <> 0 Then
                Windows.Forms.Clipboard.SetText(text)
            ElseIf (Action And SelectionAction.SaveasObjTag) <> 0 Then
                _target.Tag = text
            ElseIf (Action And (TextActions Or InsertActions)) <> 0 OrElse Action = SelectionAction.Any Then
                _target.Text = text
            End If
        End Sub

        ''' <summary>The pick has been dealt with: the popup closes.</summary>
        Public Sub SetProcessed()
            Close()
        End Sub

        ''' <summary>Closes the popup (and the window hosting it).</summary>
        Public Sub Close()
            Nucleus.Common.FieldHistoryCtl.ClosePopup(Me)
            _target?.Focus()
        End Sub

    End Class

End Namespace
