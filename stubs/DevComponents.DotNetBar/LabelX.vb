' Stand-in for DevComponents DotNetBar: LabelX, a label that shows simple text markup.
Imports System.Text.RegularExpressions

Namespace DevComponents.DotNetBar

    ''' <summary>
    ''' A label whose text may hold the markup tags &lt;b&gt;, &lt;i&gt;, &lt;u&gt;, &lt;br/&gt; and
    ''' &lt;font color="..."&gt;; other tags are left out. The text wraps at the label's width.
    ''' </summary>
    Public Class LabelX
        Inherits Label

        Private _lineAlignment As StringAlignment = StringAlignment.Center

        ''' <summary>Creates the label.</summary>
        Public Sub New()
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        ''' <summary>The background and border style (kept, not drawn).</summary>
        Public ReadOnly Property BackgroundStyle As New ElementStyle()

        ''' <summary>The vertical placement of the text.</summary>
        Public Property TextLineAlignment As StringAlignment
            Get
                Return _lineAlignment
            End Get
            Set(value As StringAlignment)
                _lineAlignment = value : Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If Not Text.Contains("<") Then
                Dim flags = TextFormatFlags.WordBreak Or TextFormatFlags.Left Or
                    If(_lineAlignment = StringAlignment.Near, TextFormatFlags.Top,
                       If(_lineAlignment = StringAlignment.Far, TextFormatFlags.Bottom, TextFormatFlags.VerticalCenter))
                TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, If(Enabled, ForeColor, SystemColors.GrayText), flags)
                Return
            End If
            ' Lay the words out first, then shift them by the vertical alignment.
            Dim runs As New List(Of Tuple(Of String, Font, Color, Point))
            Dim bold = 0, italic = 0, under = 0, x = 0, y = 0
            Dim fonts As New Dictionary(Of FontStyle, Font) From {{Font.Style, Font}}
            Dim colors As New Stack(Of Color)
            colors.Push(ForeColor)
            Dim lineH = TextRenderer.MeasureText("Ág", Font).Height
            Dim fmt = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix
            For Each m As Match In Regex.Matches(Text, "<[^>]*>|[^<]+")
                Dim tok = m.Value
                If tok.StartsWith("<") Then
                    Dim tag = tok.Trim("<"c, ">"c, "/"c, " "c).Split(" "c)(0).ToLowerInvariant()
                    Dim closing = tok.StartsWith("</")
                    Dim d = If(closing, -1, 1)
                    Select Case tag
                        Case "b", "strong" : bold = Math.Max(0, bold + d)
                        Case "i", "em" : italic = Math.Max(0, italic + d)
                        Case "u" : under = Math.Max(0, under + d)
                        Case "br" : x = 0 : y += lineH
                        Case "font"
                            If closing Then
                                If colors.Count > 1 Then colors.Pop()
                            Else
                                Dim cm = Regex.Match(tok, "color\s*=\s*[""']?([#\w]+)", RegexOptions.IgnoreCase)
                                Dim c = colors.Peek()
                                If cm.Success Then
                                    Try
                                        c = ColorTranslator.FromHtml(cm.Groups(1).Value)
                                    Catch ex As Exception
                                    End Try
                                End If
                                colors.Push(c)
                            End If
                    End Select
                    Continue For
                End If
                Dim style = If(bold > 0, FontStyle.Bold, FontStyle.Regular) Or
                            If(italic > 0, FontStyle.Italic, FontStyle.Regular) Or
                            If(under > 0, FontStyle.Underline, FontStyle.Regular)
                If Not fonts.ContainsKey(style) Then fonts(style) = New Font(Font, style)
                Dim f = fonts(style)
                Dim plain = Net.WebUtility.HtmlDecode(tok.Replace(vbCrLf, " ").Replace(vbLf, " "))
                Dim spaceW = TextRenderer.MeasureText(". .", f, Size.Empty, fmt).Width - TextRenderer.MeasureText("..", f, Size.Empty, fmt).Width
                For Each w As Match In Regex.Matches(plain, "\S+|\s+")
                    If w.Value.Trim() = "" Then
                        If x > 0 Then x += spaceW * w.Length
                        Continue For
                    End If
                    Dim wd = TextRenderer.MeasureText(w.Value, f, Size.Empty, fmt).Width
                    If x > 0 AndAlso x + wd > ClientSize.Width - Padding.Horizontal Then
                        x = 0 : y += lineH
                    End If
                    runs.Add(Tuple.Create(w.Value, f, colors.Peek(), New Point(x, y)))
                    x += wd
                Next
            Next
            Dim total = y + lineH
            Dim top = Padding.Top
            If _lineAlignment = StringAlignment.Center Then top = (ClientSize.Height - total) \ 2
            If _lineAlignment = StringAlignment.Far Then top = ClientSize.Height - Padding.Bottom - total
            For Each r In runs
                TextRenderer.DrawText(e.Graphics, r.Item1, r.Item2, New Point(Padding.Left + r.Item4.X, top + r.Item4.Y),
                                      If(Enabled, r.Item3, SystemColors.GrayText), fmt)
            Next
            For Each f In fonts.Values
                If f IsNot Font Then f.Dispose()
            Next
        End Sub
    End Class

    ''' <summary>Border and background settings of a control; kept for the designers, not drawn.</summary>
    Public Class ElementStyle
        ''' <summary>The style class name.</summary>
        Public Property [Class] As String = ""
        ''' <summary>The corner form.</summary>
        Public Property CornerType As eCornerType
        ''' <summary>The bottom border line.</summary>
        Public Property BorderBottom As eStyleBorderType
        ''' <summary>The left border line.</summary>
        Public Property BorderLeft As eStyleBorderType
        ''' <summary>The right border line.</summary>
        Public Property BorderRight As eStyleBorderType
        ''' <summary>The top border line.</summary>
        Public Property BorderTop As eStyleBorderType
        ''' <summary>The width of the bottom border line.</summary>
        Public Property BorderBottomWidth As Integer
        ''' <summary>The border colour.</summary>
        Public Property BorderColor As Color = Color.Empty
        ''' <summary>Inner space at the bottom.</summary>
        Public Property PaddingBottom As Integer
        ''' <summary>Inner space at the left.</summary>
        Public Property PaddingLeft As Integer
        ''' <summary>Inner space at the right.</summary>
        Public Property PaddingRight As Integer
        ''' <summary>Inner space at the top.</summary>
        Public Property PaddingTop As Integer
    End Class
End Namespace
