Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A choice between a few options, one button each. The result is the 1-based number of the
    ''' chosen option, 0 when the dialog is closed. An empty option gets no button but keeps its
    ''' number, so the callers can leave out options the program lacks.
    ''' </summary>
    Public Class ValasztasDlg
        Inherits Form

        Private _choice As Integer

        ''' <summary>Creates the dialog; the options come with <see cref="ShowDialog(String, Single, String())"/>.</summary>
        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterScreen
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        End Sub

        ''' <summary>Shows the title (a question or heading) and a button per non-empty option; returns the chosen option's number.</summary>
        Public Overloads Function ShowDialog(title As String, scale As Single, ParamArray options As String()) As Integer
            If scale <= 0 Then scale = 1
            Controls.Clear()
            Text = If(title, "").Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
            Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(CInt(8 * scale)), .WrapContents = False}
            panel.Controls.Add(New Label With {.Text = title, .AutoSize = True, .MaximumSize = New Size(CInt(320 * scale), 0), .Font = New Font(Font, FontStyle.Bold)})
            For i = 0 To If(options, {}).Length - 1
                If String.IsNullOrEmpty(options(i)) Then Continue For
                Dim b As New Button With {.Name = "OPT" & (i + 1), .Text = options(i), .Tag = i + 1, .Size = New Size(CInt(320 * scale), CInt(30 * scale))}
                AddHandler b.Click, Sub(s, e)
                                        _choice = CInt(CType(s, Button).Tag)
                                        DialogResult = DialogResult.OK
                                    End Sub
                panel.Controls.Add(b)
            Next
            Controls.Add(panel)
            _choice = 0
            MyBase.ShowDialog()
            Return _choice
        End Function

    End Class

End Namespace
