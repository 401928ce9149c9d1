Namespace telroZo.Common.nedForms.Controls

    ''' <summary>The formatted (RTF) text field of a panel, e.g. a finding's text.</summary>
    Partial Public Class nedFormattedTextBox
        Inherits RichTextBox

        ''' <summary>True when the field holds no visible text.</summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return String.IsNullOrWhiteSpace(Text)
            End Get
        End Property

    End Class

End Namespace
