Imports telroZo.Common.nedForms.Controls

Namespace telroZo.Common.nedForms

    Partial Public Class nedListView

        Private _editBox As nedTextInput
        Private _editItem As ListViewItem
        Private _editColumn As Integer = -1
        Private _clickedColumn As Integer = -1

        ''' <summary>
        ''' Raised when an in-place edit ends (Enter or leaving the box), before the box's text is
        ''' written into the cell: Refer = the column's name, Content = the row, Id = the row's index.
        ''' A handler reads/changes the row through <see cref="EditBox"/>, <see cref="GetColumnText"/>
        ''' and <see cref="SetColumnText"/>; setting Cancel keeps the cell as the handler left it.
        ''' </summary>
        Public Event ItemEdited As EventHandler(Of nedEventArgs)

        ''' <summary>When True a click on a cell opens an input over it (<see cref="EditBox"/>).</summary>
        Public Property Editable As Boolean

        ''' <summary>The control that shows this list's data (e.g. the audiogram beside its value list).</summary>
        Public Property AssignedCtl As Control

        ''' <summary>The input over the cell being edited, named after its column; Nothing when no cell is edited.</summary>
        Public ReadOnly Property EditBox As nedTextInput
            Get
                Return If(_editItem Is Nothing, Nothing, _editBox)
            End Get
        End Property

        ''' <summary>The row whose cell is being edited; Nothing when no cell is edited.</summary>
        Public ReadOnly Property EditRow As ListViewItem
            Get
                Return _editItem
            End Get
        End Property

        ''' <summary>True when the list has no row holding any text.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                For i = 0 To Items.Count - 1
                    If Not IsEmptyRow(i) Then Return False
                Next
                Return True
            End Get
        End Property

        ''' <summary>True when the row exists and all its cells are blank.</summary>
        Public Function IsEmptyRow(index As Integer) As Boolean
            If index < 0 OrElse index >= Items.Count Then Return False
            Return Items(index).SubItems.Cast(Of ListViewItem.ListViewSubItem)().All(Function(s) String.IsNullOrWhiteSpace(s.Text))
        End Function

        ''' <summary>Adds a row of empty cells (one per column) at the end, where a new entry can be typed.</summary>
        Public Function AddEmptyRow() As ListViewItem
            Return Items.Add(New ListViewItem(Enumerable.Repeat("", Math.Max(1, Columns.Count)).ToArray()))
        End Function

        ''' <summary>True when a row has exactly that text in the column.</summary>
        Public Function ContainsData(column As Integer, text As String) As Boolean
            Return Items.Cast(Of ListViewItem)().Any(Function(i) column < i.SubItems.Count AndAlso i.SubItems(column).Text = text)
        End Function

        ''' <summary>The index of the column with that Name or header text (ignoring case); -1 when none.</summary>
        Public Function ColumnIndexOf(name As String) As Integer
            For i = 0 To Columns.Count - 1
                If String.Equals(Columns(i).Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Columns(i).Text, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>The row being edited, else the selected one.</summary>
        Private Function CurrentRow() As ListViewItem
            If _editItem IsNot Nothing Then Return _editItem
            Return If(SelectedItems.Count > 0, SelectedItems(0), Nothing)
        End Function

        ''' <summary>The text of a column (by Name or header) of the row being edited or selected; "" when there is none.</summary>
        Public Function GetColumnText(column As String) As String
            Dim row = CurrentRow(), i = ColumnIndexOf(column)
            If row Is Nothing OrElse i < 0 OrElse i >= row.SubItems.Count Then Return ""
            If row Is _editItem AndAlso i = _editColumn Then Return _editBox.Text
            Return row.SubItems(i).Text
        End Function

        ''' <summary>Sets a column (by Name or header) of the row being edited or selected (and the input when it edits that column).</summary>
        Public Sub SetColumnText(column As String, text As String)
            Dim row = CurrentRow(), i = ColumnIndexOf(column)
            If row Is Nothing OrElse i < 0 Then Return
            While row.SubItems.Count <= i
                row.SubItems.Add("")
            End While
            row.SubItems(i).Text = If(text, "")
            If row Is _editItem AndAlso i = _editColumn Then _editBox.Text = If(text, "")
        End Sub

        ''' <summary>The header text of the column last clicked ("" when none).</summary>
        Public Function GetClickedColumnnName() As String
            Return If(_clickedColumn >= 0 AndAlso _clickedColumn < Columns.Count, Columns(_clickedColumn).Text, "")
        End Function

        ''' <summary>
        ''' Fills the list from a table: the rows (in the order sort gives, a DataView sort
        ''' expression; Nothing keeps theirs) replace the list's; the list's columns take the
        ''' table's columns of the same name (else the one at the same place); a list without
        ''' columns gets one per table column.
        ''' </summary>
        Public Sub Populate(data As DataTable, sort As String)
            BeginUpdate()
            Items.Clear()
            If data IsNot Nothing Then
                If Columns.Count = 0 Then
                    For Each c As DataColumn In data.Columns
                        Columns.Add(c.ColumnName, c.ColumnName, 100)
                    Next
                End If
                Dim map = Enumerable.Range(0, Columns.Count).Select(Function(i)
                                                                         Dim h = Columns(i)
                                                                         If data.Columns.Contains(h.Name) AndAlso h.Name <> "" Then Return data.Columns.IndexOf(h.Name)
                                                                         If data.Columns.Contains(h.Text) Then Return data.Columns.IndexOf(h.Text)
                                                                         Return If(i < data.Columns.Count, i, -1)
                                                                     End Function).ToArray()
                Dim view As New DataView(data)
                If Not String.IsNullOrEmpty(sort) Then view.Sort = sort
                For Each r As DataRowView In view
                    Items.Add(New ListViewItem(map.Select(Function(m) If(m < 0 OrElse IsDBNull(r(m)), "", r(m).ToString())).ToArray()))
                Next
            End If
            EndUpdate()
        End Sub

        ''' <summary>The rows as a table whose columns are named by the headers (text values).</summary>
        Public Function GetData() As DataTable
            Dim dt As New DataTable(Name)
            For Each h As ColumnHeader In Columns
                Dim n = If(h.Text <> "", h.Text, h.Name), k = n, i = 1
                While dt.Columns.Contains(k)
                    i += 1 : k = n & i
                End While
                dt.Columns.Add(k, GetType(String))
            Next
            For Each li As ListViewItem In Items
                dt.Rows.Add(Enumerable.Range(0, dt.Columns.Count).Select(Function(i) CObj(If(i < li.SubItems.Count, li.SubItems(i).Text, ""))).ToArray())
            Next
            Return dt
        End Function

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            Dim hit = HitTest(e.Location)
            _clickedColumn = If(hit.SubItem Is Nothing, -1, hit.Item.SubItems.IndexOf(hit.SubItem))
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If Editable AndAlso e.Button = MouseButtons.Left AndAlso _clickedColumn >= 0 Then
                Dim hit = HitTest(e.Location)
                If hit.Item IsNot Nothing Then BeginEdit(hit.Item, _clickedColumn)
            End If
        End Sub

        ''' <summary>A click below the rows of an editable list opens a new row's first cell.</summary>
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If Not Editable OrElse e.Button <> MouseButtons.Left OrElse HitTest(e.Location).Item IsNot Nothing Then Return
            BeginEdit(If(Items.Count > 0 AndAlso IsEmptyRow(Items.Count - 1), Items(Items.Count - 1), AddEmptyRow()), 0)
        End Sub

        ''' <summary>Opens the input over a cell.</summary>
        Private Sub BeginEdit(item As ListViewItem, column As Integer)
            EndEdit(True)
            If _editBox Is Nothing Then
                _editBox = New nedTextInput With {.BorderStyle = BorderStyle.FixedSingle, .Visible = False}
                AddHandler _editBox.KeyDown, AddressOf EditBox_KeyDown
                AddHandler _editBox.Leave, Sub() EndEdit(True)
                Controls.Add(_editBox)
            End If
            While item.SubItems.Count <= column
                item.SubItems.Add("")
            End While
            _editItem = item
            _editColumn = column
            Dim h = Columns(column)
            _editBox.Name = If(h.Name <> "", h.Name, h.Text)
            _editBox.Bounds = item.SubItems(column).Bounds
            If column = 0 Then _editBox.Width = h.Width
            _editBox.Text = item.SubItems(column).Text
            _editBox.Modified = False
            _editBox.Visible = True
            _editBox.Focus()
            _editBox.SelectAll()
        End Sub

        Private Sub EditBox_KeyDown(sender As Object, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter
                    e.SuppressKeyPress = True
                    EndEdit(True)
                    Focus()
                Case Keys.Escape
                    e.SuppressKeyPress = True
                    EndEdit(False)
                    Focus()
            End Select
        End Sub

        ''' <summary>
        ''' Closes the input; with commit the ItemEdited handlers see it first and, unless they
        ''' cancel, its text goes into the cell. A row typed into at the end gets a new empty row after it.
        ''' </summary>
        Private Sub EndEdit(commit As Boolean)
            Dim item = _editItem
            If item Is Nothing Then Return
            If commit Then
                Dim args As New nedEventArgs(EventTypes.FieldChanged, item.Index, item) With {.Refer = _editBox.Name}
                RaiseEvent ItemEdited(Me, args)
                If Not args.Cancel AndAlso _editItem IsNot Nothing Then item.SubItems(_editColumn).Text = _editBox.Text
            End If
            _editItem = Nothing
            _editColumn = -1
            _editBox.Visible = False
            If commit AndAlso item.ListView Is Me AndAlso item.Index = Items.Count - 1 AndAlso Not IsEmptyRow(item.Index) Then AddEmptyRow()
        End Sub

    End Class

End Namespace
