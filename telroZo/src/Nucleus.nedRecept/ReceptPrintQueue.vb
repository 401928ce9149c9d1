Imports System.Drawing.Printing

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' Prints prescriptions on the prescription printer: <see cref="PreparePrinter"/> sets the
    ''' printer and layout, the prescriptions to print are queued with <see cref="Enqueue"/>, and
    ''' <see cref="StartPrinting"/> prints them (one page each, the copy for the patient too when set).
    ''' </summary>
    Partial Public Class ReceptPrintQueue

        ''' <summary>The one print queue of the program.</summary>
        Public Shared ReadOnly Property RcptPrintQueue As New ReceptPrintQueue

        Private ReadOnly _Queue As New List(Of nedRecept)
        Private _Printer As String = ""
        Private _Format As Integer = 2009
        Private _Landscape As Boolean
        Private _Bold As Boolean
        Private _OffX As Integer
        Private _OffY As Integer
        Private _KeepPageSize As Boolean
        Private _Copies As Integer = 1
        Private _Header As Boolean

        ''' <summary>The prescriptions waiting for <see cref="StartPrinting"/>.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return _Queue.Count
            End Get
        End Property

        ''' <summary>
        ''' Sets the printer and layout for the next prints and empties the queue; False (with a
        ''' message) when the printer is not installed.
        ''' </summary>
        Public Function PreparePrinter(printer As String, format As Integer, landscape As Boolean, bold As Boolean, offsetX As Integer, offsetY As Integer,
                                       doNotOverridePageSize As Boolean, kabszCopy As Boolean, header As Boolean, copies As Integer) As Boolean
            _Queue.Clear()
            Dim ps As New PrinterSettings
            If Not String.IsNullOrEmpty(printer) Then ps.PrinterName = printer
            If Not ps.IsValid Then
                NucleusApplication.ShowWarrning("Recept nyomtatás", $"A recept nyomtató ({printer}) nem érhető el!", Nothing)
                Return False
            End If
            _Printer = ps.PrinterName : _Format = format : _Landscape = landscape : _Bold = bold
            _OffX = offsetX : _OffY = offsetY : _KeepPageSize = doNotOverridePageSize
            _Copies = Math.Max(1, copies) * If(kabszCopy, 2, 1) : _Header = header
            Return True
        End Function

        ''' <summary>Queues a prescription for <see cref="StartPrinting"/>.</summary>
        Public Sub Enqueue(recept As nedRecept)
            If recept IsNot Nothing Then _Queue.Add(recept)
        End Sub

        ''' <summary>Prints the queued prescriptions and empties the queue; False when the print failed.</summary>
        Public Function StartPrinting() As Boolean
            If _Queue.Count = 0 Then Return True
            Dim pages As New List(Of nedRecept)
            For Each r In _Queue
                For i = 1 To _Copies
                    pages.Add(r)
                Next
            Next
            _Queue.Clear()
            Return Print(pages, AddressOf DrawRecept)
        End Function

        ''' <summary>
        ''' Prints <paramref name="recept"/> <paramref name="copies"/> times at once (a blank
        ''' prescription with the patient header when it holds no drug).
        ''' </summary>
        Public Function PrintSingleRcpt(recept As nedRecept, printer As String, format As Integer, landscape As Boolean, bold As Boolean, offsetX As Integer, offsetY As Integer,
                                        orvos As Object, szolgaltato As Object, doNotOverridePageSize As Boolean, kabszCopy As Boolean, header As Boolean, copies As Integer) As Boolean
            If Not PreparePrinter(printer, format, landscape, bold, offsetX, offsetY, doNotOverridePageSize, kabszCopy, header, copies) Then Return False
            Enqueue(recept)
            Return StartPrinting()
        End Function

        ''' <summary>Prints the patient's declaration form (nyilatkozat) <paramref name="copies"/> times.</summary>
        Public Function PrintNyilatkozat(printer As String, format As Integer, landscape As Boolean, offsetX As Integer, offsetY As Integer, doNotOverridePageSize As Boolean, copies As Integer) As Boolean
            If Not PreparePrinter(printer, format, landscape, False, offsetX, offsetY, doNotOverridePageSize, False, False, copies) Then Return False
            Dim pages = Enumerable.Repeat(Of nedRecept)(Nothing, _Copies).ToList()
            Return Print(pages, Sub(g, r, b) DrawLines(g, b, {"NYILATKOZAT", "", "Alulírott kijelentem, hogy a felírt gyógyszer(ek) kiváltására",
                                                            "vonatkozó tájékoztatást megkaptam.", "", "", "Dátum: ..................", "", "Aláírás: ........................................"}))
        End Function

        ''' <summary>Prints a test prescription with a frame and a field grid to set the offsets.</summary>
        Public Function TestPrint(printer As String, format As Integer, landscape As Boolean, bold As Boolean, offsetX As Integer, offsetY As Integer, doNotOverridePageSize As Boolean) As Boolean
            If Not PreparePrinter(printer, format, landscape, bold, offsetX, offsetY, doNotOverridePageSize, False, False, 1) Then Return False
            Dim test As New nedRecept(0, 0, 0, Nothing, Nothing, Today.ToString("yyyyMMdd"), "", "") With {
                .GYOGYSZER_NEV = "TESZT GYÓGYSZER", .KISZERELES = "30x", .MENNYISEG = "1", .DOZIS = "1-0-1", .JOGCIM = "ALT", .TTT = "000000001"}
            test.SetHeader("Teszt Beteg", "1000 Budapest, Teszt utca 1.", "000 000 000", "1950.01.01")
            Return Print({test}.ToList(), Sub(g, r, b)
                                              g.DrawRectangle(Pens.Black, b.Left, b.Top, b.Width - 1, b.Height - 1)
                                              DrawRecept(g, r, b)
                                          End Sub)
        End Function

        Private Function Print(pages As List(Of nedRecept), draw As Action(Of Graphics, nedRecept, Rectangle)) As Boolean
            Dim i = 0
            Try
                Using pd As New PrintDocument
                    pd.PrinterSettings.PrinterName = _Printer
                    pd.DocumentName = "Recept"
                    If Not _KeepPageSize Then pd.DefaultPageSettings.Landscape = _Landscape
                    AddHandler pd.PrintPage, Sub(s, e)
                                                 e.Graphics.TranslateTransform(_OffX, _OffY)
                                                 draw(e.Graphics, pages(i), e.MarginBounds)
                                                 i += 1
                                                 e.HasMorePages = i < pages.Count
                                             End Sub
                    pd.Print()
                End Using
                Return True
            Catch ex As Exception
                NucleusApplication.ShowError("Recept nyomtatás", "A recept nyomtatása nem sikerült: " & ex.Message, Nothing)
                Return False
            End Try
        End Function

        ''' <summary>Draws the lines into <paramref name="b"/> (hundredths of an inch) in points, as Mono's printer draws whatever the unit.</summary>
        Private Sub DrawLines(g As Graphics, b As Rectangle, lines As IEnumerable(Of String))
            g.PageUnit = GraphicsUnit.Point
            Using f As New Font("Arial", 10, If(_Bold, FontStyle.Bold, FontStyle.Regular))
                Dim y = b.Top * 0.72F
                ' A value of more lines (the address) takes a line each, and a line wider than the field goes on in the next.
                For Each l In lines.SelectMany(Function(x) If(x, "").Split({vbCrLf, vbLf}, StringSplitOptions.None)).SelectMany(Function(x) Common.RTFDocument.Wrap(x, Function(p) g.MeasureString(p, f).Width <= b.Width * 0.72F))
                    g.DrawString(l, f, Brushes.Black, b.Left * 0.72F, y)
                    y += f.Height + 2
                Next
            End Using
        End Sub

        ''' <summary>The fields of a prescription form (format 2009 or 2005) for one prescription.</summary>
        Private Sub DrawRecept(g As Graphics, r As nedRecept, b As Rectangle)
            Dim lines As New List(Of String)
            If r Is Nothing Then Return
            If _Header Then lines.Add(NucleusApplication.NucleusApp.DBConn?.GetConfig("ReceptFejlec"))
            lines.Add($"Név: {r.BETEG_NEV}    TAJ: {r.BETEG_TAJ}")
            lines.Add($"Lakcím: {r.BETEG_CIM}    Szül.: {r.BETEG_SZUL}")
            If r.TTT <> "" OrElse r.MAGISZT_NEV <> "" Then
                lines.Add($"Jogcím: {r.JOGCIM}{If(r.KGY, "  Kgy.", "")}    BNO: {r.BNO}{If(r.HELYETT, "    Helyette nem adható!", "")}")
                lines.Add("Rp.")
                If r.TTT = nedRecept.MagisztralisTTT Then
                    lines.Add(r.MAGISZT_NEV)
                    If r.MAGISTR.StartsWith("{\rtf") Then lines.Add(New RichTextBox With {.Rtf = r.MAGISTR}.Text)
                Else
                    lines.Add($"{r.GYOGYSZER_NEV} {r.KISZERELES}   ({r.TTT})")
                End If
                lines.Add($"No. {r.MENNYISEG}")
                lines.Add($"S.: {r.DOZIS}")
            End If
            If _Format = 2009 AndAlso r.Datum.Length = 8 Then lines.Add($"Kelt: {r.Datum.Substring(0, 4)}.{r.Datum.Substring(4, 2)}.{r.Datum.Substring(6, 2)}")
            DrawLines(g, b, lines)
        End Sub

    End Class

End Namespace
