Imports System.IO
Imports System.Text

Namespace telroZo.Common.nedReports.RtfWriter

    ''' <summary>
    ''' Paper sizes of a document; the values are the Windows paper kind numbers.
    ''' </summary>
    Public Enum PaperSize
        A3 = 8
        A4 = 9
        A4Paper = 9
        A4_210x297mm = 9
    End Enum

    ''' <summary>
    ''' Page orientation of a document.
    ''' </summary>
    Public Enum PaperOrientation
        Portrait
        Landscape
    End Enum

    ''' <summary>
    ''' Document language as a Windows locale id (written as the RTF default language).
    ''' Default states no language and leaves it to the reader.
    ''' </summary>
    Public Enum Lcid
        [Default] = 0
        Hungarian = 1038
        Hungarian_Hungary = 1038
        HUHU = 1038
        HUN = 1038
    End Enum

    ''' <summary>
    ''' Paragraph alignment.
    ''' </summary>
    Public Enum Align
        ParaLeft = 0
        ParaCentered = 1
        Center = 1
        Centre = 1
        Right = 2
        Justify = 3
    End Enum

    ''' <summary>
    ''' Character styles of a text run; several may be given together.
    ''' </summary>
    <Flags>
    Public Enum FontStyleFlag
        Bold = 1
        fsBold = 1
        Underline = 2
    End Enum

    ''' <summary>
    ''' A font of a document's font table, as returned by <see cref="RtfDocument.createFont"/>.
    ''' </summary>
    Public Class FontDescriptor
        Friend ReadOnly Index As Integer
        Friend ReadOnly Name As String

        Friend Sub New(index As Integer, name As String)
            Me.Index = index
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' The font and size of text that is added without its own font.
    ''' </summary>
    Public Class CharFormat
        ''' <summary>The font.</summary>
        Public Property Font As FontDescriptor
        ''' <summary>The size in points.</summary>
        Public Property FontSize As Single

        Friend Function Copy() As CharFormat
            Return New CharFormat With {.Font = Font, .FontSize = FontSize}
        End Function
    End Class

    ''' <summary>
    ''' An RTF document: a font table, the page size and a list of paragraphs, rendered to RTF
    ''' text that Word, WordPad and the RichTextBox load. Text other than ASCII is written as
    ''' \uN? escapes, so Hungarian letters (ő, ű …) come through whatever the reader's code page.
    ''' </summary>
    Public Class RtfDocument

        Private ReadOnly _fonts As New List(Of FontDescriptor)
        Private ReadOnly _paragraphs As New List(Of RtfParagraph)
        Private ReadOnly _paper As PaperSize
        Private ReadOnly _orientation As PaperOrientation
        Private ReadOnly _lcid As Lcid

        ''' <summary>The font and size of text added without its own font.</summary>
        Public ReadOnly Property DefaultCharFormat As CharFormat

        ''' <summary>
        ''' A new empty document. The font given becomes the first font of the font table and,
        ''' with the size in points, the document's default character format.
        ''' </summary>
        Public Sub New(Optional paper As PaperSize = PaperSize.A4, Optional orientation As PaperOrientation = PaperOrientation.Portrait,
                       Optional language As Lcid = Lcid.Default, Optional fontName As String = "Times New Roman", Optional fontSize As Single = 12)
            _paper = paper
            _orientation = orientation
            _lcid = language
            DefaultCharFormat = New CharFormat With {.Font = createFont(fontName), .FontSize = fontSize}
        End Sub

        ''' <summary>
        ''' The font of the given name from the font table; it is added when not yet there.
        ''' </summary>
        Public Function createFont(fontName As String) As FontDescriptor
            For Each f In _fonts
                If String.Equals(f.Name, fontName, StringComparison.OrdinalIgnoreCase) Then Return f
            Next
            Dim nf As New FontDescriptor(_fonts.Count, fontName)
            _fonts.Add(nf)
            Return nf
        End Function

        ''' <summary>
        ''' Adds a new (left-aligned) paragraph at the end of the document and returns it.
        ''' </summary>
        Public Function addParagraph() As RtfParagraph
            Dim p As New RtfParagraph(Me)
            _paragraphs.Add(p)
            Return p
        End Function

        ''' <summary>
        ''' The document as RTF text. Paragraphs are separated by paragraph marks; the last one
        ''' gets none, so the text can be inserted into another document as it is.
        ''' </summary>
        Public Function render() As String
            Dim sb As New StringBuilder
            sb.Append("{\rtf1\ansi\ansicpg1250\deff0")
            If _lcid <> Lcid.Default Then sb.Append("\deflang").Append(CInt(_lcid))
            sb.Append("{\fonttbl")
            For Each f In _fonts
                sb.Append("{\f").Append(f.Index).Append("\fnil\fcharset238 ")
                AppendEscaped(sb, f.Name)
                sb.Append(";}")
            Next
            sb.Append("}").Append(vbCrLf)

            ' Page size in twips (1/1440 inch); landscape swaps width and height.
            Dim w, h As Integer
            If _paper = PaperSize.A3 Then
                w = 16838 : h = 23811
            Else
                w = 11906 : h = 16838
            End If
            If _orientation = PaperOrientation.Landscape Then
                sb.Append("\paperw").Append(h).Append("\paperh").Append(w).Append("\landscape")
            Else
                sb.Append("\paperw").Append(w).Append("\paperh").Append(h)
            End If
            sb.Append(vbCrLf)

            For i = 0 To _paragraphs.Count - 1
                _paragraphs(i).Render(sb)
                If i < _paragraphs.Count - 1 Then sb.Append("\par")
                sb.Append(vbCrLf)
            Next
            Return sb.Append("}").ToString()
        End Function

        ''' <summary>
        ''' Writes the rendered document to a file.
        ''' </summary>
        Public Sub save(fileName As String)
            File.WriteAllText(fileName, render(), Encoding.ASCII)
        End Sub

        ''' <summary>
        ''' Appends text with RTF's special characters escaped: \ { } escaped, tabs as \tab,
        ''' line breaks (CRLF, CR or LF) as \par, non-ASCII characters as \uN? (N signed 16 bit).
        ''' </summary>
        Friend Shared Sub AppendEscaped(sb As StringBuilder, text As String)
            If text Is Nothing Then Return
            Dim i = 0
            While i < text.Length
                Dim c = text(i)
                Select Case c
                    Case "\"c, "{"c, "}"c
                        sb.Append("\"c).Append(c)
                    Case ControlChars.Tab
                        sb.Append("\tab ")
                    Case ControlChars.Cr, ControlChars.Lf
                        If c = ControlChars.Cr AndAlso i + 1 < text.Length AndAlso text(i + 1) = ControlChars.Lf Then i += 1
                        sb.Append("\par ")
                    Case Else
                        Dim n = AscW(c)
                        If n >= 32 AndAlso n < 128 Then
                            sb.Append(c)
                        ElseIf n >= 128 Then
                            sb.Append("\u").Append(If(n > 32767, n - 65536, n)).Append("?"c)
                        End If
                End Select
                i += 1
            End While
        End Sub

    End Class

    ''' <summary>
    ''' A paragraph of an <see cref="RtfDocument"/>: its alignment and its text runs.
    ''' </summary>
    Public Class RtfParagraph

        Private ReadOnly _doc As RtfDocument
        Private ReadOnly _runs As New List(Of Run)
        Private _format As CharFormat

        Private Class Run
            Public Text As String
            Public Font As FontDescriptor
            Public Size As Single
            Public Style As FontStyleFlag
        End Class

        ''' <summary>Ready RTF (a table) written in place of the paragraph's text runs.</summary>
        Friend RawRtf As String

        ''' <summary>The paragraph's alignment.</summary>
        Public Property Alignment As Align = Align.ParaLeft

        Friend Sub New(doc As RtfDocument)
            _doc = doc
        End Sub

        ''' <summary>
        ''' The font and size of the paragraph's text added without its own font; a copy of the
        ''' document's default, made on first use.
        ''' </summary>
        Public ReadOnly Property DefaultCharFormat As CharFormat
            Get
                If _format Is Nothing Then _format = _doc.DefaultCharFormat.Copy()
                Return _format
            End Get
        End Property

        ''' <summary>
        ''' Starts the paragraph's character format anew from the document's default and
        ''' returns it.
        ''' </summary>
        Public Function addCharFormat() As CharFormat
            _format = _doc.DefaultCharFormat.Copy()
            Return _format
        End Function

        ''' <summary>
        ''' Adds text in the paragraph's default character format.
        ''' </summary>
        Public Sub AddText(text As String)
            _runs.Add(New Run With {.Text = text})
        End Sub

        ''' <summary>
        ''' Adds text in the given font and size (points) and styles.
        ''' </summary>
        Public Sub AddText(text As String, font As FontDescriptor, fontSize As Single, ParamArray styles As FontStyleFlag())
            Dim st As FontStyleFlag = 0
            If styles IsNot Nothing Then
                For Each s In styles
                    st = st Or s
                Next
            End If
            _runs.Add(New Run With {.Text = text, .Font = font, .Size = fontSize, .Style = st})
        End Sub

        Friend Sub Render(sb As StringBuilder)
            If RawRtf IsNot Nothing Then
                sb.Append(RawRtf)
                Return
            End If
            sb.Append("\pard")
            Select Case Alignment
                Case Align.Center : sb.Append("\qc")
                Case Align.Right : sb.Append("\qr")
                Case Align.Justify : sb.Append("\qj")
                Case Else : sb.Append("\ql")
            End Select
            Dim def = If(_format, _doc.DefaultCharFormat)
            For Each r In _runs
                Dim font = If(r.Font, def.Font)
                Dim size = If(r.Font Is Nothing, def.FontSize, r.Size)
                sb.Append("{\f").Append(font.Index).Append("\fs").Append(CInt(Math.Round(size * 2)))
                If (r.Style And FontStyleFlag.Bold) <> 0 Then sb.Append("\b")
                If (r.Style And FontStyleFlag.Underline) <> 0 Then sb.Append("\ul")
                sb.Append(" "c)
                RtfDocument.AppendEscaped(sb, r.Text)
                sb.Append("}"c)
            Next
        End Sub

    End Class

End Namespace
