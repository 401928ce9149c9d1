Namespace telroZo.Common.nedForms.Controls

    ''' <summary>The formatted (RTF) text field of a panel, e.g. a finding's text.</summary>
    Partial Public Class nedFormattedTextBox
        Inherits RichTextBox

        ''' <summary>The field's text as RTF (<see cref="RtfOf"/>).</summary>
        Public Shadows Property Rtf As String
            Get
                Return RtfOf(Me)
            End Get
            Set(value As String)
                MyBase.Rtf = value
            End Set
        End Property

        ''' <summary>
        ''' The text of a box as RTF. Mono writes a letter beyond ASCII as \' and its code in hex, so
        ''' that ő (\'151) reads back as a control character and "1": each such letter, in the order
        ''' of the box's text, is written as \uN? instead.
        ''' </summary>
        Public Shared Function RtfOf(box As RichTextBox) As String
            Dim rtf = box.Rtf
            If Type.GetType("Mono.Runtime") Is Nothing Then Return rtf
            Dim letters = box.Text.Where(Function(ch) AscW(ch) > 127).ToList()
            Dim sb As New Text.StringBuilder(rtf.Length)
            Dim i = 0, k = 0
            While i < rtf.Length
                If rtf(i) <> "\"c OrElse i + 1 = rtf.Length Then
                    sb.Append(rtf(i))
                    i += 1
                    Continue While
                End If
                Dim code = If(k < letters.Count, Hex(AscW(letters(k))), "")
                If rtf(i + 1) = "'"c AndAlso code <> "" AndAlso String.CompareOrdinal(rtf, i + 2, code, 0, code.Length) = 0 Then
                    sb.Append("\u").Append(AscW(letters(k)) - If(AscW(letters(k)) > 32767, 65536, 0)).Append("?")
                    i += 2 + code.Length
                    k += 1
                Else
                    sb.Append(rtf, i, 2)
                    i += 2
                End If
            End While
            Return sb.ToString()
        End Function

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
