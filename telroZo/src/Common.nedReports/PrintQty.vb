Namespace telroZo.Common.nedReports

    ''' <summary>
    ''' Asks how many copies to print (1 to 99); OK gives the number in <see cref="Quantity"/>.
    ''' </summary>
    Public Class PrintQty
        Inherits Form

        ''' <summary>The number of copies.</summary>
        Public ReadOnly Property Quantity As New NumericUpDown With {.Minimum = 1, .Maximum = 99, .Value = 1, .Location = New Point(120, 14), .Width = 60}

        ''' <summary>A new dialog offering one copy.</summary>
        Public Sub New()
            Text = "Nyomtatás"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False
            MaximizeBox = False
            ClientSize = New Size(280, 90)
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(112, 52)}
            Dim cancel As New Button With {.Text = "Mégsem", .DialogResult = DialogResult.Cancel, .Location = New Point(194, 52)}
            Controls.AddRange({New Label With {.Text = "Példányszám:", .Location = New Point(12, 17), .AutoSize = True}, Quantity, ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
        End Sub

    End Class

End Namespace
