Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A person of the practice's records.
    ''' </summary>
    Partial Public Class Person

        ''' <summary>
        ''' True when the TAJ number, nine digits or "ddd ddd ddd", carries a valid check digit.
        ''' With showMessage a failing number is reported to the user.
        ''' </summary>
        Public Shared Function TAJCheckCDV(taj As String, showMessage As Boolean) As Boolean
            Dim ok = Base.TAJ.CheckDigitOK(taj)
            If Not ok AndAlso showMessage Then
                MessageBox.Show($"A megadott TAJ szám ({taj}) hibás!", "TAJ ellenőrzés", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return ok
        End Function

    End Class

End Namespace
