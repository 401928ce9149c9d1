Imports telroZo.Nucleus

Namespace telroZo.Common.nedForms.Controls

    ''' <summary>
    ''' The text input of the forms: a TextBox that, for a date field, refuses a date earlier
    ''' than <see cref="LowValue"/> when it is left, and with a <see cref="Mask"/> keeps a fixed form.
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

        Private _mask As System.ComponentModel.MaskedTextProvider

        ''' <summary>The fixed form of the input (a MaskedTextBox mask such as "999/999"): its text always holds every position, blanks for the empty ones.</summary>
        Public Property Mask As String
            Get
                Return _mask?.Mask
            End Get
            Set(value As String)
                _mask = New System.ComponentModel.MaskedTextProvider(value, Globalization.CultureInfo.CurrentCulture) With {.PromptChar = " "c}
                Text = _mask.ToString(True, True)
            End Set
        End Property

        ''' <summary>With a <see cref="Mask"/> the text is put into its fixed form: each character in its place, a sign moving past its literal, one that does not fit is left out.</summary>
        Protected Overrides Sub OnTextChanged(e As EventArgs)
            If _mask IsNot Nothing Then
                Dim pos = 0
                _mask.Clear()
                For Each c In Text
                    If pos >= _mask.Length Then Exit For
                    ' A sign in a literal's place stands for it (the culture's separator or another).
                    If Not _mask.IsEditPosition(pos) AndAlso Not Char.IsLetterOrDigit(c) Then pos += 1 : Continue For
                    pos = _mask.FindEditPositionFrom(pos, True)
                    If pos < 0 Then Exit For
                    If c = " "c OrElse _mask.Replace(c, pos) Then
                        pos += 1
                    ElseIf Not Char.IsLetterOrDigit(c) Then
                        ' A sign typed where an optional place was left empty moves past the next literal, as a masked box's does.
                        Dim literal = _mask.FindNonEditPositionFrom(pos, True)
                        If literal >= 0 Then pos = literal + 1
                    End If
                Next
                If Text <> _mask.ToString(True, True) Then
                    Dim at = SelectionStart
                    Text = _mask.ToString(True, True)           ' its own change follows
                    SelectionStart = at
                    Return
                End If
            End If
            MyBase.OnTextChanged(e)
        End Sub

        ''' <summary>With a <see cref="Mask"/> a typed character takes the place of the one at the caret, a backspace blanks the one before it.</summary>
        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            If _mask IsNot Nothing AndAlso (Not Char.IsControl(e.KeyChar) OrElse e.KeyChar = ChrW(8)) Then
                e.Handled = True
                Dim back = e.KeyChar = ChrW(8)
                Dim pos = _mask.FindEditPositionFrom(If(back, SelectionStart - 1, SelectionStart), Not back)
                If pos < 0 OrElse Not _mask.Replace(If(back, " "c, e.KeyChar), pos) Then
                    ' A sign that no place takes moves the caret past the next literal ("95/" goes on after the slash).
                    Dim literal = If(back OrElse Char.IsLetterOrDigit(e.KeyChar), -1, _mask.FindNonEditPositionFrom(SelectionStart, True))
                    If literal >= 0 Then SelectionStart = literal + 1
                    Return
                End If
                Text = _mask.ToString(True, True)
                SelectionStart = If(back, pos, pos + 1)
            End If
            MyBase.OnKeyPress(e)
        End Sub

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
