Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A popup of earlier documents of a list entry (e.g. the visit sheets of an appearance): a
    ''' list of entries (column 0 of the values) with the selected one's RTF (column 1) shown
    ''' beside it, read only. Escape closes it.
    ''' </summary>
    Partial Public Class FieldHistoryCtlRtf
        Inherits UserControl

        Private ReadOnly _values As String(,)
        Private ReadOnly _list As New ListBox With {.Dock = DockStyle.Left, .Width = 200, .IntegralHeight = False}
        Private ReadOnly _view As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = SystemColors.Window}

        ''' <summary>The popup of documents.</summary>
        ''' <param name="target">The control the popup belongs to.</param>
        ''' <param name="values">One row per entry: label and RTF text.</param>
        Public Sub New(target As Control, values As String(,))
            _values = values
            Size = New Size(720, 420)
            Controls.Add(_view)
            Controls.Add(_list)
            For i = 0 To values.GetLength(0) - 1
                _list.Items.Add(If(values(i, 0), ""))
            Next
            AddHandler _list.SelectedIndexChanged, AddressOf ShowSelected
            AddHandler _list.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Escape Then FieldHistoryCtl.ClosePopup(Me)
                                      End Sub
            If _list.Items.Count > 0 Then _list.SelectedIndex = 0
            ActiveControl = _list
        End Sub

        Private Sub ShowSelected(sender As Object, e As EventArgs)
            Dim i = _list.SelectedIndex
            Dim v = If(i < 0, "", If(_values(i, 1), ""))
            If v.StartsWith("{\rtf") Then
                Try
                    _view.Rtf = v
                    Return
                Catch ex As ArgumentException
                End Try
            End If
            _view.Text = v
        End Sub

    End Class

End Namespace
