Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Asks for a short text in a masked box (the mask limits what may be typed, e.g. 25 "C"s =
    ''' at most 25 characters). The result is the trimmed text, "" when cancelled.
    ''' </summary>
    Public Class TextBoxDlg
        Inherits Form

        ''' <summary>Creates the dialog.</summary>
        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        End Sub

        ''' <summary>Shows the prompt and the box filled with defaultText; returns the text typed.</summary>
        Public Overloads Function ShowDialog(title As String, prompt As String, mask As String, defaultText As String) As String
            Controls.Clear()
            Text = title
            Dim box As New MaskedTextBox With {.Name = "Value", .Width = 300, .PromptChar = " "c, .TextMaskFormat = MaskFormat.ExcludePromptAndLiterals}
            If Not String.IsNullOrEmpty(mask) Then box.Mask = mask
            box.Text = If(defaultText, "")
            Dim ok As New Button With {.Name = "OK", .Text = "OK", .DialogResult = DialogResult.OK}
            Dim cancel As New Button With {.Name = "Cancel", .Text = "Mégsem", .DialogResult = DialogResult.Cancel}
            Dim btns As New FlowLayoutPanel With {.AutoSize = True}
            btns.Controls.AddRange({ok, cancel})
            Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(8), .WrapContents = False}
            panel.Controls.AddRange(New Control() {New Label With {.Text = prompt, .AutoSize = True}, box, btns})
            Controls.Add(panel)
            AcceptButton = ok : CancelButton = cancel
            ActiveControl = box
            If MyBase.ShowDialog() <> DialogResult.OK Then Return ""
            Return box.Text.Trim()
        End Function

    End Class

End Namespace
