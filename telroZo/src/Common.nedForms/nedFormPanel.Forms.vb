Imports System.Text.RegularExpressions
Imports System.Xml
Imports telroZo.Nucleus.Common

Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' The panel as a form builds it: the panel definition (<see cref="Descriptor"/>, see
    ''' <see cref="ResourceMgr"/> for its XML) turns into controls in <see cref="Initialize"/>, the
    ''' values travel as a Data record ("&lt;Record NAME="value" … /&gt;").
    ''' </summary>
    Partial Public Class nedFormPanel

        ''' <summary>The name of the panel definition (Resources, type 'nedPanel').</summary>
        Public Property PanelXMLName As String = ""
        ''' <summary>The version of the panel definition.</summary>
        Public Property PanelXMLVersion As Integer = 1
        ''' <summary>The panel definition; set before <see cref="Initialize"/>.</summary>
        Public Property Descriptor As ResourceMgr.PanelDescriptor
        ''' <summary>The Data RecordType the panel is saved as ("" = not saved).</summary>
        Public Property RecordType As String = ""
        ''' <summary>The Data Version of the record.</summary>
        Public Property RecordVersion As Integer = 1
        ''' <summary>The Data ID of the record (0 while not saved).</summary>
        Public Property RecordID As Long
        ''' <summary>The Data Root of the record.</summary>
        Public Property RecordRoot As Long
        ''' <summary>The Data Parent of the record.</summary>
        Public Property RecordParent As Long
        ''' <summary>The name of the panel whose record is this one's parent ("" = the root panel).</summary>
        Public Property ParentPanel As String = ""
        ''' <summary>True once <see cref="Initialize"/> built the controls.</summary>
        Public ReadOnly Property IsInitialized As Boolean

        Private _callback As EventHandler
        Private _readOnly As Boolean
        Private _loading As Boolean
        ''' <summary>The caption label of each input that has one, by the input's name.</summary>
        Private ReadOnly _captions As New Dictionary(Of String, Label)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The names of the inputs that must be filled (<see cref="Validate"/>).</summary>
        Private ReadOnly _mandatory As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Builds the controls of the definition and sends their messages (oEventArgs) to the
        ''' callback: Event/Verify of a control, a button's click (From="list": as that list; Target="list": with it as Target), a list row's double click,
        ''' the end of typing in a list's cell (Edit="message", as the list), F1/F2/F3/Alt+F1 on an input (F3 also on a list)
        ''' ("F1Pressed" …, Source = the control's List or name), F4 on an input ("SpecialKey"), and "ComboBoxPopulate" for a combo
        ''' box with a Source (Source = its SQL, Key = the value to select) so that the program
        ''' fills it (<see cref="AddComboSource"/>).
        ''' </summary>
        Public Sub Initialize(callback As EventHandler)
            _callback = callback
            _loading = True
            SuspendLayout()
            Controls.Clear()
            _captions.Clear()
            _mandatory.Clear()
            Dim def = If(Descriptor?.Definition, New XElement("nedPanel"))
            If Descriptor IsNot Nothing AndAlso Not Descriptor.BackColor.IsEmpty Then BackColor = Descriptor.BackColor
            If RecordType = "" Then RecordType = If(def.Attribute("RecordType")?.Value, "")
            Dim y = 4, bottom = 4, right = 0
            If def.Attribute("Text") IsNot Nothing Then
                Controls.Add(New Label With {.Text = def.Attribute("Text").Value, .Location = New Point(4, 4), .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)})
                y = 24
            End If
            Dim sources As New List(Of KeyValuePair(Of Control, String))
            For Each c In def.Elements("Control")
                Dim a = Function(n As String) If(c.Attribute(n)?.Value, "")
                Dim ctl = MakeControl(a("Type"), a("Name"), a("Items"), a("Columns"))
                ' A Mask gives the input a fixed form ("000/000"): its text always holds every position, blanks for the empty ones.
                If a("Mask") <> "" Then CType(ctl, Controls.nedTextInput).Mask = a("Mask")
                Dim x = If(a("X") = "", 4, CInt(a("X")))
                Dim cy = If(a("Y") = "", y, CInt(a("Y")))
                If a("Label") = "" Then
                ElseIf TypeOf ctl Is Label OrElse TypeOf ctl Is Button OrElse TypeOf ctl Is CheckBox Then
                    ctl.Text = a("Label")
                Else
                    ' The caption stands left of the input.
                    Dim cap As New Label With {.Text = a("Label"), .Location = New Point(x, cy + 3), .Size = New Size(152, 16)}
                    Controls.Add(cap)
                    _captions(ctl.Name) = cap
                    x += 156
                End If
                ctl.Location = New Point(x, cy)
                If a("Width") <> "" Then ctl.Width = CInt(a("Width"))
                If a("Height") <> "" Then ctl.Height = CInt(a("Height"))
                If TypeOf ctl Is RichTextBox AndAlso _defRTBFont IsNot Nothing Then ctl.Font = _defRTBFont
                ' An input with a List keeps it in its Tag (its events' source); any other Tag is the program's own, Nothing until it
                ' sets one (a TAJ label's one-shot flag, the sex and age that CalcBMI caches in TESTZS's Tag).
                If a("List") <> "" AndAlso Not TypeOf ctl Is Label Then ctl.Tag = a("List")
                If a("Value") <> "" Then ctl.Text = a("Value")
                If TypeOf ctl Is ListView Then CType(ctl, ListView).CheckBoxes = a("CheckBoxes").Equals("True", StringComparison.OrdinalIgnoreCase)
                Controls.Add(ctl)
                Wire(ctl, a("Event"), a("Verify"), a("From") & a("Target"), a("From") <> "", a("Edit"))
                If TypeOf ctl Is nedListView Then WireList(CType(ctl, nedListView), a("Delete"), a("Deleted"))
                ' A button group's buttons: <Button Name Label Event/> inside the control.
                For Each b In c.Elements("Button")
                    Dim btn As New Button With {.Name = CStr(b.Attribute("Name")), .Text = CStr(b.Attribute("Label")), .AutoSize = True}
                    btn.Tag = btn.Name
                    ctl.Controls.Add(btn)
                    Wire(btn, If(b.Attribute("Event")?.Value, ""), "")
                Next
                ' A button's Items are the choices of its menu, each sent with its List as the code.
                If TypeOf ctl Is Button AndAlso a("Items") <> "" Then AddButtonSubItems(ctl.Name, a("List"), a("Items").Split("|"c))
                ' A multi-panel shows the root's record of the type its List names, and its changes go to the callback.
                If TypeOf ctl Is nedMultiPanel Then
                    CType(ctl, nedMultiPanel).Callback = callback
                    Dim rec = If(RecordRoot > 0 AndAlso a("List") <> "", telroZo.Nucleus.NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType=@Type", "@Root", RecordRoot, "@Type", a("List")), Nothing)
                    If rec IsNot Nothing AndAlso Not IsDBNull(rec) Then CType(ctl, nedMultiPanel).PopulatePanel(CStr(rec))
                End If
                ' An audiogram draws the rows of the list its List attribute names.
                If TypeOf ctl Is Audiogramm AndAlso TypeOf GetControl(a("List"), False) Is nedListView Then CType(GetControl(a("List"), False), nedListView).AssignedCtl = ctl
                If a("Mandatory").Equals("True", StringComparison.OrdinalIgnoreCase) Then _mandatory.Add(ctl.Name)
                If a("Editable").Equals("True", StringComparison.OrdinalIgnoreCase) AndAlso ListOf(ctl.Name) IsNot Nothing Then CType(ListOf(ctl.Name), nedListView).Editable = True
                KeepInputRow(ListOf(ctl.Name))
                If a("Source") <> "" AndAlso TypeOf ctl Is ComboBox Then sources.Add(New KeyValuePair(Of Control, String)(ctl, a("Source")))
                bottom = Math.Max(bottom, ctl.Bottom)
                right = Math.Max(right, ctl.Right)
                y = bottom + 4
                If a("Visible").Equals("False", StringComparison.OrdinalIgnoreCase) Then HideControl(ctl.Name, True)
            Next
            Size = New Size(If(def.Attribute("Width") Is Nothing, right + 8, CInt(def.Attribute("Width").Value)), bottom + 8)
            ResumeLayout()
            _IsInitialized = True
            [ReadOnly] = _readOnly
            For Each s In sources
                _callback?.Invoke(Me, New oEventArgs("ComboBoxPopulate", s.Key, s.Value, ""))
            Next
            _loading = False
            HasChanged = False
        End Sub

        Private Shared Function MakeControl(type As String, name As String, items As String, columns As String) As Control
            Dim ctl As Control
            Select Case type
                Case "Memo" : ctl = New Controls.nedFormattedTextBox With {.Size = New Size(400, 60)}
                Case "ComboBox"
                    Dim cb As New ComboBox With {.Width = 200}
                    If items <> "" Then cb.Items.AddRange(items.Split("|"c))
                    ctl = cb
                Case "CheckBox" : ctl = New CheckBox With {.AutoSize = True}
                Case "WebBrowser" : ctl = New WebBrowser With {.Size = New Size(600, 300)}
                Case "Label" : ctl = New Label With {.AutoSize = True}
                Case "ButtonGroup" : ctl = New Controls.nedButtonGroup With {.AutoSize = True, .WrapContents = False}
                Case "Audiogram" : ctl = New Audiogramm
                Case "MultiPanel" : ctl = New nedMultiPanel(name, items.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)) With {.Size = New Size(500, 120)}
                Case "Button" : ctl = New Button With {.AutoSize = True}
                Case "ListView"
                    Dim lv As New nedListView With {.View = View.Details, .FullRowSelect = True, .HideSelection = False, .Size = New Size(400, 120)}
                    If columns <> "" Then
                        ' A column is its rows' member name, or "member=header", as a table's.
                        For Each col In columns.Split("|"c)
                            lv.Columns.Add(col.Split("="c)(0), col.Split("="c).Last(), 100)
                        Next
                    End If
                    ' Items gives the rows a new list starts with (their first column).
                    For Each it In items.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        lv.Items.Add(it)
                    Next
                    lv.EnableSortOnColumnClick()
                    ctl = lv
                Case "TableView"
                    Dim tv As New Controls.nedTableView With {.Size = New Size(400, 120)}
                    ' A column is its record member's name, or "member=header".
                    For Each col In columns.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        tv.TableControl.Columns.Add(col.Split("="c)(0), col.Split("="c).Last(), 100)
                    Next
                    ctl = tv
                Case Else : ctl = New Controls.nedTextInput With {.Width = 200}
            End Select
            ctl.Name = name
            Return ctl
        End Function

        Private Sub Wire(ctl As Control, changeMsg As String, verifyMsg As String, Optional listName As String = "", Optional fromList As Boolean = False, Optional editMsg As String = "")
            If TypeOf ctl Is Button Then
                ' A button may act on a list (a table: its rows' list): From="list" sends its Event as that list,
                ' Target="list" with that list as the Target, e.g. to open or delete the list's selected row.
                AddHandler ctl.Click, Sub()
                                          Dim lst = If(listName = "", Nothing, GetControl(listName, True))
                                          If TypeOf lst Is Controls.nedTableView Then lst = CType(lst, Controls.nedTableView).TableControl
                                          If changeMsg = "" AndAlso ctl.ContextMenuStrip IsNot Nothing Then
                                              ' A button without an Event opens the menu of its sub-items (AddButtonSubItems).
                                              ctl.ContextMenuStrip.Show(ctl, 0, ctl.Height)
                                          ElseIf lst Is Nothing Then
                                              Raise(If(changeMsg = "", ctl.Name, changeMsg), ctl)
                                          Else
                                              _callback?.Invoke(If(fromList, lst, CObj(Me)), New oEventArgs(changeMsg, lst, listName))
                                          End If
                                      End Sub
                Return
            End If
            ' A list (or a table's list) with an Edit message, or else a Verify, takes typing into its cells and sends that
            ' message as the list when a cell's typing ends.
            Dim edited = If(TryCast(ctl, nedListView), TryCast(ctl, Controls.nedTableView)?.TableControl)
            Dim editedMsg = If(editMsg <> "", editMsg, verifyMsg)
            If edited IsNot Nothing AndAlso editedMsg <> "" Then
                edited.Editable = True
                AddHandler edited.ItemEdited, Sub() _callback?.Invoke(edited, New oEventArgs(editedMsg, edited, CStr(ctl.Tag)))
            End If
            If TypeOf ctl Is Controls.nedTableView Then CType(ctl, Controls.nedTableView).Callback = _callback
            If TypeOf ctl Is WebBrowser Then
                ' A link of the page to "about:…" is the program's: its address goes as Source, the page stays.
                AddHandler CType(ctl, WebBrowser).Navigating, Sub(s, e)
                                                                  If changeMsg = "" OrElse e.Url Is Nothing OrElse e.Url.Scheme <> "about" OrElse e.Url.OriginalString = "about:blank" Then Return
                                                                  e.Cancel = True
                                                                  _callback?.Invoke(Me, New oEventArgs(changeMsg, ctl, e.Url.OriginalString))
                                                              End Sub
                Return
            End If
            ' A list sends its Event when one of its rows is double-clicked (Target = the list), and F3 as an input does.
            If TypeOf ctl Is ListView AndAlso changeMsg <> "" Then AddHandler ctl.DoubleClick, Sub() If CType(ctl, ListView).SelectedItems.Count > 0 Then Raise(changeMsg, ctl)
            If TypeOf ctl Is ListView Then AddHandler ctl.KeyDown, Sub(s, e) If e.KeyCode = Keys.F3 Then Input_KeyDown(s, e)
            ' A cell's input of a list or a table (named after its column, the list its parent) sends the keys as an input does (F1 lists in a cell).
            If edited IsNot Nothing Then AddHandler edited.ControlAdded, Sub(s, e) AddHandler e.Control.KeyDown, AddressOf Input_KeyDown
            ' A label with an Event sends it when it is clicked (Target = the label).
            If TypeOf ctl Is Label AndAlso changeMsg <> "" Then AddHandler ctl.Click, Sub() Raise(changeMsg, ctl)
            If TypeOf ctl Is Label OrElse TypeOf ctl Is ListView OrElse TypeOf ctl Is Controls.nedTableView Then Return
            If TypeOf ctl Is CheckBox Then
                AddHandler CType(ctl, CheckBox).CheckedChanged, Sub() If Not _loading Then HasChanged = True
            Else
                AddHandler ctl.TextChanged, Sub() If Not _loading Then HasChanged = True
            End If
            If changeMsg <> "" Then
                If TypeOf ctl Is CheckBox Then
                    AddHandler CType(ctl, CheckBox).CheckedChanged, Sub() Raise(changeMsg, ctl)
                Else
                    AddHandler ctl.TextChanged, Sub() Raise(changeMsg, ctl)
                End If
            End If
            If verifyMsg <> "" Then AddHandler ctl.Validated, Sub() Raise(verifyMsg, ctl)
            AddHandler ctl.KeyDown, AddressOf Input_KeyDown
        End Sub

        ''' <summary>
        ''' The Delete key on a list's chosen row: a Delete message is sent with the row still chosen (the handler takes it
        ''' out), a Deleted message after the row is taken out; both with the list as sender.
        ''' </summary>
        Private Sub WireList(lv As nedListView, deleteMsg As String, deletedMsg As String)
            If deleteMsg = "" AndAlso deletedMsg = "" Then Return
            AddHandler lv.KeyDown, Sub(s, e)
                                       If e.KeyCode <> Keys.Delete OrElse lv.SelectedItems.Count = 0 Then Return
                                       If deleteMsg <> "" Then _callback?.Invoke(lv, New oEventArgs(deleteMsg, lv, lv.Name))
                                       If deletedMsg = "" OrElse _readOnly Then Return
                                       lv.Items.Remove(lv.SelectedItems(0))
                                       HasChanged = True
                                       _callback?.Invoke(lv, New oEventArgs(deletedMsg, lv, CStr(lv.Tag)))
                                   End Sub
        End Sub

        Private Sub Input_KeyDown(sender As Object, e As KeyEventArgs)
            Dim msg As String = Nothing
            Select Case e.KeyCode
                Case Keys.F1
                    msg = If(e.Alt, "AltF1Pressed", "F1Pressed")
                Case Keys.F2
                    msg = "F2Pressed"
                Case Keys.F3
                    msg = "F3Pressed"
                Case Keys.F4
                    ' The special key: a change of a field that is locked on a saved card (a TAJ number, a date).
                    msg = "SpecialKey"
            End Select
            If msg Is Nothing Then Return
            e.Handled = True
            Raise(msg, CType(sender, Control))
        End Sub

        Private Sub Raise(message As String, ctl As Control)
            _callback?.Invoke(Me, New oEventArgs(message, ctl, If(TryCast(ctl.Tag, String), ctl.Name)))
        End Sub

        ''' <summary>When True, the values can't be changed (text is read-only, other inputs are disabled).</summary>
        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value
                For Each c As Control In Controls
                    If TypeOf c Is TextBoxBase Then
                        CType(c, TextBoxBase).ReadOnly = value
                    ElseIf TypeOf c Is ComboBox OrElse TypeOf c Is CheckBox Then
                        c.Enabled = Not value
                    End If
                Next
            End Set
        End Property

        ''' <summary>The control of the panel with that name; Nothing when there is none.</summary>
        ''' <param name="name">The control's name.</param>
        ''' <param name="recursive">Also search the controls inside the panel's containers (the default).</param>
        Public Function GetControl(name As String, Optional recursive As Boolean = True) As Control
            Dim found = Controls.Find(name, recursive)
            Return If(found.Length = 0, Nothing, found(0))
        End Function

        ''' <summary>
        ''' The value of a control as text (a check box: "True"/"False", a combo box: the text
        ''' shown); "" when there is no such control.
        ''' </summary>
        Public Function GetControlValue(name As String) As String
            Dim c = GetControl(name, True)
            If c Is Nothing Then Return ""
            If TypeOf c Is CheckBox Then Return CType(c, CheckBox).Checked.ToString()
            Return c.Text
        End Function

        ''' <summary>
        ''' Sets the value of a control (a check box takes "True"/"1", a combo box filled with
        ''' code/text entries takes a code, a memo plain text or RTF); a missing control is left alone.
        ''' </summary>
        Public Sub SetControlValue(name As String, value As Object)
            Dim c = GetControl(name, True)
            If c Is Nothing Then Return
            Dim s = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString())
            If TypeOf c Is CheckBox Then
                CType(c, CheckBox).Checked = s.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse s = "1"
            ElseIf TypeOf c Is ComboBox AndAlso CType(c, ComboBox).Items.OfType(Of ComboItem)().Any() Then
                SetComboValue(name, s)
            ElseIf TypeOf c Is RichTextBox AndAlso s.StartsWith("{\rtf") Then
                ' Mono gives a box filled before it has its window the box's own font throughout once the window is
                ' made (as RTFDocument's box): the window is made before the text.
                Dim window = c.Handle
                Dim box = CType(c, RichTextBox)
                box.Rtf = s
                ' Mono gives the closing paragraph mark back as a line break (Windows' box drops it), which a save would keep.
                If box.Text.EndsWith(vbLf) AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then box.Select(box.TextLength - 1, 1) : box.SelectedText = ""
            Else
                c.Text = s
            End If
        End Sub

        ''' <summary>The inputs whose values are saved: named ones whose name does not start with "_".</summary>
        Private Function ValueControls() As IEnumerable(Of Control)
            Return Controls.Cast(Of Control)().Where(Function(c) c.Name <> "" AndAlso Not c.Name.StartsWith("_") AndAlso
                (TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox OrElse TypeOf c Is CheckBox OrElse TypeOf c Is ListView OrElse TypeOf c Is Controls.nedTableView))
        End Function

        ''' <summary>The filled inputs but lists as "caption: value" lines (a ticked box: its text), in the panel's order.</summary>
        Public Function GetFilledLines() As List(Of String)
            Dim lines As New List(Of String)
            Dim cap As Label = Nothing
            For Each c In ValueControls().Where(Function(v) ListOf(v.Name) Is Nothing)
                Dim value = GetControlValue(c.Name).Trim()
                If value = "" OrElse value = "False" Then Continue For
                lines.Add(If(TypeOf c Is CheckBox, c.Text, $"{If(_captions.TryGetValue(c.Name, cap), cap.Text, c.Name)}: {value}"))
            Next
            Return lines
        End Function

        ''' <summary>True when nothing is entered: every saved input is empty, unticked or a list without rows.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return ValueControls().All(Function(c) If(ListOf(c.Name) IsNot Nothing, Not ListOf(c.Name).Items.Cast(Of ListViewItem)().Any(AddressOf HasText), GetControlValue(c.Name).Trim() = "" OrElse GetControlValue(c.Name) = "False"))
            End Get
        End Property

        ''' <summary>True when a row of a list holds any text (an editable list's empty input row holds none).</summary>
        Private Shared Function HasText(it As ListViewItem) As Boolean
            Return it.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Any(Function(s) s.Text.Trim() <> "")
        End Function

        ''' <summary>An editable list keeps an empty row at its end, where a new entry is typed.</summary>
        Private Shared Sub KeepInputRow(lv As ListView)
            Dim nlv = TryCast(lv, nedListView)
            If nlv IsNot Nothing AndAlso nlv.Editable AndAlso (nlv.Items.Count = 0 OrElse HasText(nlv.Items(nlv.Items.Count - 1))) Then nlv.AddEmptyRow()
        End Sub

        ''' <summary>The key of a list column: its Name, else its header text.</summary>
        Private Shared Function ColumnKey(col As ColumnHeader) As String
            Return If(String.IsNullOrEmpty(col.Name), col.Text, col.Name)
        End Function

        ''' <summary>
        ''' The values of the panel's inputs as a Data record's XML: &lt;Record NAME="value" … /&gt;;
        ''' a combo box gives the text shown as NAME and its code as _NAME, a memo its RTF as NAME
        ''' and its plain text as _NAME, a list its rows (not a blank entry row) as
        ''' &lt;List Name="NAME"&gt;&lt;ListItem COLUMN="text" … /&gt;&lt;/List&gt;. Controls whose
        ''' name starts with "_" only show data and are left out.
        ''' </summary>
        Public Function CreateXML() As String
            Dim rec As New XElement("Record")
            For Each c In ValueControls()
                If ListOf(c.Name) IsNot Nothing Then
                    Dim lv = ListOf(c.Name)
                    Dim list As New XElement("List", New XAttribute("Name", c.Name))
                    For Each it As ListViewItem In lv.Items.Cast(Of ListViewItem)().Where(AddressOf HasText)
                        Dim li As New XElement("ListItem")
                        For i = 0 To Math.Min(lv.Columns.Count, it.SubItems.Count) - 1
                            Dim key = XmlConvert.EncodeLocalName(ColumnKey(lv.Columns(i)))
                            If li.Attribute(key) Is Nothing Then li.Add(New XAttribute(key, it.SubItems(i).Text))
                        Next
                        list.Add(li)
                    Next
                    rec.Add(list)
                ElseIf TypeOf c Is ComboBox Then
                    rec.SetAttributeValue(c.Name, c.Text)
                    rec.SetAttributeValue("_" & c.Name, GetComboValue(c.Name))
                ElseIf TypeOf c Is RichTextBox Then
                    rec.SetAttributeValue(c.Name, Global.telroZo.Common.nedForms.Controls.nedFormattedTextBox.RtfOf(CType(c, RichTextBox)))
                    rec.SetAttributeValue("_" & c.Name, c.Text)
                Else
                    rec.SetAttributeValue(c.Name, GetControlValue(c.Name))
                End If
            Next
            Return rec.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' Fills the inputs from a Data record's XML (attributes of its root element by control
        ''' name, a combo box by its code _NAME when given, lists from its List elements) and keeps
        ''' the XML as <see cref="DataXML"/>.
        ''' </summary>
        Public Sub PopulatePanel(xml As String)
            If String.IsNullOrEmpty(xml) Then Return
            Dim rec = XElement.Parse(xml)
            DataXML = xml
            _loading = True
            For Each c In ValueControls().ToList()
                If ListOf(c.Name) IsNot Nothing Then
                    Dim list = rec.Elements("List").FirstOrDefault(Function(l) CStr(l.Attribute("Name")) = c.Name)
                    If list IsNot Nothing Then PopulateListview(c.Name, XmlFunctions.GetXMLAllListItems(New XElement("Record", list).ToString(), c.Name), Nothing)
                Else
                    Dim a = rec.Attribute(c.Name)
                    Dim code = rec.Attribute("_" & c.Name)
                    If TypeOf c Is ComboBox AndAlso code IsNot Nothing AndAlso code.Value <> "" Then
                        SetComboValue(c.Name, code.Value)
                    ElseIf a IsNot Nothing Then
                        SetControlValue(c.Name, a.Value)
                    End If
                End If
            Next
            _loading = False
            HasChanged = False
        End Sub

        ''' <summary>
        ''' Fills the panel from a Data row: takes the row's record type (when given), version, ID,
        ''' key, root and parent, then its XML (<see cref="PopulatePanel(String)"/>).
        ''' </summary>
        Public Sub PopulatePanel(recordType As String, version As Integer, id As Long, recordKey As String, root As Long, parent As Long, xml As String)
            If Not String.IsNullOrEmpty(recordType) Then Me.RecordType = recordType
            RecordVersion = If(version > 0, version, RecordVersion)
            RecordID = id
            RecordRoot = root
            RecordParent = parent
            _loadedKey = If(recordKey, "")
            PopulatePanel(xml)
        End Sub

        Private _loadedKey As String = ""

        ''' <summary>
        ''' The record's key: the definition's RecordKey with each {NAME} replaced by that control's
        ''' value; without a RecordKey the key of the record the panel was filled from ("" for none).
        ''' </summary>
        Public Function GetRecordKey() As String
            Dim pattern = If(Descriptor?.Attr("RecordKey"), "")
            If pattern = "" Then Return _loadedKey
            Return Regex.Replace(pattern, "\{([^}]+)\}", Function(m) GetControlValue(m.Groups(1).Value)).Trim()
        End Function

    End Class

End Namespace
