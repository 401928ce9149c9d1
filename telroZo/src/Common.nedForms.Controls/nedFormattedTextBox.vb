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

        ''' <summary>
        ''' Puts <paramref name="rtf"/> (RTF, or plain text as a line of its own) before the
        ''' field's text, e.g. the status of the patient ahead of the findings; also in a read-only field.
        ''' </summary>
        Public Sub AddPrefixContent(rtf As String)
            If String.IsNullOrEmpty(rtf) Then Return
            Dim ro = [ReadOnly]
            [ReadOnly] = False
            Try
                ' The prefix becomes the content and the old content is appended after it on a line
                ' of its own (inserting RTF before text loses the paragraph mark in Mono's text box).
                Dim old = If(TextLength = 0, Nothing, Me.Rtf)
                If rtf.TrimStart().StartsWith("{\rtf") Then Me.Rtf = rtf Else Text = rtf
                If old IsNot Nothing Then
                    If Not Text.EndsWith(vbLf) Then AppendText(vbLf)
                    [Select](TextLength, 0)
                    SelectedRtf = old
                End If
                [Select](0, 0)
            Finally
                [ReadOnly] = ro
            End Try
        End Sub

    End Class

End Namespace
