Imports System.Globalization

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The audiogram beside a hearing-test list (the list's AssignedCtl): the hearing threshold
    ''' of each ear by frequency. The list's rows are read as frequency (Hz), right ear (dB),
    ''' left ear (dB) in its first three columns; the right ear is drawn as red circles, the left
    ''' as blue crosses, on a logarithmic frequency axis (125–8000 Hz) and a downward dB axis
    ''' (−10–120 dB).
    ''' </summary>
    Public Class Audiogramm
        Inherits Control

        Private _points As New List(Of Tuple(Of Double, Double?, Double?))

        ''' <summary>An empty audiogram.</summary>
        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
            Size = New Size(320, 240)
        End Sub

        ''' <summary>Reads the list's rows (a cell being typed into with what is typed, as its Verify sends it before the cell takes it) and draws them.</summary>
        Public Sub UpdateGraph(list As ListView)
            _points = New List(Of Tuple(Of Double, Double?, Double?))
            Dim typed = TryCast(list, telroZo.Common.nedForms.nedListView)
            For Each item As ListViewItem In list.Items
                Dim cell = Function(i As Integer) If(typed IsNot Nothing AndAlso item Is typed.EditRow AndAlso i < list.Columns.Count, typed.GetColumnText(list.Columns(i).Text), If(i < item.SubItems.Count, item.SubItems(i).Text, ""))
                Dim hz = Num(cell(0))
                If hz.HasValue AndAlso hz.Value > 0 Then _points.Add(Tuple.Create(hz.Value, Num(cell(1)), Num(cell(2))))
            Next
            _points.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
            Invalidate()
        End Sub

        ''' <summary>The audiogram as a picture, <paramref name="scale"/> times the control's size.</summary>
        Public Function GetImage(scale As Integer) As Bitmap
            Dim s = Math.Max(1, scale)
            Dim bmp As New Bitmap(Math.Max(1, Width) * s, Math.Max(1, Height) * s)
            Using g = Graphics.FromImage(bmp)
                g.ScaleTransform(s, s)
                Draw(g, New Rectangle(0, 0, Width, Height))
            End Using
            Return bmp
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Draw(e.Graphics, ClientRectangle)
        End Sub

        Private Sub Draw(g As Graphics, r As Rectangle)
            g.Clear(Color.White)
            Dim area = New Rectangle(r.Left + 36, r.Top + 10, Math.Max(10, r.Width - 46), Math.Max(10, r.Height - 30))
            Dim x = Function(hz As Double) CSng(area.Left + area.Width * Math.Log(hz / 125.0, 2) / 6.0)
            Dim y = Function(db As Double) CSng(area.Top + area.Height * (db + 10) / 130.0)
            Using grid As New Pen(Color.LightGray), f As New Font("Arial", 7)
                For Each hz In {125, 250, 500, 1000, 2000, 4000, 8000}
                    g.DrawLine(grid, x(hz), area.Top, x(hz), area.Bottom)
                    g.DrawString(hz.ToString(), f, Brushes.Black, x(hz) - 10, area.Bottom + 2)
                Next
                For db = -10 To 120 Step 10
                    g.DrawLine(grid, area.Left, y(db), area.Right, y(db))
                    g.DrawString(db.ToString(), f, Brushes.Black, r.Left + 2, y(db) - 6)
                Next
            End Using
            DrawEar(g, x, y, Function(p) p.Item2, Color.Red, True)
            DrawEar(g, x, y, Function(p) p.Item3, Color.Blue, False)
        End Sub

        Private Sub DrawEar(g As Graphics, x As Func(Of Double, Single), y As Func(Of Double, Single), value As Func(Of Tuple(Of Double, Double?, Double?), Double?), c As Color, circle As Boolean)
            Dim pts = _points.Where(Function(p) value(p).HasValue).Select(Function(p) New PointF(x(p.Item1), y(value(p).Value))).ToArray()
            Using pen As New Pen(c, 1.5F)
                If pts.Length > 1 Then g.DrawLines(pen, pts)
                For Each p In pts
                    If circle Then
                        g.DrawEllipse(pen, p.X - 4, p.Y - 4, 8, 8)
                    Else
                        g.DrawLine(pen, p.X - 4, p.Y - 4, p.X + 4, p.Y + 4)
                        g.DrawLine(pen, p.X - 4, p.Y + 4, p.X + 4, p.Y - 4)
                    End If
                Next
            End Using
        End Sub

        Private Shared Function Num(text As String) As Double?
            Dim v As Double
            If Double.TryParse(text.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return Nothing
        End Function

    End Class

End Namespace
