Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A popup of a field's earlier values: a list of entries (column 0 of the values: when and
    ''' which diagnosis) with the selected value shown beside it (column 1). A double click or
    ''' Enter copies the entry into the field: the record XML of column 2, when given, fills the
    ''' field's panel (e.g. a diagnosis list), otherwise the value becomes the field's text (RTF
    ''' into a rich text field).
    ''' </summary>
    Partial Public Class FieldHistoryCtl
        Inherits UserControl

        Private ReadOnly _target As Control
        Private ReadOnly _values As String(,)
        Private ReadOnly _list As New ListBox With {.Dock = DockStyle.Left, .IntegralHeight = False}
        Private ReadOnly _view As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}

        ''' <summary>The popup of a field's earlier values.</summary>
        ''' <param name="target">The field.</param>
        ''' <param name="values">One row per entry: label, value, and optionally the record XML.</param>
        ''' <param name="listWidth">The width of the list of entries.</param>
        Public Sub New(target As Control, values As String(,), listWidth As Integer)
            _target = target
            _values = values
            _list.Width = listWidth
            Size = New Size(listWidth + 320, 240)
            Controls.Add(_view)
            Controls.Add(_list)
            For i = 0 To values.GetLength(0) - 1
                _list.Items.Add(If(values(i, 0), ""))
            Next
            AddHandler _list.SelectedIndexChanged, Sub() _view.Text = If(_list.SelectedIndex < 0, "", If(_values(_list.SelectedIndex, 1), "").Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
            AddHandler _list.DoubleClick, Sub() Pick()
            AddHandler _list.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then Pick()
                                      End Sub
            If _list.Items.Count > 0 Then _list.SelectedIndex = 0
            ActiveControl = _list
        End Sub

        Private Sub Pick()
            Dim i = _list.SelectedIndex
            If i < 0 OrElse _target Is Nothing Then Return
            Dim xml = If(_values.GetLength(1) > 2, _values(i, 2), "")
            Dim value = If(_values(i, 1), "")
            If Not String.IsNullOrEmpty(xml) AndAlso TypeOf _target.Parent Is nedFormPanel Then
                CType(_target.Parent, nedFormPanel).PopulatePanel(xml)
            ElseIf TypeOf _target Is RichTextBox AndAlso value.StartsWith("{\rtf") Then
                CType(_target, RichTextBox).Rtf = value
            Else
                _target.Text = value
            End If
            ClosePopup(Me)
        End Sub

        ''' <summary>The popup window hosting a control; Nothing when it is not in one.</summary>
        Friend Shared Function PopupHost(ctl As Control) As ToolStripDropDown
            Dim p = ctl.Parent
            While p IsNot Nothing AndAlso TypeOf p IsNot ToolStripDropDown
                p = p.Parent
            End While
            Return CType(p, ToolStripDropDown)
        End Function

        ''' <summary>Closes the popup window hosting a control (or hides the control).</summary>
        Friend Shared Sub ClosePopup(ctl As Control)
            Dim p = PopupHost(ctl)
            If p IsNot Nothing Then p.Close() Else ctl.Hide()
        End Sub

        ''' <summary>
        ''' The keys of a search popup's text box: Down moves into the list, Enter picks the first
        ''' row, Escape closes the popup.
        ''' </summary>
        Friend Shared Sub SearchBoxKeys(popup As Control, list As ListView, pick As Action, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Down
                    If list.Items.Count > 0 Then list.Focus() : list.Items(0).Selected = True
                    e.Handled = True
                Case Keys.Enter
                    If list.Items.Count > 0 Then list.Items(0).Selected = True : pick()
                    e.Handled = True
                Case Keys.Escape
                    ClosePopup(popup)
            End Select
        End Sub

    End Class

End Namespace
