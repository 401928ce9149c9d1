Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' How a <see cref="nedChart"/> draws its values. The two-series modes (a measurement with two
    ''' values, like blood pressure) use both columns of the data; the others the first one.
    ''' </summary>
    Public Enum ChartMode
        ''' <summary>One series as a line.</summary>
        Line
        ''' <summary>Two series as lines.</summary>
        DoubleLine
        ''' <summary>One series as a smoothed line.</summary>
        Spline
        ''' <summary>One series as a line (values of a normal measurement).</summary>
        Normalis
        ''' <summary>Two series as lines (a measurement with two values).</summary>
        Tapasztalati
        ''' <summary>Two series as vertical bars side by side.</summary>
        Bar
        ''' <summary>Two series as vertical bars side by side.</summary>
        Bars
        ''' <summary>One series as horizontal bars.</summary>
        HorizontalBar
    End Enum

    ''' <summary>
    ''' A small chart of a measurement's history, shown in a popup under a field: one label per
    ''' point (the dates) and one or two values per point, with the title and the unit above.
    ''' </summary>
    Partial Public Class nedChart
        Inherits Control

        Private ReadOnly _mode As ChartMode
        Private ReadOnly _title As String
        Private ReadOnly _unit As String
        Private ReadOnly _labels As String()
        Private ReadOnly _data As Double(,)

        ''' <summary>A chart of data (row i = the point labelled labels(i); columns: the series).</summary>
        Public Sub New(mode As ChartMode, title As String, unit As String, labels As String(), data As Double(,))
            _mode = mode
            _title = If(title, "")
            _unit = If(unit, "")
            _labels = If(labels, New String() {})
            _data = If(data, New Double(-1, 1) {})
            DoubleBuffered = True
            BackColor = Color.White
            Size = New Size(480, 280)
        End Sub

        ''' <summary>The number of series drawn.</summary>
        Private ReadOnly Property Series As Integer
            Get
                Dim two = _mode = ChartMode.DoubleLine OrElse _mode = ChartMode.Tapasztalati OrElse _mode = ChartMode.Bar OrElse _mode = ChartMode.Bars
                Return If(two AndAlso _data.GetLength(1) > 1, 2, 1)
            End Get
        End Property

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.DrawString($"{_title} ({_unit})", Font, Brushes.Black, 4, 4)
            Dim n = Math.Min(_labels.Length, _data.GetLength(0))
            If n = 0 Then Return
            Dim area As New Rectangle(44, 24, Width - 56, Height - 56)
            Dim max = 0.0
            For i = 0 To n - 1
                For s = 0 To Series - 1
                    max = Math.Max(max, _data(i, s))
                Next
            Next
            If max <= 0 Then max = 1
            g.DrawLine(Pens.Gray, area.Left, area.Bottom, area.Right, area.Bottom)
            g.DrawLine(Pens.Gray, area.Left, area.Top, area.Left, area.Bottom)
            g.DrawString(max.ToString("0.#"), Font, Brushes.Gray, 2, area.Top)
            Dim colors = {Color.SteelBlue, Color.IndianRed}
            If _mode = ChartMode.HorizontalBar Then
                Dim h = area.Height / n
                For i = 0 To n - 1
                    Dim w = CSng(area.Width * _data(i, 0) / max)
                    g.FillRectangle(New SolidBrush(colors(0)), area.Left, CSng(area.Top + i * h + 2), w, CSng(Math.Max(h - 4, 1)))
                    g.DrawString($"{_labels(i)}: {_data(i, 0):0.#}", Font, Brushes.Black, area.Left + 2, CSng(area.Top + i * h))
                Next
                Return
            End If
            Dim stepX = area.Width / n
            For s = 0 To Series - 1
                Dim pts(n - 1) As PointF
                For i = 0 To n - 1
                    pts(i) = New PointF(CSng(area.Left + (i + 0.5) * stepX), CSng(area.Bottom - area.Height * _data(i, s) / max))
                Next
                Using pen As New Pen(colors(s), 2), brush As New SolidBrush(colors(s))
                    Select Case _mode
                        Case ChartMode.Bar, ChartMode.Bars
                            Dim bw = CSng(stepX / (Series + 1))
                            For i = 0 To n - 1
                                g.FillRectangle(brush, CSng(area.Left + i * stepX + bw * (s + 0.5)), pts(i).Y, bw, area.Bottom - pts(i).Y)
                            Next
                        Case ChartMode.Spline
                            If n > 1 Then g.DrawCurve(pen, pts)
                        Case Else
                            If n > 1 Then g.DrawLines(pen, pts)
                    End Select
                    If _mode <> ChartMode.Bar AndAlso _mode <> ChartMode.Bars Then
                        For Each p In pts
                            g.FillEllipse(brush, p.X - 3, p.Y - 3, 6, 6)
                        Next
                    End If
                End Using
            Next
            Dim every = Math.Max(1, CInt(Math.Ceiling(n * 70 / Math.Max(area.Width, 1))))
            For i = 0 To n - 1 Step every
                g.DrawString(_labels(i), Font, Brushes.Black, CSng(area.Left + i * stepX), area.Bottom + 4)
            Next
        End Sub

    End Class

End Namespace
