Namespace telroZo.Common.Models

    ''' <summary>
    ''' A field of a record as the lists and tables show it: the value, shown as its text.
    ''' </summary>
    Partial Public Class FieldView

        ''' <summary>The field's value (Nothing for none).</summary>
        Public Property Value As Object
        ''' <summary>The background colour of the field's cell (Empty = the table's own).</summary>
        Public Property BackColor As Color = Color.Empty
        ''' <summary>The text colour of the field's cell (Empty = the table's own).</summary>
        Public Property ForeColor As Color = Color.Empty

        ''' <summary>A field holding value.</summary>
        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        ''' <summary>The value as text ("" for none).</summary>
        Public Overrides Function ToString() As String
            Return If(Value Is Nothing OrElse IsDBNull(Value), "", Value.ToString())
        End Function

    End Class

End Namespace
