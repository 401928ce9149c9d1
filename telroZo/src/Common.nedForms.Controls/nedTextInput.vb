Imports telroZo.Nucleus

Namespace telroZo.Common.nedForms.Controls

    ''' <summary>
    ''' The text input of the forms: a TextBox that, for a date field, refuses a date earlier
    ''' than <see cref="LowValue"/> when it is left.
    ''' </summary>
    Partial Public Class nedTextInput
        Inherits TextBox

        ''' <summary>The earliest date the field accepts (Date.MinValue: no limit).</summary>
        Public Property LowValue As Date = Date.MinValue
        ''' <summary>Check the value on leaving even when it has not been changed by typing.</summary>
        Public Property ForceValidateOnLeave As Boolean

        ''' <summary>True when the field holds no letter or digit (only blanks or mask characters).</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Not If(Text, "").Any(Function(c) Char.IsLetterOrDigit(c))
            End Get
        End Property

        Protected Overrides Sub OnValidating(e As System.ComponentModel.CancelEventArgs)
            If (Modified OrElse ForceValidateOnLeave) AndAlso LowValue <> Date.MinValue Then
                Dim d As Date
                If Date.TryParse(Text, d) AndAlso d.Date < LowValue.Date Then
                    NucleusApplication.ShowWarrning("Dátum hiba", "A dátum nem lehet korábbi, mint " & LowValue.ToString("yyyy.MM.dd") & "!", FindForm())
                    e.Cancel = True
                    Return
                End If
            End If
            Modified = False
            MyBase.OnValidating(e)
        End Sub

    End Class

End Namespace
