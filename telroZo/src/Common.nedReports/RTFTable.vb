Imports System.Reflection
Imports System.Text
Imports telroZo.Common.Models
Imports telroZo.Common.nedReports.RtfWriter

Namespace telroZo.Common.nedReports

    ''' <summary>
    ''' The rows of a DataView as an RTF table under a bold heading row, handed out page by page.
    ''' Column widths are given in characters of the table's font: a negative width right-aligns
    ''' the column (counts, sums), a width of 0 leaves the view's column out. The headings go to the
    ''' printed columns in order. The table is never wider than the width given (in cm); wider
    ''' columns are narrowed in proportion.
    ''' </summary>
    Public Class RTFTable

        Private Const TwipsPerCm As Single = 567.0F
        Private ReadOnly _view As DataView
        Private ReadOnly _fontName As String
        Private ReadOnly _fontSize As Single
        Private ReadOnly _width As Single
        Private _headings As String() = {}
        Private _widths As Integer() = {}
        Private _next As Integer

        ''' <summary>Room kept free at the right edge of every cell, in twips.</summary>
        Public Property RightMargin As Integer
        ''' <summary>A line is drawn under every row, not only under the heading and the last row.</summary>
        Public Property PrintRowDividers As Boolean
        ''' <summary>Text longer than its column's width is cut off (True, the default) rather than wrapped.</summary>
        Public Property TruncateData As Boolean = True

        ''' <summary>
        ''' A table of the view's rows in the given font (size in points), at most width cm wide.
        ''' </summary>
        Public Sub New(view As DataView, fontName As String, fontSize As Single, width As Single)
            _view = view
            _fontName = fontName
            _fontSize = fontSize
            _width = width
        End Sub

        ''' <summary>
        ''' A table of the records (e.g. a card's vaccinations) in the given font, at most width cm
        ''' wide. Its columns are the public properties of the records' type: the type's own in the
        ''' order they are declared, then those of its base types. A date shows as yyyy.MM.dd, a cell
        ''' (a value with a Value, e.g. a FieldView) as its value.
        ''' </summary>
        Public Sub New(records As List(Of RecordView), fontName As String, fontSize As Single, width As Single)
            Me.New(RecordTable(records).DefaultView, fontName, fontSize, width)
        End Sub

        ''' <summary>The records as a table of texts, one column per property (see the constructor).</summary>
        Private Shared Function RecordTable(records As List(Of RecordView)) As DataTable
            Dim dt As New DataTable
            Dim first = records?.FirstOrDefault(Function(r) r IsNot Nothing)
            If first Is Nothing Then Return dt
            Dim props As New List(Of PropertyInfo)
            Dim t = first.GetType()
            While t IsNot Nothing AndAlso t IsNot GetType(Object)
                For Each p In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).OrderBy(Function(x) x.MetadataToken)
                    If p.CanRead AndAlso p.GetIndexParameters().Length = 0 AndAlso Not dt.Columns.Contains(p.Name) Then
                        props.Add(p)
                        dt.Columns.Add(p.Name, GetType(String))
                    End If
                Next
                t = t.BaseType
            End While
            For Each r In records
                If r Is Nothing Then Continue For
                dt.Rows.Add(props.Select(Function(p) CObj(CellValue(If(p.DeclaringType.IsInstanceOfType(r), p.GetValue(r, Nothing), Nothing)))).ToArray())
            Next
            Return dt
        End Function

        ''' <summary>A record's value as the table prints it.</summary>
        Private Shared Function CellValue(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            If TypeOf v Is Date Then Return CDate(v).ToString("yyyy.MM.dd")
            If TypeOf v Is String Then Return CStr(v)
            Dim inner = v.GetType().GetProperty("Value", Type.EmptyTypes)
            If inner IsNot Nothing Then Return CellValue(inner.GetValue(v, Nothing))
            Return v.ToString()
        End Function

        ''' <summary>The headings of the printed columns, in order.</summary>
        Public Sub SetColumns(ParamArray headings As String())
            _headings = If(headings, {})
        End Sub

        ''' <summary>The widths of the view's columns in characters (negative: right-aligned, 0: left out).</summary>
        Public Sub SetColumnsWidths(ParamArray widths As Integer())
            _widths = If(widths, {})
        End Sub

        ''' <summary>Every row has been handed out by <see cref="GenerateNextPage"/>.</summary>
        Public ReadOnly Property IsCompleted As Boolean
            Get
                Return _view Is Nothing OrElse _next >= _view.Count
            End Get
        End Property

        ''' <summary>
        ''' The next page of the table: the heading row and the rows not yet handed out, as many as
        ''' fit on a page of pageHeight cm (less 4 cm of margins), or all of them when no height is
        ''' given. Without a document the page is returned as an RTF document of its own; with one it
        ''' is added to the document as a paragraph and the rendered document is returned.
        ''' </summary>
        Public Function GenerateNextPage(Optional doc As RtfDocument = Nothing, Optional pageHeight As Single = 0) As String
            Dim cols = PrintedColumns()
            Dim sb As New StringBuilder
            Dim fontIndex = If(doc Is Nothing, 0, doc.createFont(_fontName).Index)
            sb.Append("{\f").Append(fontIndex).Append("\fs").Append(CInt(Math.Round(_fontSize * 2)))
            AppendRow(sb, cols, cols.Select(Function(c) c.Heading).ToList(), True, True)
            Dim lineTwips = _fontSize * 24.0F
            Dim room = If(pageHeight > 0, (pageHeight - 4.0F) * TwipsPerCm - lineTwips * HeadingLines(cols), Single.MaxValue)
            Dim count = If(_view Is Nothing, 0, _view.Count)
            Dim first = True
            While _next < count
                Dim cells = cols.Select(Function(c) CellText(_view(_next), c)).ToList()
                Dim lines = If(TruncateData, 1, cols.Select(Function(c, i) LinesOf(cells(i), c.Chars)).Max())
                room -= lines * lineTwips
                If room < 0 AndAlso Not first Then Exit While
                _next += 1
                AppendRow(sb, cols, cells, False, PrintRowDividers OrElse _next = count)
                first = False
            End While
            sb.Append("\pard}")
            If doc IsNot Nothing Then
                doc.addParagraph().RawRtf = sb.ToString()
                Return doc.render()
            End If
            Dim d As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian, _fontName, _fontSize)
            d.addParagraph().RawRtf = sb.ToString()
            Return d.render()
        End Function

        Private Class Column
            Public Index As Integer
            Public Heading As String
            Public Chars As Integer
            Public Right As Boolean
            Public Twips As Integer
        End Class

        ''' <summary>The printed columns with their headings and widths in twips.</summary>
        Private Function PrintedColumns() As List(Of Column)
            Dim cols As New List(Of Column)
            Dim n = If(_view Is Nothing, 0, _view.Table.Columns.Count)
            If _widths.Length = 0 Then
                For i = 0 To n - 1
                    cols.Add(New Column With {.Index = i, .Chars = 15})
                Next
            Else
                For i = 0 To Math.Min(n, _widths.Length) - 1
                    If _widths(i) <> 0 Then cols.Add(New Column With {.Index = i, .Chars = Math.Abs(_widths(i)), .Right = _widths(i) < 0})
                Next
            End If
            ' A character of the font is taken as 0.6 of its size (a monospaced letter).
            Dim charTwips = _fontSize * 12.0F
            Dim total = cols.Sum(Function(c) c.Chars) * charTwips
            Dim scale = If(total > _width * TwipsPerCm AndAlso total > 0, _width * TwipsPerCm / total, 1.0F)
            For i = 0 To cols.Count - 1
                cols(i).Heading = If(i < _headings.Length, _headings(i), _view.Table.Columns(cols(i).Index).ColumnName)
                cols(i).Twips = CInt(cols(i).Chars * charTwips * scale)
            Next
            Return cols
        End Function

        Private Function CellText(row As DataRowView, c As Column) As String
            Dim v = row(c.Index)
            Dim s = If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
            If TruncateData AndAlso s.Length > c.Chars Then s = s.Substring(0, c.Chars)
            Return s
        End Function

        Private Shared Function LinesOf(text As String, chars As Integer) As Integer
            Return Math.Max(1, CInt(Math.Ceiling(text.Length / Math.Max(1, chars))))
        End Function

        Private Shared Function HeadingLines(cols As List(Of Column)) As Integer
            Return If(cols.Count = 0, 1, cols.Max(Function(c) LinesOf(c.Heading, c.Chars)))
        End Function

        ''' <summary>One table row; the heading row is bold with a line above, a line below when asked.</summary>
        Private Sub AppendRow(sb As StringBuilder, cols As List(Of Column), cells As List(Of String), heading As Boolean, lineBelow As Boolean)
            sb.Append("\trowd\trgaph57\trpaddr").Append(RightMargin).Append("\trpaddfr3")
            Dim x = 0
            For Each c In cols
                If heading Then sb.Append("\clbrdrt\brdrs\brdrw10")
                If lineBelow Then sb.Append("\clbrdrb\brdrs\brdrw").Append(If(heading, 10, 5))
                x += c.Twips
                sb.Append("\cellx").Append(x)
            Next
            sb.Append(vbCrLf)
            For i = 0 To cols.Count - 1
                sb.Append("\pard\intbl").Append(If(cols(i).Right, "\qr", "\ql"))
                If heading Then sb.Append("\b")
                sb.Append(" "c)
                Dim t As New StringBuilder
                RtfDocument.AppendEscaped(t, cells(i))
                sb.Append(t.Replace("\par ", "\line ").ToString())
                If heading Then sb.Append("\b0")
                sb.Append("\cell ")
            Next
            sb.Append("\row").Append(vbCrLf)
        End Sub

    End Class

End Namespace
