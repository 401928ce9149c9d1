Imports System.Drawing.Printing
Imports System.IO

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A label (etikett) printed on a label printer through the system's printing. Its layout is
    ''' an XML template: &lt;Label Width="mm" Height="mm"&gt; with &lt;Text X="mm" Y="mm"
    ''' Size="pt" Bold="1"&gt;…{0}…&lt;/Text&gt; lines whose {n} take the n-th printed value.
    ''' Without a template the values are printed one per line.
    ''' </summary>
    Partial Public Class Etikett

        ''' <summary>The printer's name ("" = the system's default printer).</summary>
        Public Property PrinterName As String
        ''' <summary>The layout (&lt;Label&gt;); Nothing when the template is missing or unreadable.</summary>
        Public ReadOnly Property Template As XElement
        ''' <summary>The paper source (tray) index of the printer to use; -1 = the printer's default.</summary>
        Protected Property Tray As Integer = -1

        Private _values As String()
        Private _image As Image

        ''' <summary>A label for the printer <paramref name="printer"/> with the layout <paramref name="template"/> (XML, "" or Nothing: none).</summary>
        Public Sub New(printer As String, Optional template As String = Nothing)
            PrinterName = If(printer, "").Trim()
            Me.Template = ParseTemplate(template)
        End Sub

        ''' <summary>The layout of an XML text; Nothing when it is empty or not a &lt;Label&gt;.</summary>
        Protected Shared Function ParseTemplate(xml As String) As XElement
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing
            Try
                Dim x = XElement.Parse(xml)
                Return If(x.Name.LocalName = "Label", x, x.Element("Label"))
            Catch ex As System.Xml.XmlException
                Return Nothing
            End Try
        End Function

        ''' <summary>Prints <paramref name="quantity"/> labels with the values filled into the layout.</summary>
        Public Sub Print(quantity As Integer, values As String())
            _values = If(values, New String() {})
            _image = Nothing
            Run(quantity)
        End Sub

        ''' <summary>Prints a label that comes as a picture (e.g. the laboratory's sample label), fitted to the label.</summary>
        Public Sub Print(data As Byte())
            Using ms As New MemoryStream(data)
                _image = New Bitmap(Image.FromStream(ms))
            End Using
            _values = Nothing
            Try
                Run(1)
            Finally
                _image.Dispose()
                _image = Nothing
            End Try
        End Sub

        Private Function Mm(attr As String, def As Single) As Single
            Dim v As Single
            Return If(Single.TryParse(If(attr, ""), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, v), v, def)
        End Function

        Private Sub Run(quantity As Integer)
            If quantity <= 0 Then Return
            Using pd As New PrintDocument
                If PrinterName <> "" Then pd.PrinterSettings.PrinterName = PrinterName
                pd.DocumentName = "Címke"
                pd.PrintController = New StandardPrintController()
                pd.OriginAtMargins = False
                pd.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
                If Template IsNot Nothing Then
                    ' Hundredths of an inch.
                    pd.DefaultPageSettings.PaperSize = New PaperSize("Címke", CInt(Mm(Template.@Width, 54) / 0.254), CInt(Mm(Template.@Height, 25) / 0.254))
                End If
                If Tray >= 0 AndAlso Tray < pd.PrinterSettings.PaperSources.Count Then pd.DefaultPageSettings.PaperSource = pd.PrinterSettings.PaperSources(Tray)
                Dim left = quantity
                AddHandler pd.PrintPage, Sub(s, e)
                                             DrawLabel(e.Graphics, e.PageBounds)
                                             left -= 1
                                             e.HasMorePages = left > 0
                                         End Sub
                pd.Print()
            End Using
        End Sub

        ''' <summary>
        ''' Draws one label into <paramref name="bounds"/> (hundredths of an inch) in points, as Mono's printer draws whatever
        ''' the unit: the template's millimetres are turned into points.
        ''' </summary>
        Protected Sub DrawLabel(g As Graphics, bounds As Rectangle)
            g.PageUnit = GraphicsUnit.Point
            Const Pt = 72 / 25.4F
            If _image IsNot Nothing Then
                Dim w = bounds.Width * 0.72F, h = bounds.Height * 0.72F
                Dim k = Math.Min(w / _image.Width, h / _image.Height)
                g.DrawImage(_image, 0, 0, _image.Width * k, _image.Height * k)
                Return
            End If
            If Template Is Nothing Then
                Using f As New Font("Arial", 8)
                    Dim y = 1.0F
                    For Each v In _values.Where(Function(x) Not String.IsNullOrEmpty(x))
                        g.DrawString(v, f, Brushes.Black, 1, y)
                        y += f.GetHeight(g)
                    Next
                End Using
                Return
            End If
            For Each t In Template.Elements("Text")
                Dim text As String
                Try
                    text = String.Format(t.Value, _values.Cast(Of Object).ToArray())
                Catch ex As FormatException
                    text = t.Value
                End Try
                Using f As New Font(If(t.@Font, "Arial"), Mm(t.@Size, 8), If(t.@Bold = "1", FontStyle.Bold, FontStyle.Regular))
                    g.DrawString(text, f, Brushes.Black, Mm(t.@X, 1) * Pt, Mm(t.@Y, 1) * Pt)
                End Using
            Next
        End Sub

    End Class

End Namespace
