Imports telroZo.Common

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A journal window: a list of records (care episodes, cytology requests, CoVid cases …) with
    ''' filter check boxes, a period, optional search text and view choice, and a bar of action
    ''' buttons. The front-end fills the list when the window asks for it (the refresh event) and
    ''' handles the buttons; a window with a <see cref="Connection"/> of its own fills itself.
    ''' Columns of the list whose names start with "_" are hidden record keys.
    ''' </summary>
    Partial Public Class Naplo
        Inherits Form

        ''' <summary>The names (nedEventArgs.Refer) of the buttons, in the order of the buttons' labels.</summary>
        Public Shared ReadOnly ButtonNames As String() = {"BtnAdd", "BtnDel", "BtnCheck", "BtnGrp", "BtnPrint", "BtnRep", "BtnMail", "BtnOpt", "BtnXls"}

        ''' <summary>The list of the window.</summary>
        Public ReadOnly Property Grid As New DevComponents.DotNetBar.Controls.DataGridViewX With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}

        ''' <summary>
        ''' The list's own data source: -1 = the front-end fills it on the refresh event;
        ''' 1 = the practice community's activities (<see cref="NucleusApplication.FillPraxKozNaplo"/>); 2 = the CoVid cases (<see cref="NucleusApplication.FillCoVidNaplo"/>).
        ''' </summary>
        Public ReadOnly Property Connection As Integer

        ''' <summary>The doctor's stamp number of the practice-community journal (Connection 1).</summary>
        Public Property PraxisPecset As String = ""
        ''' <summary>The EESZT unit of the practice-community journal (Connection 1).</summary>
        Public Property PraxisUnit As String = ""

        ''' <summary>Sets the practice whose community activities the journal lists, and fills the list.</summary>
        Public Sub Praxis(pecset As String, unitID As Object)
            PraxisPecset = If(pecset, "")
            PraxisUnit = Convert.ToString(unitID)
            ReloadData()
        End Sub

        Private ReadOnly _checks As CheckBox() = New CheckBox(3) {}
        Private ReadOnly _from As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy.MM.dd", .Width = 100}
        Private ReadOnly _to As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy.MM.dd", .Width = 100}
        Private ReadOnly _search As TextBox
        Private ReadOnly _view As ComboBox
        Private _loading As Boolean

        ''' <summary>
        ''' Builds the window. Labels that are Nothing or "" leave their check box or button out
        ''' (they keep their place in the order). The options that this window does not use yet
        ''' (lockable, leftRight, UseDateButtons, rightClickCopy, IsForUserReadState,
        ''' UseTransactions, AllowIOFiltering) are taken as the callers give them.
        ''' </summary>
        ''' <param name="title">The window title (the front-ends tell the journals apart by it).</param>
        ''' <param name="CheckBoxes">Labels of up to four filter check boxes.</param>
        ''' <param name="SearchFunct">Show a search text box.</param>
        ''' <param name="buttons">Labels of the action buttons, named by <see cref="ButtonNames"/>.</param>
        ''' <param name="FontDecriptor">The views of the list (a choice box), Nothing for one view.</param>
        ''' <param name="StartupLayout">An extra text field "label|value|E" (E = editable), or Nothing.</param>
        ''' <param name="Connection">The list's data source (see <see cref="Connection"/>).</param>
        Public Sub New(title As String, lockable As Boolean, CheckBoxes As String(), leftRight As Boolean, UseDateButtons As Boolean,
                       rightClickCopy As Boolean, IsForUserReadState As Boolean, UseTransactions As Boolean, SearchFunct As Boolean,
                       buttons As String(), FontDecriptor As String(), StartupLayout As String, Connection As Integer, AllowIOFiltering As Boolean)
            Text = title
            Me.Connection = Connection
            Size = New Size(900, 600)
            StartPosition = FormStartPosition.CenterScreen
            Dim top As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = True}
            _from.Value = New Date(Today.Year, 1, 1)
            _to.Value = Today
            top.Controls.AddRange({New Label With {.Text = "Időszak:", .AutoSize = True}, _from, _to})
            AddHandler _from.ValueChanged, AddressOf FilterChanged
            AddHandler _to.ValueChanged, AddressOf FilterChanged
            If CheckBoxes IsNot Nothing Then
                For i = 0 To Math.Min(CheckBoxes.Length, 4) - 1
                    If String.IsNullOrEmpty(CheckBoxes(i)) Then Continue For
                    _checks(i) = New CheckBox With {.Text = CheckBoxes(i), .AutoSize = True}
                    AddHandler _checks(i).CheckedChanged, AddressOf FilterChanged
                    top.Controls.Add(_checks(i))
                Next
            End If
            If FontDecriptor IsNot Nothing AndAlso FontDecriptor.Length > 0 Then
                _view = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140}
                _view.Items.AddRange(FontDecriptor)
                _view.SelectedIndex = 0
                AddHandler _view.SelectedIndexChanged, AddressOf FilterChanged
                top.Controls.Add(_view)
            End If
            If SearchFunct Then
                _search = New TextBox With {.Width = 150}
                AddHandler _search.TextChanged, AddressOf FilterChanged
                top.Controls.AddRange({New Label With {.Text = "Keresés:", .AutoSize = True}, _search})
            End If
            If Not String.IsNullOrEmpty(StartupLayout) Then
                Dim p = StartupLayout.Split("|"c)
                top.Controls.Add(New Label With {.Text = p(0), .AutoSize = True})
                top.Controls.Add(New TextBox With {.Name = "TB1", .Width = 120, .Text = If(p.Length > 1, p(1), ""), .ReadOnly = p.Length < 3 OrElse p(2) <> "E"})
            End If
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Right, .FlowDirection = FlowDirection.TopDown, .Width = 150}
            If buttons IsNot Nothing Then
                For i = 0 To Math.Min(buttons.Length, ButtonNames.Length) - 1
                    If String.IsNullOrEmpty(buttons(i)) Then Continue For
                    Dim b As New Button With {.Name = ButtonNames(i), .Text = buttons(i), .Width = 140, .Height = 30}
                    AddHandler b.Click, AddressOf ButtonClicked
                    bar.Controls.Add(b)
                Next
            End If
            Controls.Add(Grid)
            Controls.Add(bar)
            Controls.Add(top)
        End Sub

        ''' <summary>The start of the period.</summary>
        Public ReadOnly Property StartDate As Date
            Get
                Return _from.Value.Date
            End Get
        End Property

        ''' <summary>The end of the period.</summary>
        Public ReadOnly Property EndDate As Date
            Get
                Return _to.Value.Date
            End Get
        End Property

        ''' <summary>The chosen view of the list ("" with one view).</summary>
        Public ReadOnly Property CbValue As String
            Get
                Return If(_view Is Nothing, "", CStr(_view.SelectedItem))
            End Get
        End Property

        ''' <summary>New records may be added without a chosen row (the front-end's "new" button).</summary>
        Public Property CanAddNewNoRef As Boolean

        ''' <summary>The text of the current cell of the list ("" when there is none).</summary>
        Public ReadOnly Property SelectedCellText As String
            Get
                Return Convert.ToString(Grid.CurrentCell?.FormattedValue)
            End Get
        End Property

        ''' <summary>The text of the index-th extra text field (1: the StartupLayout field); Nothing when there is none or it is empty.</summary>
        Public Function GetTBText(index As Integer) As Object
            Dim tb = Controls.Find($"TB{index}", True).FirstOrDefault()
            Return If(tb Is Nothing OrElse tb.Text.Trim() = "", Nothing, tb.Text.Trim())
        End Function

        ''' <summary>The state of the check box at index (0..3); False when there is none.</summary>
        Public Function IsChecked(index As Integer) As Boolean
            Return index >= 0 AndAlso index < 4 AndAlso _checks(index) IsNot Nothing AndAlso _checks(index).Checked
        End Function

        ''' <summary>The table shown in the list (Nothing before the first fill).</summary>
        Public ReadOnly Property GridData As DataTable
            Get
                Return TryCast(Grid.DataSource, DataTable)
            End Get
        End Property

        ''' <summary>
        ''' Shows a table in the list; its columns named "_…" stay hidden (the record keys).
        ''' </summary>
        Public Sub SetData(table As DataTable)
            Grid.DataSource = table
            For Each c As DataGridViewColumn In Grid.Columns
                c.Visible = Not c.Name.StartsWith("_")
            Next
        End Sub

        ''' <summary>
        ''' The index-th hidden key (column "_…" in the order of the table) of the current row;
        ''' Nothing when no row is chosen.
        ''' </summary>
        Public Function GetSelectedRecKey(index As Integer) As Object
            Dim row = Grid.CurrentRow
            If row Is Nothing OrElse GridData Is Nothing Then Return Nothing
            Return KeyOf(row, index)
        End Function

        ''' <summary>The first hidden key of every selected row, as text.</summary>
        Public Function GetSelectedIDs() As String()
            If GridData Is Nothing Then Return New String() {}
            Return Grid.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(r) Convert.ToString(KeyOf(r, 0))).Where(Function(s) s <> "").ToArray()
        End Function

        Private Function KeyOf(row As DataGridViewRow, index As Integer) As Object
            Dim keys = GridData.Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName.StartsWith("_")).ToList()
            If index < 0 OrElse index >= keys.Count Then Return Nothing
            Dim v = row.Cells(keys(index).ColumnName).Value
            Return If(IsDBNull(v), Nothing, v)
        End Function

        ''' <summary>
        ''' Fills the list again: from the window's own data source, or by asking the front-end
        ''' (NucleusApp.ExtCallBackHandler) with the refresh event, whose Details are
        ''' {Grid, StartDate, EndDate, Connection, search text, check box 1..4, view}.
        ''' </summary>
        Public Sub ReloadData()
            If _loading Then Return
            _loading = True
            Try
                If Connection = 2 Then
                    NucleusApplication.NucleusApp.FillCoVidNaplo(Me)
                ElseIf Connection = 1 Then
                    NucleusApplication.NucleusApp.FillPraxKozNaplo(Me)
                Else
                    Dim details As Object() = {Grid, StartDate, EndDate, Connection, If(_search?.Text, ""), IsChecked(0), IsChecked(1), IsChecked(2), IsChecked(3), CbValue}
                    Dim kind = If(NucleusApplication.NucleusApp.FrontEnd = NucleusApplication.FE.CO, EventTypes.onSavePanel, EventTypes.RefreshNaplo)
                    Raise(New nedEventArgs(kind, 0, details), details)
                End If
            Finally
                _loading = False
            End Try
        End Sub

        ''' <summary>
        ''' Hands an event to the front-end's callback, with the array in Details when there is one.
        ''' </summary>
        Private Sub Raise(e As nedEventArgs, details As Object())
            If details IsNot Nothing Then e.Details = details
            NucleusApplication.NucleusApp.ExtCallBackHandler?.Invoke(Me, e)
        End Sub

        Private Sub FilterChanged(sender As Object, e As EventArgs)
            If Visible Then ReloadData()
        End Sub

        ''' <summary>
        ''' A button: the front-end gets it (GP/UGY as SideBarButtonClick, MD as PanelToolClicked,
        ''' CO as onNaploButtonClick) with the button's name in Refer and the current row's first
        ''' key in Id.
        ''' </summary>
        Private Sub ButtonClicked(sender As Object, e As EventArgs)
            Dim kind As EventTypes
            Select Case NucleusApplication.NucleusApp.FrontEnd
                Case NucleusApplication.FE.GP, NucleusApplication.FE.UGY : kind = EventTypes.SideBarButtonClick
                Case NucleusApplication.FE.CO : kind = EventTypes.onNaploButtonClick
                Case Else : kind = EventTypes.PanelToolClicked
            End Select
            Dim id As Long
            Long.TryParse(Convert.ToString(GetSelectedRecKey(0)), id)
            Raise(New nedEventArgs(kind, id) With {.Refer = CType(sender, Control).Name}, Nothing)
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            ReloadData()
        End Sub

    End Class

End Namespace
