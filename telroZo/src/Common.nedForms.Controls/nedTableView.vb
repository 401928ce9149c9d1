Imports System.Reflection
Imports telroZo.Nucleus

Namespace telroZo.Common.nedForms.Controls

    ''' <summary>
    ''' A table of records: a <see cref="nedListView"/> (<see cref="TableControl"/>) showing the
    ''' objects of <see cref="Rows"/>, one row each, under an optional tool bar (<see cref="ShowToolBar"/>).
    ''' Each column shows the record's property or field named by the column's Name (else its
    ''' header text); a value with a Value property (a cell) shows that, in its BackColor/ForeColor
    ''' when set. A record's key is its ID. What the user does is sent to <see cref="Callback"/>
    ''' as nedEventArgs (sender = the table, Content = the row's record, Id = its ID), with the
    ''' event type the running front-end's handlers expect for it.
    ''' </summary>
    Partial Public Class nedTableView
        Inherits UserControl

        ''' <summary>What the user did on the table.</summary>
        Private Enum Act
            CellClick       ' left click on a cell (Refer = column header)
            CellAltClick    ' right click on a cell (Refer = column header)
            CellEdited      ' an in-place edit ended (Refer = column name; Cancel keeps the cell)
            RowOpen         ' double click on a row
            ToolButton      ' the tool bar's first button
            Command         ' the tool bar's command button (Refer = the combo's text)
            MenuItem        ' an item of the command menu (Refer = its two-character code)
            DeleteRow       ' Delete pressed on a row (Cancel keeps it)
            AttachFile      ' a file dropped on the table (Refer = its path)
        End Enum

        ' The event types per front-end, in the order of Act.
        Private Shared ReadOnly EventsGP As EventTypes() = {EventTypes.SubItemLeftClick, EventTypes.SubItemRightClick, EventTypes.SubItemClick, EventTypes.GridDoubleClick,
            EventTypes.BeforeRowDelete, EventTypes.RefreshData, EventTypes.RequestData, EventTypes.RowDeleteConfirmed, EventTypes.ReleaseRowHighLight}
        Private Shared ReadOnly EventsUGY As EventTypes() = {EventTypes.ItemDblClick, EventTypes.ItemDblClickM, EventTypes.LVItemSelect, EventTypes.ContentChange,
            EventTypes.ToolbarItemRightClick, EventTypes.RefreshData, EventTypes.ItemRightClick, EventTypes.ItemDelete, EventTypes.AddArchiveFile}
        Private Shared ReadOnly EventsMD As EventTypes() = {EventTypes.ButtonClicked, EventTypes.DoubleClicked, EventTypes.SelectedListItem, EventTypes.ContextClick,
            EventTypes.ListLoad, EventTypes.ContextMenu, EventTypes.MenuSelected, EventTypes.DataProcess, EventTypes.AttachFile}
        Private Shared ReadOnly EventsCO As EventTypes() = {EventTypes.onCellClick, EventTypes.onCellDoubleClick, EventTypes.onRedraw, EventTypes.onButtonAndMenuClick,
            EventTypes.onPanelButtonClick, EventTypes.onToolBarButtonClick, EventTypes.EESZTButtonClick, EventTypes.onDeleteTableRow, EventTypes.onButtonClick}

        Private ReadOnly _list As New nedListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False, .GridLines = True}
        Private ReadOnly _tools As New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden, .Visible = False}
        Private _rows As IList = New ArrayList()
        Private _firstButton As ToolStripButton
        Private _combo As ToolStripComboBox
        Private _lastTempID As Long

        ''' <summary>Receives the table's events (nedEventArgs).</summary>
        Public Property Callback As EventHandler
        ''' <summary>Reloads the rows with the combo's text when the tool bar's command runs (set by the list's loader).</summary>
        Public Property Reload As Action(Of String)

        Public Sub New()
            Controls.Add(_list)
            Controls.Add(_tools)
            AddHandler _list.MouseClick, AddressOf List_MouseClick
            AddHandler _list.MouseDoubleClick, Sub(s, e) If _list.SelectedItems.Count > 0 Then Send(Act.RowOpen, "")
            AddHandler _list.KeyDown, AddressOf List_KeyDown
            AddHandler _list.ItemEdited, Sub(s, e) Send(Act.CellEdited, e.Refer, e)
            AddHandler _list.DragEnter, Sub(s, e) e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
            AddHandler _list.DragDrop, AddressOf List_DragDrop
        End Sub

        ''' <summary>The list showing the rows.</summary>
        Public ReadOnly Property TableControl As nedListView
            Get
                Return _list
            End Get
        End Property

        ''' <summary>The tool bar (where popups of its buttons are anchored).</summary>
        Public ReadOnly Property ToolsAncor As Control
            Get
                Return _tools
            End Get
        End Property

        ''' <summary>The state of the tool bar's first (two-state) button, e.g. "all entries" shown.</summary>
        Public ReadOnly Property BtnState As Boolean
            Get
                Return _firstButton IsNot Nothing AndAlso _firstButton.Checked
            End Get
        End Property

        ''' <summary>The records shown (the list is kept: records added to it show after <see cref="RefreshTable"/>).</summary>
        Public Property Rows As IList
            Get
                Return _rows
            End Get
            Set(value As IList)
                _rows = If(value, New ArrayList())
                RefreshTable()
            End Set
        End Property

        ''' <summary>A new temporary (negative) ID for a record not saved yet, unique in the table.</summary>
        Public ReadOnly Property TempID As Long
            Get
                Dim least = Math.Min(0L, _lastTempID)
                For Each r In _rows
                    least = Math.Min(least, RecordID(r))
                Next
                _lastTempID = least - 1
                Return _lastTempID
            End Get
        End Property

        ''' <summary>The record of the selected row; Nothing when none is selected.</summary>
        Public ReadOnly Property SelectedRecord As Object
            Get
                Return If(_list.SelectedItems.Count > 0, _list.SelectedItems(0).Tag, Nothing)
            End Get
        End Property

        ''' <summary>The ID of the selected record; 0 when none is selected.</summary>
        Public ReadOnly Property SelectedID As Long
            Get
                Dim r = SelectedRecord
                Return If(r Is Nothing, 0L, RecordID(r))
            End Get
        End Property

        ''' <summary>The record with that ID; Nothing when the table has none.</summary>
        Public Function FindRecord(id As Long) As Object
            For Each r In _rows
                If r IsNot Nothing AndAlso RecordID(r) = id Then Return r
            Next
            Return Nothing
        End Function

        ''' <summary>Shows all records of <see cref="Rows"/> again (the selection stays on the same ID).</summary>
        Public Sub RefreshTable()
            Dim sel = SelectedID
            _list.BeginUpdate()
            _list.Items.Clear()
            For Each r In _rows
                If r Is Nothing Then Continue For
                Dim li = _list.Items.Add(New ListViewItem With {.Tag = r, .UseItemStyleForSubItems = False})
                Fill(li)
                If sel <> 0 AndAlso RecordID(r) = sel Then li.Selected = True
            Next
            _list.EndUpdate()
        End Sub

        ''' <summary>Shows a record's values again in its row.</summary>
        Public Sub RefreshTableRow(record As Object)
            Dim li = _list.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(i) i.Tag Is record)
            If li IsNot Nothing Then Fill(li)
        End Sub

        ''' <summary>Removes the record with that ID and its row.</summary>
        Public Sub DeleteTableRow(id As Long)
            Dim r = FindRecord(id)
            If r Is Nothing Then Return
            _rows.Remove(r)
            Dim li = _list.Items.Cast(Of ListViewItem)().FirstOrDefault(Function(i) i.Tag Is r)
            If li IsNot Nothing Then _list.Items.Remove(li)
        End Sub

        ''' <summary>
        ''' The rows holding any text, each as format filled with its cells ({0} = first column …),
        ''' joined by separator.
        ''' </summary>
        Public Function GetContentFormatted(format As String, separator As String) As String
            Dim rows = _list.Items.Cast(Of ListViewItem)().Where(Function(i) Not _list.IsEmptyRow(i.Index)).
                Select(Function(i) String.Format(format, Enumerable.Range(0, Math.Max(_list.Columns.Count, i.SubItems.Count)).
                    Select(Function(c) CObj(If(c < i.SubItems.Count, i.SubItems(c).Text, ""))).ToArray()))
            Return String.Join(separator, rows)
        End Function

        ''' <summary>
        ''' Shows the tool bar: a first button (two-state, <see cref="BtnState"/>), a combo box with
        ''' its label, a command button, and a menu of commands whose texts begin with a two-character
        ''' code ("01Gyógyszer felírás történet"; "-" is a separator). Empty parts are left out; with
        ''' menu items the command button opens the menu.
        ''' </summary>
        ''' <param name="buttonText">The first button's text.</param>
        ''' <param name="comboLabel">The label of the combo box.</param>
        ''' <param name="comboCommands">A pick in the combo box runs the command (as the command button).</param>
        ''' <param name="commandText">The command button's text.</param>
        ''' <param name="comboItems">The combo box's items (the first is selected).</param>
        ''' <param name="menuItems">The command menu's items.</param>
        Public Sub ShowToolBar(buttonText As String, comboLabel As String, comboCommands As Boolean, commandText As String, comboItems As String(), menuItems As String())
            _tools.Items.Clear()
            _firstButton = Nothing
            _combo = Nothing
            If Not String.IsNullOrEmpty(buttonText) Then
                _firstButton = New ToolStripButton(buttonText) With {.CheckOnClick = True}
                AddHandler _firstButton.Click, Sub() Send(Act.ToolButton, buttonText)
                _tools.Items.Add(_firstButton)
            End If
            If Not String.IsNullOrEmpty(comboLabel) Then _tools.Items.Add(New ToolStripLabel(comboLabel))
            If comboItems IsNot Nothing AndAlso comboItems.Length > 0 Then
                _combo = New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                _combo.Items.AddRange(comboItems)
                _combo.SelectedIndex = 0
                If comboCommands Then AddHandler _combo.SelectedIndexChanged, Sub() Send(Act.Command, _combo.Text)
                _tools.Items.Add(_combo)
            End If
            If menuItems IsNot Nothing AndAlso menuItems.Length > 0 Then
                Dim dd As New ToolStripDropDownButton(If(commandText, ""))
                For Each m In menuItems
                    If m = "-" Then
                        dd.DropDownItems.Add(New ToolStripSeparator())
                    ElseIf m.Length > 2 Then
                        Dim code = m.Substring(0, 2)
                        dd.DropDownItems.Add(m.Substring(2), Nothing, Sub() Send(Act.MenuItem, code))
                    End If
                Next
                _tools.Items.Add(dd)
            ElseIf Not String.IsNullOrEmpty(commandText) Then
                _tools.Items.Add(New ToolStripButton(commandText, Nothing, Sub() Send(Act.Command, If(_combo?.Text, ""))))
            End If
            _tools.Visible = _tools.Items.Count > 0
        End Sub

        ''' <summary>The record's ID (its ID property or field); 0 when it has none.</summary>
        Private Shared Function RecordID(record As Object) As Long
            Dim v = MemberValue(record, "ID")
            Dim id As Long
            Return If(v IsNot Nothing AndAlso Long.TryParse(v.ToString(), id), id, 0L)
        End Function

        ''' <summary>The value of a record's property or field of that name (ignoring case); Nothing when none.</summary>
        Private Shared Function MemberValue(target As Object, name As String) As Object
            If target Is Nothing OrElse String.IsNullOrEmpty(name) Then Return Nothing
            Const flags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
            Dim t = target.GetType()
            Dim p = t.GetProperty(name, flags, Nothing, Nothing, Type.EmptyTypes, Nothing)
            If p IsNot Nothing Then Return p.GetValue(target, Nothing)
            Dim f = t.GetField(name, flags)
            Return f?.GetValue(target)
        End Function

        ''' <summary>Writes the record of a row into its cells.</summary>
        Private Sub Fill(li As ListViewItem)
            For i = 0 To Math.Max(1, _list.Columns.Count) - 1
                Dim h = If(i < _list.Columns.Count, _list.Columns(i), Nothing)
                Dim v = If(h Is Nothing, li.Tag, MemberValue(li.Tag, If(h.Name <> "", h.Name, h.Text)))
                Dim back = Color.Empty, fore = Color.Empty
                If v IsNot Nothing AndAlso Not TypeOf v Is String AndAlso v.GetType().GetProperty("Value") IsNot Nothing Then
                    Dim cell = v
                    v = MemberValue(cell, "Value")
                    If TypeOf MemberValue(cell, "BackColor") Is Color Then back = CType(MemberValue(cell, "BackColor"), Color)
                    If TypeOf MemberValue(cell, "ForeColor") Is Color Then fore = CType(MemberValue(cell, "ForeColor"), Color)
                End If
                Dim text = If(v Is Nothing OrElse IsDBNull(v), "", If(TypeOf v Is Date, CDate(v).ToString("yyyy.MM.dd"), v.ToString()))
                If i < li.SubItems.Count Then li.SubItems(i).Text = text Else li.SubItems.Add(text)
                li.SubItems(i).BackColor = If(back.IsEmpty, _list.BackColor, back)
                li.SubItems(i).ForeColor = If(fore.IsEmpty, _list.ForeColor, fore)
            Next
        End Sub

        Private Sub List_MouseClick(sender As Object, e As MouseEventArgs)
            If _list.GetItemAt(e.X, e.Y) Is Nothing Then Return
            Send(If(e.Button = MouseButtons.Right, Act.CellAltClick, Act.CellClick), _list.GetClickedColumnnName())
        End Sub

        Private Sub List_KeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode <> Keys.Delete OrElse _list.SelectedItems.Count = 0 Then Return
            e.Handled = True
            Dim args = Send(Act.DeleteRow, "")
            If args IsNot Nothing AndAlso args.Cancel Then Return
            Dim li = _list.SelectedItems(0)
            If li.Tag IsNot Nothing Then _rows.Remove(li.Tag)
            _list.Items.Remove(li)
        End Sub

        Private Sub List_DragDrop(sender As Object, e As DragEventArgs)
            Dim files = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
            If files Is Nothing Then Return
            For Each f In files
                Send(Act.AttachFile, f)
            Next
        End Sub

        ''' <summary>Files dropped on the table are sent to the callback (each as an AttachFile action).</summary>
        Public Overrides Property AllowDrop As Boolean
            Get
                Return _list.AllowDrop
            End Get
            Set(value As Boolean)
                _list.AllowDrop = value
            End Set
        End Property

        ''' <summary>Sends an event of the table to the callback; returns the arguments the handler saw.</summary>
        Private Function Send(what As Act, refer As String, Optional source As nedEventArgs = Nothing) As nedEventArgs
            If what = Act.Command Then Reload?.Invoke(refer)
            If Callback Is Nothing Then Return Nothing
            ' A row without a record (typed in) is sent as its ListViewItem.
            Dim rec = If(SelectedRecord, If(_list.SelectedItems.Count > 0, _list.SelectedItems(0), Nothing))
            Dim args As New nedEventArgs(EventTypeFor(what), If(rec Is Nothing, 0L, RecordID(rec)), rec) With {.Refer = If(refer, "")}
            Callback.Invoke(Me, args)
            If source IsNot Nothing Then source.Cancel = args.Cancel
            Return args
        End Function

        ''' <summary>The event type the running front-end handles for an action.</summary>
        Private Shared Function EventTypeFor(what As Act) As EventTypes
            Select Case NucleusApplication.NucleusApp.FrontEnd
                Case NucleusApplication.FE.UGY : Return EventsUGY(what)
                Case NucleusApplication.FE.MD : Return EventsMD(what)
                Case NucleusApplication.FE.CO, NucleusApplication.FE.Community : Return EventsCO(what)
                Case Else : Return EventsGP(what)
            End Select
        End Function

    End Class

End Namespace
