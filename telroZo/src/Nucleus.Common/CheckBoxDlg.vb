Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A list of check boxes, optionally with a date range. An item starting with "*" is ticked at
    ''' first (the star is not shown). The result is a bit mask of the ticked items (bit 0 = the
    ''' first item), -1 when the dialog is cancelled.
    ''' </summary>
    Public Class CheckBoxDlg
        Inherits Form

        ''' <summary>Start of the chosen period (when the dates are shown).</summary>
        Public Property DateFrom As Date = Today.AddMonths(-1)
        ''' <summary>End of the chosen period (when the dates are shown).</summary>
        Public Property DateTo As Date = Today

        ''' <summary>Creates the dialog; the items come with <see cref="ShowDialog(String, String, Single, Boolean, String())"/>.</summary>
        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterScreen
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        End Sub

        ''' <summary>Shows the prompt, the items and (with showDates) the period; returns the bit mask or -1.</summary>
        Public Overloads Function ShowDialog(title As String, prompt As String, scale As Single, showDates As Boolean, ParamArray items As String()) As Integer
            If scale <= 0 Then scale = 1
            Controls.Clear()
            Text = title
            Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(CInt(8 * scale)), .WrapContents = False}
            panel.Controls.Add(New Label With {.Text = prompt, .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)})
            Dim boxes As New List(Of CheckBox)
            For Each it In If(items, {})
                Dim cb As New CheckBox With {.Name = "CHK" & (boxes.Count + 1), .Text = If(it.StartsWith("*"), it.Substring(1), it), .Checked = it.StartsWith("*"), .AutoSize = True}
                boxes.Add(cb)
                panel.Controls.Add(cb)
            Next
            Dim dFrom As New DateTimePicker With {.Name = "DateFrom", .Value = DateFrom, .Format = DateTimePickerFormat.Short, .Width = CInt(110 * scale)}
            Dim dTo As New DateTimePicker With {.Name = "DateTo", .Value = DateTo, .Format = DateTimePickerFormat.Short, .Width = CInt(110 * scale)}
            If showDates Then
                Dim row As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
                row.Controls.AddRange(New Control() {New Label With {.Text = "Időszak:", .AutoSize = True, .Anchor = AnchorStyles.Left}, dFrom, New Label With {.Text = "-", .AutoSize = True, .Anchor = AnchorStyles.Left}, dTo})
                panel.Controls.Add(row)
            End If
            Dim ok As New Button With {.Name = "OK", .Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancel As New Button With {.Name = "Cancel", .Text = "Mégsem", .DialogResult = DialogResult.Cancel}
            Dim btns As New FlowLayoutPanel With {.AutoSize = True}
            btns.Controls.AddRange({ok, cancel})
            panel.Controls.Add(btns)
            Controls.Add(panel)
            AcceptButton = ok : CancelButton = cancel
            If MyBase.ShowDialog() <> DialogResult.OK Then Return -1
            DateFrom = dFrom.Value.Date
            DateTo = dTo.Value.Date
            Dim mask = 0
            For i = 0 To boxes.Count - 1
                If boxes(i).Checked Then mask = mask Or (1 << i)
            Next
            Return mask
        End Function

    End Class

End Namespace
