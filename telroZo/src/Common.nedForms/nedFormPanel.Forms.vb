Imports System.Text.RegularExpressions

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

        ''' <summary>
        ''' Builds the controls of the definition and sends their messages (oEventArgs) to the
        ''' callback: Event/Verify of a control, a button's click, and F1/F2/F3/Alt+F1 on an input
        ''' ("F1Pressed" …, Source = the control's List or name).
        ''' </summary>
        Public Sub Initialize(callback As EventHandler)
            _callback = callback
            SuspendLayout()
            Controls.Clear()
            Dim def = If(Descriptor?.Definition, New XElement("nedPanel"))
            If Descriptor IsNot Nothing AndAlso Not Descriptor.BackColor.IsEmpty Then BackColor = Descriptor.BackColor
            If RecordType = "" Then RecordType = If(def.Attribute("RecordType")?.Value, "")
            Dim y = 4, bottom = 4, right = 0
            If def.Attribute("Text") IsNot Nothing Then
                Controls.Add(New Label With {.Text = def.Attribute("Text").Value, .Location = New Point(4, 4), .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)})
                y = 24
            End If
            For Each c In def.Elements("Control")
                Dim a = Function(n As String) If(c.Attribute(n)?.Value, "")
                Dim ctl = MakeControl(a("Type"), a("Name"), a("Items"))
                Dim x = If(a("X") = "", 4, CInt(a("X")))
                Dim cy = If(a("Y") = "", y, CInt(a("Y")))
                If a("Label") = "" Then
                ElseIf TypeOf ctl Is Label OrElse TypeOf ctl Is Button OrElse TypeOf ctl Is CheckBox Then
                    ctl.Text = a("Label")
                Else
                    ' The caption stands left of the input.
                    Controls.Add(New Label With {.Text = a("Label"), .Location = New Point(x, cy + 3), .Size = New Size(152, 16)})
                    x += 156
                End If
                ctl.Location = New Point(x, cy)
                If a("Width") <> "" Then ctl.Width = CInt(a("Width"))
                If a("Height") <> "" Then ctl.Height = CInt(a("Height"))
                ctl.Tag = If(a("List") = "", ctl.Name, a("List"))
                Controls.Add(ctl)
                Wire(ctl, a("Event"), a("Verify"))
                bottom = Math.Max(bottom, ctl.Bottom)
                right = Math.Max(right, ctl.Right)
                y = bottom + 4
            Next
            Size = New Size(If(def.Attribute("Width") Is Nothing, right + 8, CInt(def.Attribute("Width").Value)), bottom + 8)
            ResumeLayout()
            _IsInitialized = True
            [ReadOnly] = _readOnly
        End Sub

        Private Shared Function MakeControl(type As String, name As String, items As String) As Control
            Dim ctl As Control
            Select Case type
                Case "Memo" : ctl = New RichTextBox With {.Size = New Size(400, 60)}
                Case "ComboBox"
                    Dim cb As New ComboBox With {.Width = 200}
                    If items <> "" Then cb.Items.AddRange(items.Split("|"c))
                    ctl = cb
                Case "CheckBox" : ctl = New CheckBox With {.AutoSize = True}
                Case "Label" : ctl = New Label With {.AutoSize = True}
                Case "Button" : ctl = New Button With {.AutoSize = True}
                Case Else : ctl = New TextBox With {.Width = 200}
            End Select
            ctl.Name = name
            Return ctl
        End Function

        Private Sub Wire(ctl As Control, changeMsg As String, verifyMsg As String)
            If TypeOf ctl Is Button Then
                AddHandler ctl.Click, Sub() Raise(If(changeMsg = "", ctl.Name, changeMsg), ctl)
                Return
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

        Private Sub Input_KeyDown(sender As Object, e As KeyEventArgs)
            Dim msg As String = Nothing
            Select Case e.KeyCode
                Case Keys.F1 : msg = If(e.Alt, "AltF1Pressed", "F1Pressed")
                Case Keys.F2 : msg = "F2Pressed"
                Case Keys.F3 : msg = "F3Pressed"
            End Select
            If msg Is Nothing Then Return
            e.Handled = True
            Raise(msg, CType(sender, Control))
        End Sub

        Private Sub Raise(message As String, ctl As Control)
            _callback?.Invoke(Me, New oEventArgs(message, ctl, CStr(ctl.Tag)))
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

        ''' <summary>The value of a control as text (a check box: "True"/"False"); "" when there is no such control.</summary>
        Public Function GetControlValue(name As String) As String
            Dim c = GetControl(name, True)
            If c Is Nothing Then Return ""
            If TypeOf c Is CheckBox Then Return CType(c, CheckBox).Checked.ToString()
            Return c.Text
        End Function

        ''' <summary>Sets the value of a control (a check box takes "True"/"1"); a missing control is left alone.</summary>
        Public Sub SetControlValue(name As String, value As Object)
            Dim c = GetControl(name, True)
            If c Is Nothing Then Return
            Dim s = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString())
            If TypeOf c Is CheckBox Then
                CType(c, CheckBox).Checked = s.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse s = "1"
            Else
                c.Text = s
            End If
        End Sub

        Private Function ValueControls() As IEnumerable(Of Control)
            Return Controls.Cast(Of Control)().Where(Function(c) c.Name <> "" AndAlso (TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox OrElse TypeOf c Is CheckBox))
        End Function

        ''' <summary>The values of the panel's inputs as a Data record's XML: &lt;Record NAME="value" … /&gt;.</summary>
        Public Function CreateXML() As String
            Dim rec As New XElement("Record")
            For Each c In ValueControls()
                rec.SetAttributeValue(c.Name, GetControlValue(c.Name))
            Next
            Return rec.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>Fills the inputs from a Data record's XML (attributes of its root element by control name).</summary>
        Public Sub PopulatePanel(xml As String)
            If String.IsNullOrEmpty(xml) Then Return
            Dim rec = XElement.Parse(xml)
            For Each c In ValueControls()
                Dim a = rec.Attribute(c.Name)
                If a IsNot Nothing Then SetControlValue(c.Name, a.Value)
            Next
        End Sub

        ''' <summary>
        ''' The record's key: the definition's RecordKey with each {NAME} replaced by that control's
        ''' value ("" without a RecordKey).
        ''' </summary>
        Public Function GetRecordKey() As String
            If Descriptor Is Nothing Then Return ""
            Return Regex.Replace(Descriptor.Attr("RecordKey"), "\{([^}]+)\}", Function(m) GetControlValue(m.Groups(1).Value)).Trim()
        End Function

    End Class

End Namespace
