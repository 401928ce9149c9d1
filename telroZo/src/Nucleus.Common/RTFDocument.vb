Imports System.Drawing.Printing
Imports System.IO
Imports telroZo.Common

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Holds the document window. It is a type of this module rather than of the namespace, so
    ''' that in files importing both this namespace and telroZo.Common.nedReports.RtfWriter the bare
    ''' name RtfDocument still means the writer, while telroZo.Nucleus.Common.RTFDocument and
    ''' RTFDocument elsewhere mean the window.
    ''' </summary>
    Public Module ReportWindows

        ''' <summary>
        ''' A document or report window: a title, an optional parameter line and an RTF body shown
        ''' in a read-only text box, with a print button (print preview), a save button that asks
        ''' the program's callback to store the document ("SaveReportToDB"), and a menu to save
        ''' the text as an RTF file.
        ''' </summary>
        Public Class RTFDocument
            Inherits Form

            Private ReadOnly _callBack As EventHandler
            Private ReadOnly _scale As Single
            Private ReadOnly _menu As New MenuStrip
            Private ReadOnly _tools As New ToolStrip
            Private ReadOnly _save As New ToolStripButton("Mentés")
            Private ReadOnly _box As New RichTextBox
            Private _landscape As Boolean
            Private _printLines As Queue(Of String)

            ''' <summary>The database record of the document (0: not stored yet).</summary>
            Public Property RecordID As Long
            ''' <summary>The document's kind (its template name, e.g. "rtf_EEILAB").</summary>
            Public Property DocName As String
            ''' <summary>The object that opened the document (a log list to reload after saving …).</summary>
            Public Property RefObject As Object
            ''' <summary>The title given to <see cref="LoadContent"/>.</summary>
            Public Property Title As String = ""
            ''' <summary>The window's kind for the form manager.</summary>
            Public ReadOnly Property FormType As FormManager.FormTypes = FormManager.FormTypes.RTFDoc

            ''' <summary>
            ''' A new empty window; scale is the screen's DPI scale, callBack receives the window's
            ''' requests (save). The print-preview and default-font switches are taken for the
            ''' window's defaults.
            ''' </summary>
            Public Sub New(scale As Single, printPreview As Boolean, useDefaultFont As Boolean, callBack As EventHandler)
                _callBack = callBack
                _scale = If(scale > 0, scale, 1.0F)
                Text = "Dokumentum"
                StartPosition = FormStartPosition.CenterScreen
                Dim fileMenu As New ToolStripMenuItem("Fájl")
                fileMenu.DropDownItems.Add("Mentés fájlba...", Nothing, AddressOf SaveToFile)
                fileMenu.DropDownItems.Add("Nyomtatás...", Nothing, AddressOf PrintDoc)
                _menu.Items.Add(fileMenu)
                _tools.Items.Add(New ToolStripButton("Nyomtatás", Nothing, AddressOf PrintDoc))
                AddHandler _save.Click, Sub() _callBack?.Invoke(Me, New oEventArgs("SaveReportToDB", Me, DocName))
                _tools.Items.Add(_save)
                _box.Dock = DockStyle.Fill
                _box.ReadOnly = True
                _box.BackColor = Color.White
                _box.Name = "RTB"
                If useDefaultFont Then _box.Font = NucleusApplication.NucleusApp.GUI.RTFDocDefaultFont
                Controls.Add(_box)
                Controls.Add(_tools)
                Controls.Add(_menu)
                MainMenuStrip = _menu
                SetPage(False)
            End Sub

            ''' <summary>The save button is hidden.</summary>
            Public Property HideSaveButton As Boolean
                Get
                    Return Not _save.Visible
                End Get
                Set(value As Boolean)
                    _save.Visible = Not value
                End Set
            End Property

            ''' <summary>The menu bar is hidden.</summary>
            Public Property HideMenu As Boolean
                Get
                    Return Not _menu.Visible
                End Get
                Set(value As Boolean)
                    _menu.Visible = Not value
                End Set
            End Property

            ''' <summary>
            ''' Shows the title (as the window's caption and as a bold first line), the parameter
            ''' line (RTF or plain text; none when empty) and the RTF body.
            ''' </summary>
            Public Sub LoadContent(title As String, paramline As String, content As String)
                Me.Title = If(title, "")
                Text = Me.Title
                _box.Clear()
                _box.SelectionFont = New Font(_box.Font.FontFamily, 12.0F, FontStyle.Bold)
                _box.AppendText(Me.Title & vbLf)
                _box.SelectionFont = _box.Font
                AppendPart(paramline)
                AppendPart(content)
                _box.Select(0, 0)
            End Sub

            Private Sub AppendPart(part As String)
                If String.IsNullOrEmpty(part) Then Return
                _box.Select(_box.TextLength, 0)
                If part.TrimStart().StartsWith("{\rtf") Then
                    ' Mono's text box knows no RTF tables and runs the cells together: there
                    ' the cells are set apart by tabs and the rows end in paragraph marks.
                    If Type.GetType("Mono.Runtime") IsNot Nothing Then part = part.Replace("\cell \row", "\par ").Replace("\cell ", "\tab ")
                    _box.SelectedRtf = part
                Else
                    _box.SelectedText = part & vbLf
                End If
            End Sub

            ''' <summary>The template's version.</summary>
            Public Property DocVersion As Integer
            ''' <summary>The patient (root record).</summary>
            Public Property RootID As Long
            ''' <summary>The owner record (the exam sheet, a case), 0 for none.</summary>
            Public Property ParentID As Long
            ''' <summary>The exam sheet a copy of the document would belong to (-1 or 0: none).</summary>
            Public Property NewParentID As Long
            ''' <summary>The document type the document is listed under ("" until set).</summary>
            Public Property DocumentType As String = ""
            ''' <summary>The description the document is listed under ("" until set).</summary>
            Public Property DocumentTitle As String = ""

            ''' <summary>The document as RTF, as the window shows it.</summary>
            Public ReadOnly Property Rtf As String
                Get
                    Return _box.Rtf
                End Get
            End Property

            ''' <summary>
            ''' The name of the document's data panel. A document of an RTF template carries no
            ''' panel (its data are its text fields), so this is "".
            ''' </summary>
            Public Function GetPanelName() As String
                Return ""
            End Function

            ''' <summary>The text can (False) or cannot (True) be edited.</summary>
            Public Sub SetReadonly(value As Boolean)
                _box.ReadOnly = value
                _box.BackColor = Color.White
            End Sub

            ''' <summary>Shows a stored document as it was saved (its RTF already holds the title).</summary>
            Public Sub LoadRtf(title As String, content As String)
                Me.Title = If(title, "")
                Text = Me.Title
                _template = Nothing
                _box.Clear()
                AppendPart(content)
                _box.Select(0, 0)
            End Sub

#Region "Text fields"

            ' A text field of a template is written <#NAME> (or <#NAME,xxx> for a fixed width):
            ' the marker is three characters longer than the entry, which is the width the
            ' program pads a fixed-width value to. A value that is itself RTF goes in as it is.
            Private Shared ReadOnly FieldPattern As New Text.RegularExpressions.Regex("<#([^<>#]+)>")
            Private _template As String
            Private ReadOnly _fieldValues As New Dictionary(Of String, String)

            ''' <summary>
            ''' Shows a template: its RTF (<paramref name="rtf"/>) under the title, its text fields
            ''' empty until <see cref="PopulateTextFields"/> or <see cref="SetTextField"/> fills them.
            ''' </summary>
            Public Sub LoadTemplate(title As String, rtf As String)
                _template = If(rtf, "")
                _fieldValues.Clear()
                Me.Title = If(title, "")
                RenderTemplate()
            End Sub

            ''' <summary>The text fields of the template in order of appearance (each once).</summary>
            Public Function GetTextFields() As List(Of String)
                Dim l As New List(Of String)
                If _template Is Nothing Then Return l
                For Each m As Text.RegularExpressions.Match In FieldPattern.Matches(_template)
                    If Not l.Contains(m.Groups(1).Value) Then l.Add(m.Groups(1).Value)
                Next
                Return l
            End Function

            ''' <summary>Fills the text fields with the values in the order of <see cref="GetTextFields"/>.</summary>
            Public Sub PopulateTextFields(values As String())
                Dim names = GetTextFields()
                For i = 0 To Math.Min(names.Count, If(values Is Nothing, 0, values.Length)) - 1
                    _fieldValues(names(i)) = values(i)
                Next
                RenderTemplate()
            End Sub

            ''' <summary>
            ''' Sets one text field (a fixed-width field "NAME,xxx" is found by its NAME). The
            ''' document is drawn again from its template, so text typed in meanwhile is lost.
            ''' </summary>
            Public Sub SetTextField(name As String, value As String)
                For Each f In GetTextFields()
                    If f = name OrElse f.Split(","c)(0) = name Then _fieldValues(f) = value
                Next
                RenderTemplate()
            End Sub

            Private Sub RenderTemplate()
                If _template Is Nothing Then Return
                Dim body = FieldPattern.Replace(_template, Function(m)
                                                               Dim v As String = Nothing
                                                               _fieldValues.TryGetValue(m.Groups(1).Value, v)
                                                               Return If(If(v, "").StartsWith("{\rtf"), v, RtfEscape(v))
                                                           End Function)
                LoadContent(Title, "", body)
            End Sub

            ''' <summary>Plain text as RTF text: backslashes and braces escaped, line breaks as \par, other than ASCII as \u.</summary>
            Public Shared Function RtfEscape(value As String) As String
                Dim sb As New Text.StringBuilder
                For Each ch In If(value, "").Replace(vbCrLf, vbLf)
                    Select Case ch
                        Case "\"c, "{"c, "}"c
                            sb.Append("\"c).Append(ch)
                        Case ControlChars.Lf
                            sb.Append("\par ")
                        Case Else
                            If AscW(ch) < 128 Then sb.Append(ch) Else sb.Append("\u").Append(CShort(AscW(ch) - If(AscW(ch) > 32767, 65536, 0))).Append("?")
                    End Select
                Next
                Return sb.ToString()
            End Function

#End Region

            ''' <summary>Turns the page to landscape A4: the window widens and prints across.</summary>
            Public Sub SetToA4L()
                SetPage(True)
            End Sub

            Private Sub SetPage(landscape As Boolean)
                _landscape = landscape
                ' An A4 page at 96 dpi is about 794 x 1123 pixels.
                Size = New Size(CInt(If(landscape, 1160, 840) * _scale), CInt(760 * _scale))
            End Sub

            Private Sub SaveToFile(sender As Object, e As EventArgs)
                Using dlg As New SaveFileDialog With {.DefaultExt = "rtf", .Filter = "RTF dokumentum|*.rtf", .FileName = Title & ".rtf"}
                    If dlg.ShowDialog(Me) = DialogResult.OK Then File.WriteAllText(dlg.FileName, _box.Rtf)
                End Using
            End Sub

            ''' <summary>Prints the document's text in the text box's font, via the print preview.</summary>
            ''' <summary>Prints the document (through the print preview).</summary>
            Public Sub PrintDocument()
                PrintDoc(Me, EventArgs.Empty)
            End Sub

            Private Sub PrintDoc(sender As Object, e As EventArgs)
                Using pd As New PrintDocument, dlg As New PrintPreviewDialog
                    pd.DocumentName = Title
                    pd.DefaultPageSettings.Landscape = _landscape
                    AddHandler pd.BeginPrint, Sub() _printLines = New Queue(Of String)(_box.Text.Split(ControlChars.Lf))
                    AddHandler pd.PrintPage, AddressOf PrintPage
                    dlg.Document = pd
                    dlg.ShowDialog(Me)
                End Using
            End Sub

            Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
                Dim y As Single = e.MarginBounds.Top
                Dim h = _box.Font.GetHeight(e.Graphics)
                While _printLines.Count > 0 AndAlso y + h <= e.MarginBounds.Bottom
                    e.Graphics.DrawString(_printLines.Dequeue(), _box.Font, Brushes.Black, e.MarginBounds.Left, y)
                    y += h
                End While
                e.HasMorePages = _printLines.Count > 0
            End Sub

        End Class

    End Module

End Namespace
