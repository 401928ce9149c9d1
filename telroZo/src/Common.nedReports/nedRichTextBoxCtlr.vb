Namespace telroZo.Common.nedReports

    ''' <summary>The formatted text element of a report window (its Rtf is filled from a text template).</summary>
    Partial Public Class nedRichTextBoxCtlr
        Inherits RichTextBox
    End Class

End Namespace
