Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' A panel of a form: the controls of one panel definition.
    ''' </summary>
    Partial Public Class nedFormPanel
        Inherits Panel

        ''' <summary>
        ''' An entry of a combo box: the stored value and the text shown for it.
        ''' </summary>
        Public Class ComboItem
            Public Property Value As String
            Public Property Text As String

            Public Sub New(value As String, text As String)
                Me.Value = value
                Me.Text = text
            End Sub

            Public Overrides Function ToString() As String
                Return Text
            End Function
        End Class

    End Class

End Namespace
