Imports telroZo.Nucleus

Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' What the program does with a built panel: showing, hiding, locking and renaming its
    ''' controls, combo boxes with code/text entries, the lists (nedListView) and saving.
    ''' </summary>
    Partial Public Class nedFormPanel

        Private _defRTBFont As Font

        ''' <summary>A value of the form definition's Panel element (Param) the program reads, e.g. the RecordKey to load.</summary>
        Public Property Param As String = ""
        ''' <summary>The XML the panel was last filled from or saved as ("" for none).</summary>
        Public Property DataXML As String = ""
        ''' <summary>A value was changed by the user since the panel was filled, built or saved.</summary>
        Public Property HasChanged As Boolean

        ''' <summary>The font of the panel's memo fields (RichTextBox); set before <see cref="Initialize"/> or any time after.</summary>
        Public Property DefRTBFont As Font
            Get
                Return _defRTBFont
            End Get
            Set(value As Font)
                _defRTBFont = value
                If value Is Nothing Then Return
                For Each rtb In Controls.OfType(Of RichTextBox)()
                    rtb.Font = value
                Next
            End Set
        End Property

        ''' <summary>Hides (or with hide = False shows) a control and its caption; a missing control is left alone.</summary>
        Public Sub HideControl(name As String, Optional hide As Boolean = True)
            Dim c = GetControl(name, True)
            If c Is Nothing Then Return
            c.Visible = Not hide
            Dim cap As Label = Nothing
            If _captions.TryGetValue(name, cap) Then cap.Visible = Not hide
        End Sub

        ''' <summary>Shows every control of the panel.</summary>
        Public Sub ShowAll()
            For Each c As Control In Controls
                c.Visible = True
            Next
        End Sub

        ''' <summary>Hides every control of the panel.</summary>
        Public Sub HideAll()
            For Each c As Control In Controls
                c.Visible = False
            Next
        End Sub

        ''' <summary>
        ''' Gives a control a new name (with its caption and mandatory mark); a name starting with
        ''' "_" takes it out of the saved values, one without "_" puts it in.
        ''' </summary>
        Public Sub RenameControl(oldName As String, newName As String)
            Dim c = GetControl(oldName, True)
            If c Is Nothing Then Return
            c.Name = newName
            If CStr(c.Tag) = oldName Then c.Tag = newName
            Dim cap As Label = Nothing
            If _captions.TryGetValue(oldName, cap) Then
                _captions.Remove(oldName)
                _captions(newName) = cap
            End If
            If _mandatory.Remove(oldName) Then _mandatory.Add(newName)
        End Sub

        ''' <summary>Marks a control as one that must be filled (or, with False, as optional).</summary>
        Public Sub SetControlMandatory(name As String, mandatory As Boolean)
            If mandatory Then _mandatory.Add(name) Else _mandatory.Remove(name)
        End Sub

        ''' <summary>
        ''' True when every visible mandatory control is filled (a check box: ticked); otherwise
        ''' the first empty one gets the focus and the result is False.
        ''' </summary>
        Public Function Validate() As Boolean
            For Each ctlName In _mandatory
                Dim c = GetControl(ctlName, True)
                If c Is Nothing OrElse Not c.Visible Then Continue For
                Dim v = GetControlValue(ctlName)
                If v.Trim() = "" OrElse (TypeOf c Is CheckBox AndAlso v = "False") Then
                    c.Focus()
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>Puts the focus on a control.</summary>
        Public Sub SetFocus(name As String)
            Dim c = GetControl(name, True)
            If c Is Nothing Then Return
            If Not c.Focus() Then c.Select()
        End Sub

        ''' <summary>
        ''' Locks (lock = True) or unlocks the inputs of the panel. With level -1 the buttons are
        ''' left as they are; otherwise they are disabled and enabled with the inputs.
        ''' </summary>
        Public Sub LockControls(lock As Boolean, Optional level As Integer = 0)
            For Each c As Control In Controls
                If TypeOf c Is TextBoxBase Then
                    CType(c, TextBoxBase).ReadOnly = lock
                ElseIf TypeOf c Is ComboBox OrElse TypeOf c Is CheckBox Then
                    c.Enabled = Not lock
                ElseIf TypeOf c Is Button AndAlso level <> -1 Then
                    c.Enabled = Not lock
                End If
            Next
        End Sub

        ''' <summary>Whether a check box is ticked; False when there is no such check box.</summary>
        Public Function CBStat(name As String) As Boolean
            Dim cb = TryCast(GetControl(name, True), CheckBox)
            Return cb IsNot Nothing AndAlso cb.Checked
        End Function

        ''' <summary>
        ''' The code of a combo box's choice: the Value of a code/text entry, the part before
        ''' " - " of a "code - text" entry, else the text; "" when there is no such combo box.
        ''' </summary>
        Public Function GetComboValue(name As String) As String
            Dim cb = TryCast(GetControl(name, True), ComboBox)
            If cb Is Nothing Then Return ""
            Dim item = TryCast(cb.SelectedItem, ComboItem)
            If item Is Nothing Then item = cb.Items.OfType(Of ComboItem)().FirstOrDefault(Function(i) i.Text = cb.Text)
            If item IsNot Nothing Then Return item.Value
            Dim pos = cb.Text.IndexOf(" - ")
            Return If(pos > 0, cb.Text.Substring(0, pos), cb.Text)
        End Function

        ''' <summary>
        ''' Chooses the entry of a combo box whose code is value (a code/text entry's Value, or a
        ''' "code - text" entry); when none has it, the text becomes the value.
        ''' </summary>
        Public Sub SetComboValue(name As String, value As String)
            Dim cb = TryCast(GetControl(name, True), ComboBox)
            If cb Is Nothing Then Return
            value = If(value, "")
            For i = 0 To cb.Items.Count - 1
                Dim it = cb.Items(i)
                Dim ci = TryCast(it, ComboItem)
                If (ci IsNot Nothing AndAlso ci.Value = value) OrElse (ci Is Nothing AndAlso (CStr(it) = value OrElse CStr(it).StartsWith(value & " - "))) Then
                    cb.SelectedIndex = i
                    Return
                End If
            Next
            cb.SelectedIndex = -1
            cb.Text = value
        End Sub

        ''' <summary>
        ''' Fills a combo box from a table: the first column is an entry's code, the second (if
        ''' any) its text; then chooses selValue (see <see cref="SetComboValue"/>).
        ''' </summary>
        Public Sub AddComboSource(combo As Control, table As DataTable, selValue As String)
            Dim cb = TryCast(combo, ComboBox)
            If cb Is Nothing OrElse table Is Nothing Then Return
            Dim wasLoading = _loading
            _loading = True
            cb.BeginUpdate()
            cb.Items.Clear()
            For Each row As DataRow In table.Rows
                Dim code = Convert.ToString(row(0))
                cb.Items.Add(New ComboItem(code, If(table.Columns.Count > 1, Convert.ToString(row(1)), code)))
            Next
            cb.EndUpdate()
            If Not String.IsNullOrEmpty(selValue) Then SetComboValue(cb.Name, selValue)
            _loading = wasLoading
        End Sub

        ''' <summary>
        ''' Adds a menu of choices to a button (right click opens it). A choice is sent to the
        ''' callback as a button event whose Refer is code and Content the choice's text; empty
        ''' choices are skipped.
        ''' </summary>
        Public Sub AddButtonSubItems(buttonName As String, code As String, ParamArray items() As String)
            Dim btn = GetControl(buttonName, True)
            If btn Is Nothing OrElse items Is Nothing Then Return
            If btn.ContextMenuStrip Is Nothing Then btn.ContextMenuStrip = New ContextMenuStrip
            For Each item In items
                If String.IsNullOrEmpty(item) Then Continue For
                Dim t = item
                btn.ContextMenuStrip.Items.Add(t, Nothing, Sub() _callback?.Invoke(Me, New nedEventArgs(SubItemEvent(), 0, t) With {.Refer = code}))
            Next
        End Sub

        ''' <summary>The event type each front-end handles a button's menu choice under.</summary>
        Private Shared Function SubItemEvent() As EventTypes
            Select Case NucleusApplication.NucleusApp.FrontEnd
                Case NucleusApplication.FE.MD : Return EventTypes.ButtonClick
                Case NucleusApplication.FE.CO : Return EventTypes.onReportElementClick
                Case Else : Return EventTypes.ButtonClicked
            End Select
        End Function

        ''' <summary>The list with that name (a table's list); Nothing when the panel has none.</summary>
        Public Function FindListView(name As String) As nedListView
            Return TryCast(ListOf(name), nedListView)
        End Function

        ''' <summary>The list control of that name: a list, or the list of a table (nedTableView); Nothing when none.</summary>
        Private Function ListOf(name As String) As ListView
            Dim c = GetControl(name, True)
            Return If(TryCast(c, ListView), TryCast(c, Controls.nedTableView)?.TableControl)
        End Function

        ''' <summary>
        ''' Fills a list from a table: one column per table column (a column called ID is kept
        ''' narrow and is also the row's Tag), the rows in the order of sort (a DataView sort
        ''' expression such as "[Dátum] Desc"; Nothing keeps the table's order).
        ''' </summary>
        Public Sub PopulateListview(name As String, table As DataTable, Optional sort As String = Nothing)
            Dim lv = ListOf(name)
            If lv Is Nothing Then Return
            lv.BeginUpdate()
            lv.Items.Clear()
            If table IsNot Nothing AndAlso table.Columns.Count > 0 Then
                SetColumns(lv, table.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToList())
                Dim view As New DataView(table)
                If Not String.IsNullOrEmpty(sort) Then view.Sort = sort
                Dim idCol = table.Columns.IndexOf("ID")
                For Each r As DataRowView In view
                    Dim it As New ListViewItem(r.Row.ItemArray.Select(Function(v) If(IsDBNull(v), "", Convert.ToString(v))).ToArray())
                    If idCol >= 0 Then it.Tag = r.Row(idCol)
                    lv.Items.Add(it)
                Next
            End If
            lv.EndUpdate()
            KeepInputRow(lv)
        End Sub

        ''' <summary>Fills a list with the rows given (sort is not used: the rows come in order).</summary>
        Public Sub PopulateListview(name As String, items As ListViewItem(), Optional sort As String = Nothing)
            Dim lv = ListOf(name)
            If lv Is Nothing Then Return
            lv.BeginUpdate()
            lv.Items.Clear()
            If items IsNot Nothing Then lv.Items.AddRange(items)
            lv.EndUpdate()
            KeepInputRow(lv)
        End Sub

        ''' <summary>Fills a list with one line per text, in the order given (sort "Asc"/"Desc" orders them).</summary>
        Public Sub PopulateListview(name As String, lines As List(Of String), sort As String)
            If lines Is Nothing Then lines = New List(Of String)
            Dim ordered As IEnumerable(Of String) = lines
            If Not String.IsNullOrEmpty(sort) Then ordered = If(sort.EndsWith("Desc", StringComparison.OrdinalIgnoreCase), lines.OrderByDescending(Function(s) s), lines.OrderBy(Function(s) s))
            PopulateListview(name, ordered.Select(Function(s) New ListViewItem(s)).ToArray())
        End Sub

        ''' <summary>Keeps the columns the list has when their names match, else makes them anew.</summary>
        Private Shared Sub SetColumns(lv As ListView, names As List(Of String))
            Dim same = lv.Columns.Count = names.Count AndAlso Enumerable.Range(0, names.Count).All(Function(i) ColumnKey(lv.Columns(i)) = names(i))
            If same Then Return
            lv.Columns.Clear()
            For Each n In names
                lv.Columns.Add(n, n, If(n = "ID", 0, 100))
            Next
        End Sub

        ''' <summary>Adds a row (one text per column) to the end of a list.</summary>
        Public Sub AddRowToListview(name As String, row As String())
            Dim lv = ListOf(name)
            If lv Is Nothing OrElse row Is Nothing Then Return
            lv.Items.Add(New ListViewItem(row.Select(Function(s) If(s, "")).ToArray()))
            HasChanged = True
        End Sub

        ''' <summary>
        ''' The rows of a list, each as format (String.Format) filled with the row's column texts,
        ''' joined by separator; "" when the list is missing or empty.
        ''' </summary>
        Public Function GetListViewContentFormatted(name As String, format As String, separator As String) As String
            Dim lv = ListOf(name)
            If lv Is Nothing Then Return ""
            Dim cols = Math.Max(lv.Columns.Count, 1)
            Return String.Join(separator, lv.Items.Cast(Of ListViewItem)().Select(
                Function(it) String.Format(format, Enumerable.Range(0, cols).Select(Function(i) CObj(If(i < it.SubItems.Count, it.SubItems(i).Text, ""))).ToArray())))
        End Function

        ''' <summary>
        ''' Saves the panel as its Data record (<see cref="NucleusApplication.SavePanelToDB"/>);
        ''' the values saved become <see cref="DataXML"/>. Returns the record's ID (0 = not saved).
        ''' </summary>
        Public Function SavePanel() As Long
            Dim id = NucleusApplication.NucleusApp.SavePanelToDB(Me, 0, 0)
            If id > 0 Then
                DataXML = CreateXML()
                HasChanged = False
            End If
            Return id
        End Function

        ''' <summary>
        ''' Builds the panel anew, empty, as a new record (RecordID 0) with the callback it had;
        ''' the changes made since it was filled are dropped.
        ''' </summary>
        Public Sub ReInitialize()
            RecordID = 0
            DataXML = ""
            _loadedKey = ""
            Initialize(_callback)
        End Sub

    End Class

End Namespace
