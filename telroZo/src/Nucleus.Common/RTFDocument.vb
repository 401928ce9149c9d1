Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer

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
        ''' in a text box, with a print button, a save button that asks the
        ''' program's callback to store the document ("SaveReportToDB"), and a menu to save the text
        ''' as an RTF file, as a copy ("SaveReportCopyToDB") or as a PDF in the patient's archive
        ''' ("SaveReport", Source = the PDF file).
        ''' <para>
        ''' Templates are RTF. A text field is written &lt;#NAME&gt; (&lt;#NAME,xxx&gt; for a fixed
        ''' width). Two ignorable RTF groups may stand in a template: {\*\nedpanel NAME} gives the
        ''' document the data panel NAME (Resources 'nedPanel', version 1; a Control of it with
        ''' Required="1" must be filled before saving; an input of it gives the text field of its
        ''' name its value) and {\*\nedstructured} marks a document that
        ''' is sent to EESZT as structured data instead of as a PDF. Merge templates
        ''' (<see cref="ShowMergeDocument"/>) hold &lt;#TABLE.FIELD&gt; fields and repeating blocks.
        ''' Tables of a template are addressed by number (<see cref="AddCellText"/>): table n is the
        ''' n-th run of rows (\trowd … \row) that follow each other.
        ''' </para>
        ''' </summary>
        Public Class RTFDocument
            Inherits Form

            ''' <summary>Text styles of inserted text (they combine: Bold Or Underline).</summary>
            <Flags>
            Public Enum FontStyle
                Default_Style = 0
                Regular = 0
                Normal = 0
                Bold = 1
                Italic = 2
                Underline = 4
                ''' <summary>A heading: bold, 4 points above the document's font.</summary>
                Heading3 = 8
                ''' <summary>A lower heading: bold, 2 points above the document's font.</summary>
                Heading4 = 16
            End Enum

            ''' <summary>
            ''' How far the text is protected: None and Edit leave it editable; FillInOK and
            ''' ProtectForContent fix the text while its fields still take values (SetTextField,
            ''' the popups of ContextPopup); Read, NoChanges, Full and Locked make it read-only.
            ''' </summary>
            Public Enum Protection
                None
                Edit
                FillInOK
                ProtectForContent
                Read
                NoChanges
                Full
                Locked
            End Enum

            Private ReadOnly _callBack As EventHandler
            Private ReadOnly _scale As Single
            Private ReadOnly _menu As New MenuStrip
            Private ReadOnly _tools As New ToolStrip
            Private ReadOnly _save As New ToolStripButton("Mentés")
            Private ReadOnly _eeszt As New ToolStripLabel With {.Visible = False, .Alignment = ToolStripItemAlignment.Right}
            Private ReadOnly _insertMenu As New ToolStripMenuItem("Beszúrás") With {.Visible = False}
            Private ReadOnly _logoBox As New PictureBox With {.Dock = DockStyle.Top, .Visible = False, .SizeMode = PictureBoxSizeMode.Zoom}
            Private _box As RichTextBox
            Private _landscape As Boolean
            Private _paper As String = "A4"
            Private _printLines As Queue(Of String)
            Private _panel As nedFormPanel
            Private _structured As Boolean
            Private _protection As Protection = Protection.None
            Private _sablonCaption As String
            Private _rendering As Boolean
            Private _boxEdited As Boolean
            Private _rendered As String
            Private _withTitle As Boolean = True
            Private _redrawLocked As Boolean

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
            ''' <summary>True when the window's editor could be built (the document can be loaded).</summary>
            Public ReadOnly Property Loaded As Boolean
            ''' <summary>The image file that <see cref="ShowLogo"/> shows and prints.</summary>
            Public Property LogoFile As String = ""
            ''' <summary>The eKatalógus (EESZT) ID of the visit the document belongs to.</summary>
            Public Property EKatID As String = ""
            ''' <summary>The text changed since it was loaded or last sent as structured data.</summary>
            Public ReadOnly Property HasChanged As Boolean

            ''' <summary>
            ''' A new empty window; scale is the screen's DPI scale, callBack receives the window's
            ''' requests (save, F1, menu items, context popups). The default-font switch
            ''' is taken for the window's default; the print-preview one is not used (the print button prints).
            ''' </summary>
            Public Sub New(scale As Single, printPreview As Boolean, useDefaultFont As Boolean, callBack As EventHandler)
                _callBack = callBack
                _scale = If(scale > 0, scale, 1.0F)
                Text = "Dokumentum"
                StartPosition = FormStartPosition.CenterScreen
                Try
                    _box = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .BackColor = Color.White, .Name = "RTB"}
                    If useDefaultFont AndAlso NucleusApplication.NucleusApp.GUI.RTFDocDefaultFont IsNot Nothing Then _box.Font = NucleusApplication.NucleusApp.GUI.RTFDocDefaultFont
                    ' Mono gives a box filled before it has its window the box's own font throughout once the window is
                    ' made, and its layout then fails ("Item has already been added"): the window is made before the text.
                    Dim window = _box.Handle
                Catch ex As Exception
                    NucleusApplication.NucleusApp.AddLogEntry(2, "A dokumentum szerkesztője nem hozható létre: " & ex.Message)
                    Return
                End Try
                Dim fileMenu As New ToolStripMenuItem("Fájl")
                fileMenu.DropDownItems.Add("Mentés fájlba...", Nothing, AddressOf SaveToFile)
                fileMenu.DropDownItems.Add("Mentés másolatként", Nothing, Sub() _callBack?.Invoke(Me, New oEventArgs("SaveReportCopyToDB", Me, DocName)))
                fileMenu.DropDownItems.Add("Mentés PDF-ként az archívumba", Nothing, Sub() SavePdfToArchive("SaveReport"))
                fileMenu.DropDownItems.Add("Mentés PDF-ként új példányként", Nothing, Sub() SavePdfToArchive("SaveReportCopy"))
                fileMenu.DropDownItems.Add("Nyomtatás...", Nothing, AddressOf PrintDoc)
                AddHandler fileMenu.DropDownOpening, Sub() TakePanelInputs()
                _menu.Items.Add(fileMenu)
                _menu.Items.Add(_insertMenu)
                _tools.Items.Add(New ToolStripButton("Nyomtatás", Nothing, AddressOf PrintDoc))
                AddHandler _save.Click, Sub()
                                            TakePanelInputs()
                                            _callBack?.Invoke(Me, New oEventArgs("SaveReportToDB", Me, DocName))
                                        End Sub
                _tools.Items.Add(_save)
                _tools.Items.Add(_eeszt)
                AddHandler _box.TextChanged, Sub()
                                                 _HasChanged = True
                                                 If Not _rendering Then
                                                     _boxEdited = True
                                                     TakeTypedField()
                                                 End If
                                             End Sub
                AddHandler _box.KeyDown, AddressOf Box_KeyDown
                AddHandler _box.MouseUp, AddressOf Box_MouseUp
                Controls.Add(_box)
                Controls.Add(_logoBox)
                Controls.Add(_tools)
                Controls.Add(_menu)
                MainMenuStrip = _menu
                SetPage(False)
                _Loaded = True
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
                Edit(Sub()
                         _box.Clear()
                         _box.SelectionFont = New Font(_box.Font.FontFamily, 12.0F, Drawing.FontStyle.Bold)
                         _box.AppendText(Me.Title & vbLf)
                         _box.SelectionFont = _box.Font
                         AppendPart(paramline)
                         AppendPart(content)
                         _box.Select(0, 0)
                     End Sub)
            End Sub

            Private Sub AppendPart(part As String)
                If String.IsNullOrEmpty(part) Then Return
                _box.Select(_box.TextLength, 0)
                If part.TrimStart().StartsWith("{\rtf") Then
                    _box.SelectedRtf = ForDisplay(part)
                Else
                    _box.SelectedText = part & vbLf
                End If
            End Sub

            ''' <summary>
            ''' Mono's text box knows no RTF tables and runs the cells together: there the cells
            ''' are set apart by tabs and the rows end in paragraph marks (a row's last cell takes none).
            ''' </summary>
            Private Shared Function ForDisplay(rtf As String) As String
                If Type.GetType("Mono.Runtime") Is Nothing Then Return rtf
                ' Letters written into the RTF as they are (as Windows takes them, in the document's code
                ' page) are lost by Mono's reader: they go in as \uN.
                rtf = Regex.Replace(rtf, "[^\x00-\x7F]", Function(m) "\u" & (AscW(m.Value(0)) - If(AscW(m.Value(0)) > 32767, 65536, 0)) & "?")
                ' Its layout also fails on \uN escapes in bold text, so letters of the document's
                ' Central European code page go in as \'xx.
                If rtf.Contains("\ansicpg1250") Then
                    Dim cp = System.Text.Encoding.GetEncoding(1250, System.Text.EncoderFallback.ExceptionFallback, System.Text.DecoderFallback.ExceptionFallback)
                    rtf = Regex.Replace(rtf, "\\u(\d+)\?", Function(m)
                                                                Try
                                                                    Return $"\'{cp.GetBytes(ChrW(CInt(m.Groups(1).Value)))(0):x2}"
                                                                Catch ex As System.Text.EncoderFallbackException
                                                                    Return m.Value
                                                                End Try
                                                            End Function)
                End If
                ' It draws no picture (a letter I stands in its place) and stops on one that begins a line
                ' of an inserted part: pictures are left out of the shown text.
                rtf = Regex.Replace(rtf, "\{\\pict[^{}]*\}", "")
                rtf = Regex.Replace(rtf, "(\\cell(?![a-z])\s?)?\\row(?![a-z])\s?", "\par ")
                Return Regex.Replace(rtf, "\\cell(?![a-z])\s?", "\tab ")
            End Function

            ''' <summary>Runs a change of the text box's content even while it is read-only.</summary>
            Private Sub Edit(change As Action)
                Dim ro = _box.ReadOnly
                _box.ReadOnly = False
                Try
                    change()
                Finally
                    _box.ReadOnly = ro
                    _box.BackColor = Color.White
                End Try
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

            ''' <summary>
            ''' The document as RTF: as the template made it while nobody typed into it (so its
            ''' tables stay whole), otherwise as the window shows it.
            ''' </summary>
            Public ReadOnly Property Rtf As String
                Get
                    If Not _withTitle AndAlso Not _boxEdited AndAlso _rendered IsNot Nothing Then Return _rendered
                    Return Global.telroZo.Common.nedForms.Controls.nedFormattedTextBox.RtfOf(_box)
                End Get
            End Property

#Region "Data panel, structured documents"

            ''' <summary>The name of the document's data panel ({\*\nedpanel NAME} of its template); "" for none.</summary>
            Public Function GetPanelName() As String
                Return If(_panel?.Name, "")
            End Function

            ''' <summary>The document's data panel (shown above the text); Nothing when the template names none.</summary>
            Public Function GetReportPanel() As nedFormPanel
                Return _panel
            End Function

            ''' <summary>True when every control of the data panel marked Required="1" (or "true") has a value.</summary>
            Public Function CheckPanel() As Boolean
                If _panel Is Nothing OrElse _panel.Descriptor Is Nothing Then Return True
                For Each c In _panel.Descriptor.Definition.Elements("Control")
                    Dim req = If(c.Attribute("Required")?.Value, "").ToLowerInvariant()
                    If (req = "1" OrElse req = "true") AndAlso String.IsNullOrWhiteSpace(_panel.GetControlValue(If(c.Attribute("Name")?.Value, ""))) Then Return False
                Next
                Return True
            End Function

            ''' <summary>The document is sent to EESZT as structured data ({\*\nedstructured} in its template).</summary>
            Public ReadOnly Property IsStructured As Boolean
                Get
                    Return _structured
                End Get
            End Property

            ''' <summary>The structured data of the document were made: it counts as unchanged until edited again.</summary>
            Public Sub StructuredDocCreated()
                _HasChanged = False
            End Sub

            Private Shared ReadOnly PanelMarker As New Regex("\{\\\*\\nedpanel\s+([^{}\s]+)\s*\}")
            Private Shared ReadOnly StructMarker As New Regex("\{\\\*\\nedstructured\s*\}")

            ''' <summary>Reads the markers of the template and builds its data panel.</summary>
            Private Sub ReadTemplateMarkers()
                _structured = StructMarker.IsMatch(_template)
                Dim m = PanelMarker.Match(_template)
                If Not m.Success OrElse _panel IsNot Nothing Then Return
                Dim app = NucleusApplication.NucleusApp
                If app.DBConn Is Nothing Then Return
                Dim name = m.Groups(1).Value
                _panel = New nedFormPanel With {.Name = name, .PanelXMLName = name, .Dock = DockStyle.Top}
                If Not app.ResMgr.GetPanel(name, 1, _panel.Descriptor) Then
                    Dim xml = app.DBConn.DBClient.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType='nedPanel' AND ResourceName=@Name AND Version=1", "@Name", name)
                    _panel.Descriptor = app.ResMgr.AddPanel(name, 1, If(xml Is Nothing OrElse IsDBNull(xml), "", CStr(xml)), app.GUI.Colors)
                End If
                _panel.Initialize(_callBack)
                ' A text field named after an input of the panel takes the input's value when the input is left with another value.
                For Each f In GetTextFields()
                    Dim c = _panel.GetControl(f.Split(","c)(0))
                    If TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox Then AddHandler c.Validated, Sub() TakePanelInputs()
                Next
                Controls.Add(_panel)
                Controls.SetChildIndex(_panel, 0)
                Controls.SetChildIndex(_box, 0)
            End Sub

            ''' <summary>
            ''' The text fields named after an input of the data panel take the input's value where it differs
            ''' (on leaving an input, and before a save or print: the toolbar's buttons and the menu take no focus, so the input is not left).
            ''' </summary>
            Private Sub TakePanelInputs()
                For Each f In GetTextFields()
                    Dim c = _panel?.GetControl(f.Split(","c)(0))
                    If (TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox) AndAlso GetTextField(c.Name) <> c.Text Then SetTextField(c.Name, c.Text)
                Next
            End Sub

#End Region

            ''' <summary>The text can (False) or cannot (True) be edited.</summary>
            Public Sub SetReadonly(value As Boolean)
                _box.ReadOnly = value
                _box.BackColor = Color.White
            End Sub

            ''' <summary>Protects the text as <paramref name="level"/> says (see <see cref="Protection"/>).</summary>
            Public Sub SetProtection(level As Protection)
                _protection = level
                SetReadonly(level <> Protection.None AndAlso level <> Protection.Edit)
            End Sub

            ''' <summary>Shows a stored document as it was saved (its RTF already holds the title).</summary>
            Public Sub LoadRtf(title As String, content As String)
                Me.Title = If(title, "")
                Text = Me.Title
                _template = Nothing
                Edit(Sub()
                         _box.Clear()
                         AppendPart(content)
                         _box.Select(0, 0)
                     End Sub)
                _HasChanged = False
            End Sub

#Region "Text fields"

            ' A text field of a template is written <#NAME> (or <#NAME,xxx> for a fixed width):
            ' the marker is three characters longer than the entry, which is the width the
            ' program pads a fixed-width value to. A value that is itself RTF goes in as it is.
            Private Shared ReadOnly FieldPattern As New Regex("<#([^<>#]+)>")
            Private _template As String
            Private ReadOnly _fieldValues As New Dictionary(Of String, String)
            Private ReadOnly _fieldSpans As New List(Of Tuple(Of String, Integer, Integer))

            ''' <summary>
            ''' Shows a template: its RTF (<paramref name="rtf"/>) under the title, its text fields
            ''' empty until <see cref="PopulateTextFields"/> or <see cref="SetTextField"/> fills them.
            ''' </summary>
            Public Sub LoadTemplate(title As String, rtf As String)
                Me.Title = If(title, "")
                _withTitle = True
                SetTemplate(rtf)
            End Sub

            ''' <summary>
            ''' Shows the RTF template read from <paramref name="template"/> (without a title
            ''' line); the text stays editable when <paramref name="editable"/> is set.
            ''' </summary>
            Public Sub LoadTemplate(template As StreamReader, editable As Boolean)
                Dim rtf As String
                Using template
                    rtf = template.ReadToEnd()
                End Using
                _withTitle = False
                SetTemplate(rtf)
                SetReadonly(Not editable)
            End Sub

            ''' <summary>
            ''' Shows the RTF template read from <paramref name="template"/> (without a title
            ''' line); whether the text can be edited stays as it was.
            ''' </summary>
            Public Sub LoadTemplate(template As StreamReader)
                LoadTemplate(template, Not _box.ReadOnly)
            End Sub

            Private Sub SetTemplate(rtf As String)
                _template = If(rtf, "")
                _fieldValues.Clear()
                _cellStyles.Clear()
                ReadTemplateMarkers()
                RenderTemplate()
            End Sub

            ''' <summary>The text fields of the template in order of appearance (each once).</summary>
            Public Function GetTextFields() As List(Of String)
                Dim l As New List(Of String)
                If _template Is Nothing Then Return l
                For Each m As Match In FieldPattern.Matches(_template)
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
            ''' Fills the text fields as <see cref="PopulateTextFields(String())"/> does, then gives
            ''' the fields that stayed empty the <paramref name="extra"/> values in order.
            ''' </summary>
            Public Sub PopulateTextFields(values As String(), extra As String())
                Dim names = GetTextFields()
                For i = 0 To Math.Min(names.Count, If(values Is Nothing, 0, values.Length)) - 1
                    _fieldValues(names(i)) = values(i)
                Next
                Dim k = 0
                For Each n In names
                    If extra Is Nothing OrElse k >= extra.Length Then Exit For
                    If String.IsNullOrEmpty(GetTextField(n)) Then
                        _fieldValues(n) = extra(k)
                        k += 1
                    End If
                Next
                RenderTemplate()
            End Sub

            ''' <summary>
            ''' Sets one text field (a fixed-width field "NAME,xxx" is found by its NAME). Until the
            ''' text is edited the document is drawn again from its template; after that the new value
            ''' (text or RTF) replaces the old one where it stands, and the rest of the text stays.
            ''' </summary>
            Public Sub SetTextField(name As String, value As String)
                For Each f In GetTextFields()
                    If f = name OrElse f.Split(","c)(0) = name Then _fieldValues(f) = value
                Next
                If Not _boxEdited Then
                    RenderTemplate()
                    Return
                End If
                Dim delta = 0
                _rendering = True
                Edit(Sub()
                         For i = 0 To _fieldSpans.Count - 1
                             Dim s = _fieldSpans(i), len = _box.Text.Length
                             If s.Item1 = name OrElse s.Item1.Split(","c)(0) = name Then
                                 _box.Select(s.Item2 + delta, s.Item3)
                                 If If(value, "").StartsWith("{\rtf") Then _box.SelectedRtf = ForDisplay(value) Else _box.SelectedText = If(value, "").Replace(vbCrLf, vbLf)
                             End If
                             _fieldSpans(i) = Tuple.Create(s.Item1, s.Item2 + delta, s.Item3 + _box.Text.Length - len)
                             delta += _box.Text.Length - len
                         Next
                     End Sub)
                _rendering = False
                _shownText = _box.Text
            End Sub

            ''' <summary>The value of a text field ("NAME" or "NAME,xxx"); "" when it has none.</summary>
            Public Function GetTextField(name As String) As String
                For Each kv In _fieldValues
                    If kv.Key = name OrElse kv.Key.Split(","c)(0) = name Then Return If(kv.Value, "")
                Next
                Return ""
            End Function

            ''' <summary>The text field the caret stands in (or at, when it is empty); "" when none.</summary>
            Public ReadOnly Property SelectedFieldName As String
                Get
                    Dim p = _box.SelectionStart
                    For Each s In _fieldSpans
                        If p >= s.Item2 AndAlso p <= s.Item2 + s.Item3 Then Return s.Item1.Split(","c)(0)
                    Next
                    Return ""
                End Get
            End Property

            ''' <summary>
            ''' Puts the caret at the end of the line above the text field's value (a referral's body
            ''' stands on the empty line above its date); where the field is not shown, it stays.
            ''' </summary>
            Public Sub SelectLineAbove(name As String)
                For Each s In _fieldSpans
                    If s.Item1.Split(","c)(0) = name Then
                        _box.Select(Math.Max(s.Item2 - 1, 0), 0)
                        Return
                    End If
                Next
            End Sub

            Private Shared ReadOnly SpanMark As New Regex("<#(\d+)>")

            Private Sub RenderTemplate()
                If _template Is Nothing OrElse _redrawLocked Then Return
                ' Shown, the n-th field's value stands between the marks <#n> and <#>, which tell where it stands and go again.
                Dim names As New List(Of String)
                Dim fill = Function(marked As Boolean) FieldPattern.Replace(_template, Function(m)
                                                                                          Dim v As String = Nothing
                                                                                          _fieldValues.TryGetValue(m.Groups(1).Value, v)
                                                                                          If marked Then names.Add(m.Groups(1).Value)
                                                                                          Return If(marked, $"<#{names.Count - 1}>", "") & If(If(v, "").StartsWith("{\rtf"), RtfBody(v), RtfEscape(v)) & If(marked, "<#>", "")
                                                                                      End Function)
                Dim body = fill(False)
                _rendering = True
                Try
                    If _withTitle Then
                        LoadContent(Title, "", fill(True))
                    Else
                        Edit(Sub()
                                 _box.Clear()
                                 AppendPart(fill(True))
                                 _box.Select(0, 0)
                             End Sub)
                    End If
                    ' Where each field's value stands in the shown text (in template order).
                    _fieldSpans.Clear()
                    Edit(Sub()
                             Dim m = SpanMark.Match(_box.Text)
                             While m.Success
                                 Dim e = _box.Text.IndexOf("<#>", m.Index, StringComparison.Ordinal)
                                 If e < 0 Then Exit While
                                 _box.Select(e, 3)
                                 _box.SelectedText = ""
                                 _box.Select(m.Index, m.Length)
                                 _box.SelectedText = ""
                                 _fieldSpans.Add(Tuple.Create(names(CInt(m.Groups(1).Value)), m.Index, e - m.Index - m.Length))
                                 m = SpanMark.Match(_box.Text, m.Index)
                             End While
                             _box.Select(0, 0)
                         End Sub)
                Finally
                    _rendering = False
                End Try
                _rendered = body
                _boxEdited = False
                _shownText = _box.Text
            End Sub

            Private _shownText As String = ""

            ''' <summary>
            ''' Text typed where a field's value stands (a fixed-width field's blank) becomes the
            ''' field's value, without its leading and trailing spaces; the fields after it move with
            ''' the text (an empty field's place takes no text: it moves after it). A change running over a
            ''' field's edge leaves that field where it can't be found.
            ''' </summary>
            Private Sub TakeTypedField()
                Dim was = _shownText, now = _box.Text
                _shownText = now
                Dim pre = 0, suf = 0
                While pre < was.Length AndAlso pre < now.Length AndAlso was(pre) = now(pre)
                    pre += 1
                End While
                While suf < was.Length - pre AndAlso suf < now.Length - pre AndAlso was(was.Length - 1 - suf) = now(now.Length - 1 - suf)
                    suf += 1
                End While
                Dim wasEnd = was.Length - suf, delta = now.Length - was.Length, taken = False
                For i = _fieldSpans.Count - 1 To 0 Step -1
                    Dim s = _fieldSpans(i), e = s.Item2 + s.Item3
                    If Not taken AndAlso s.Item3 > 0 AndAlso s.Item2 <= pre AndAlso wasEnd <= e Then
                        _fieldSpans(i) = Tuple.Create(s.Item1, s.Item2, s.Item3 + delta)
                        _fieldValues(s.Item1) = now.Substring(s.Item2, s.Item3 + delta).Trim()
                        taken = True
                    ElseIf s.Item2 >= wasEnd Then
                        _fieldSpans(i) = Tuple.Create(s.Item1, s.Item2 + delta, s.Item3)
                    ElseIf e > pre Then
                        _fieldSpans.RemoveAt(i)
                    End If
                Next
            End Sub

            ''' <summary>Plain text as RTF text: backslashes and braces escaped, line breaks as \par, other than ASCII as \u.</summary>
            Public Shared Function RtfEscape(value As String) As String
                Dim sb As New StringBuilder
                For Each ch In If(value, "").Replace(vbCrLf, vbLf)
                    Select Case ch
                        Case "\"c, "{"c, "}"c
                            sb.Append("\"c).Append(ch)
                        Case ControlChars.Lf
                            sb.Append("\par ")
                        Case ControlChars.Tab
                            sb.Append("\tab ")
                        Case Else
                            If AscW(ch) < 128 Then sb.Append(ch) Else sb.Append("\u").Append(CShort(AscW(ch) - If(AscW(ch) > 32767, 65536, 0))).Append("?")
                    End Select
                Next
                Return sb.ToString()
            End Function

            ''' <summary>
            ''' The body of a whole RTF document, to be put into another: without its outer braces,
            ''' \rtf1 and its font, colour and style tables, info and ignorable groups.
            ''' </summary>
            Public Shared Function RtfBody(rtf As String) As String
                Dim s = rtf.IndexOf("{\rtf", StringComparison.Ordinal), e = rtf.LastIndexOf("}"c)
                If s < 0 OrElse e <= s Then Return rtf
                Dim inner = rtf.Substring(s + 1, e - s - 1)
                Dim sb As New StringBuilder, i = 0
                While i < inner.Length
                    If inner(i) = "{"c AndAlso Regex.IsMatch(inner.Substring(i, Math.Min(14, inner.Length - i)), "^\{\\(\*|fonttbl|colortbl|stylesheet|info)") Then
                        Dim depth = 0
                        Do
                            If inner(i) = "\"c Then
                                i += 1
                            ElseIf inner(i) = "{"c Then
                                depth += 1
                            ElseIf inner(i) = "}"c Then
                                depth -= 1
                            End If
                            i += 1
                        Loop While depth > 0 AndAlso i < inner.Length
                    Else
                        sb.Append(inner(i))
                        i += 1
                    End If
                End While
                Return "{" & Regex.Replace(sb.ToString(), "^\\rtf1\s?", "") & "}"
            End Function

#End Region

#Region "Control words and templates of the list"

            ''' <summary>The &lt;#NAME&gt; markers still in the shown text (inserted templates), each once.</summary>
            Public Function GetControlWords() As List(Of String)
                Dim l As New List(Of String)
                For Each m As Match In FieldPattern.Matches(_box.Text)
                    If Not l.Contains(m.Groups(1).Value) Then l.Add(m.Groups(1).Value)
                Next
                Return l
            End Function

            ''' <summary>Replaces every &lt;#NAME&gt; marker of <paramref name="words"/> in the text by its value (same order).</summary>
            Public Sub ReplaceControlWords(words As List(Of String), values As Object)
                Dim vals = TryCast(values, IList)
                If words Is Nothing OrElse vals Is Nothing Then Return
                ' The caret (the inserted template's end) is kept where it stands in the changed text.
                Dim caret = _box.SelectionStart
                Edit(Sub()
                         For i = 0 To Math.Min(words.Count, vals.Count) - 1
                             Dim marker = "<#" & words(i) & ">", v = If(vals(i)?.ToString(), "").Replace(vbCrLf, vbLf)
                             Dim p = _box.Text.IndexOf(marker, StringComparison.Ordinal)
                             While p >= 0
                                 Dim len = _box.Text.Length
                                 _box.Select(p, marker.Length)
                                 If v.StartsWith("{\rtf") Then _box.SelectedRtf = ForDisplay(v) Else _box.SelectedText = v
                                 If p < caret Then caret += _box.Text.Length - len
                                 p = _box.Text.IndexOf(marker, p + marker.Length + _box.Text.Length - len, StringComparison.Ordinal)
                             End While
                         Next
                         _box.Select(caret, 0)
                     End Sub)
            End Sub

            ''' <summary>
            ''' Inserts a template of a list at the caret: its content (RTF or text), or its name
            ''' when it has none.
            ''' </summary>
            Public Sub LoadSablon(name As String, content As String)
                InsertText(If(String.IsNullOrEmpty(content), name, content), FontStyle.Regular, False)
            End Sub

            ''' <summary>
            ''' Adds a menu of templates (the items' names; the menu is called "Sablonok" or as
            ''' <see cref="DisableEditMenuItems"/> set). A chosen template is inserted at the caret
            ''' (<see cref="LoadSablon"/>, its content from the template lists RTFSablonokB,
            ''' RTFSablonokI, LaborSablonE), then <paramref name="handler"/> is called with the document.
            ''' </summary>
            Public Sub AddSablonokMenu(items As List(Of String), Optional handler As EventHandler = Nothing)
                Dim m As New ToolStripMenuItem(If(_sablonCaption, "Sablonok"))
                _sablonCaption = Nothing
                For Each it In If(items, New List(Of String))
                    m.DropDownItems.Add(it, Nothing, Sub()
                                                         LoadSablon(it, SablonContent(it))
                                                         handler?.Invoke(Me, EventArgs.Empty)
                                                     End Sub)
                Next
                _menu.Items.Add(m)
            End Sub

            Private Shared Function SablonContent(code As String) As String
                Dim app = NucleusApplication.NucleusApp
                If app.DBConn Is Nothing Then Return Nothing
                For Each t In {"Lists", app.SzotarTable}.Distinct()
                    Dim v = app.DBConn.DBClient.RunParametricScalar($"SELECT Value FROM {t} WHERE Name IN ('RTFSablonokB','RTFSablonokI','LaborSablonE') AND Code=@Code", "@Code", If(code, ""))
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CStr(v)
                Next
                Return Nothing
            End Function

            ' The insert menu: patient data (1x), the exam sheet (GYT, 2x), lists (3x). A chosen item
            ' asks the program for its text ("RtfDocMenuItemClick", Source = the item's code).
            Private Shared ReadOnly InsertGroups As String()() = {
                New String() {"11|Kórelőzmény", "12|Gondozások", "13|Krónikus betegségek", "14|Allergiák", "15|Alapstátusz"},
                New String() {"GYT|Beutaló gyorskitöltés", "21|Panaszok", "22|Vizsgálatok", "23|Orvosi vélemény", "24|Aktuális diagnózisok", "25|Gyógyszerlista", "26|Egész vizsgálati lap"},
                New String() {"31|Összes gyógyszer", "32|Segédeszközök"}}

            ''' <summary>
            ''' Sets up the insert menu: the patient's data (history, care, chronic diseases,
            ''' allergies, status), the exam sheet's parts and the drug and aid lists.
            ''' </summary>
            Public Sub ConfigureMenuItems(patientData As Boolean, examSheet As Boolean, lists As Boolean)
                _insertMenu.DropDownItems.Clear()
                Dim groupOn = {patientData, examSheet, lists}
                For g = 0 To 2
                    If Not groupOn(g) Then Continue For
                    If _insertMenu.DropDownItems.Count > 0 Then _insertMenu.DropDownItems.Add(New ToolStripSeparator)
                    For Each it In InsertGroups(g)
                        Dim code = it.Split("|"c)(0)
                        _insertMenu.DropDownItems.Add(it.Split("|"c)(1), Nothing, Sub() _callBack?.Invoke(Me, New oEventArgs("RtfDocMenuItemClick", Me, code)))
                    Next
                Next
                _insertMenu.Visible = _insertMenu.DropDownItems.Count > 0
            End Sub

            ''' <summary>Removes the insert menu; the next templates menu gets the caption <paramref name="sablonCaption"/>.</summary>
            Public Sub DisableEditMenuItems(sablonCaption As String)
                ConfigureMenuItems(False, False, False)
                _sablonCaption = sablonCaption
            End Sub

            ''' <summary>The choices of the field at the caret: the values of the list named after the field.</summary>
            Public Function GetSablonContextMenuItems() As List(Of String)
                Dim f = SelectedFieldName
                If f = "" Then Return New List(Of String)
                Return Sablonok.GetValues(f)
            End Function

            ''' <summary>
            ''' Shows the items at the caret; a chosen one is inserted there. With
            ''' <paramref name="multiSelect"/> the items are ticked instead and the first item (e.g.
            ''' "Kiválasztások mentése") inserts the ticked ones, separated by commas; "--" is a
            ''' separator.
            ''' </summary>
            Public Sub ShowContextMenu(items As List(Of String), multiSelect As Boolean)
                If items Is Nothing OrElse items.Count = 0 Then Return
                Dim menu As New ContextMenuStrip
                Dim commit As ToolStripItem = Nothing
                For Each it In items
                    If it = "--" Then
                        menu.Items.Add(New ToolStripSeparator)
                    ElseIf Not multiSelect Then
                        menu.Items.Add(it, Nothing, Sub() InsertText(it, FontStyle.Regular, False))
                    ElseIf commit Is Nothing Then
                        commit = menu.Items.Add(it, Nothing, Sub()
                                                                 Dim chosen = menu.Items.OfType(Of ToolStripMenuItem)().Where(Function(x) x.Checked).Select(Function(x) x.Text)
                                                                 If chosen.Any() Then InsertText(String.Join(", ", chosen), FontStyle.Regular, False)
                                                             End Sub)
                    Else
                        menu.Items.Add(New ToolStripMenuItem(it) With {.CheckOnClick = True})
                    End If
                Next
                ' Ticking an item keeps the menu open.
                AddHandler menu.Closing, Sub(s, e) e.Cancel = multiSelect AndAlso e.CloseReason = ToolStripDropDownCloseReason.ItemClicked AndAlso
                                                            menu.Items.OfType(Of ToolStripMenuItem)().Any(Function(x) x.Selected AndAlso x IsNot commit)
                AddHandler menu.Closed, Sub() BeginInvoke(New Action(AddressOf menu.Dispose))
                menu.Show(_box, CaretPoint())
            End Sub

            Private _popup As ToolStripDropDown

            ''' <summary>
            ''' Shows a control (a list, a search box) in a popup at the caret, closing the popup shown
            ''' before; it closes on leaving it when autoClose is set, and when the control is disposed.
            ''' </summary>
            Public Sub ShowPopup(content As Control, autoClose As Boolean)
                If content Is Nothing Then Return
                If _popup IsNot Nothing AndAlso Not _popup.IsDisposed Then _popup.Close()
                Dim dd As New ToolStripDropDown With {.AutoClose = autoClose, .Padding = Padding.Empty}
                dd.Items.Add(New ToolStripControlHost(content) With {.AutoSize = False, .Size = content.Size, .Margin = Padding.Empty, .Padding = Padding.Empty})
                AddHandler content.Disposed, Sub() dd.Close()
                _popup = dd
                dd.Show(_box, CaretPoint())
                content.Focus()
            End Sub

            Private Function CaretPoint() As Point
                Dim p = _box.GetPositionFromCharIndex(_box.SelectionStart)
                Return New Point(p.X, p.Y + _box.Font.Height)
            End Function

            Private Sub Box_KeyDown(sender As Object, e As KeyEventArgs)
                If e.KeyCode = Keys.F1 Then
                    e.Handled = True
                    _callBack?.Invoke(Me, New oEventArgs("F1Pressed", Me, DocName))
                End If
            End Sub

            ' A right click on a text field asks the program for its popup (ContextPopup, as MD reads
            ' it) and for its menu (MenuRequest, as GP reads it), Refer = the field.
            Private Sub Box_MouseUp(sender As Object, e As MouseEventArgs)
                If e.Button <> MouseButtons.Right Then Return
                _box.Select(_box.GetCharIndexFromPosition(e.Location), 0)
                Dim f = SelectedFieldName
                If f = "" Then Return
                _callBack?.Invoke(Me, New nedEventArgs(EventTypes.ContextPopup, RecordID, Me) With {.Refer = f})
                _callBack?.Invoke(Me, New nedEventArgs(EventTypes.MenuRequest, RecordID, Me) With {.Refer = f})
            End Sub

#End Region

#Region "Inserting text"

            ''' <summary>
            ''' Inserts text (plain or a whole RTF document) in the style, at the end of the document
            ''' when <paramref name="atEnd"/> is set, else at the caret.
            ''' </summary>
            Public Sub AddText(text As String, style As FontStyle, atEnd As Boolean)
                InsertAt(If(atEnd, _box.TextLength, -1), text, StyleFont(style), False)
            End Sub

            ''' <summary>Adds plain text at the end of the document in the font given by name and size.</summary>
            Public Sub AddText(text As String, fontName As String, size As Single)
                InsertAt(_box.TextLength, text, New Font(fontName, size), False)
            End Sub

            ''' <summary>Inserts text (plain or a whole RTF document) at the caret, with a line break after it when lineEnd is set.</summary>
            Public Sub InsertText(text As String, Optional style As FontStyle = FontStyle.Default_Style, Optional lineEnd As Boolean = False)
                InsertAt(-1, text, StyleFont(style), lineEnd)
            End Sub

            ''' <summary>The document's font in the style; a heading is bold and larger.</summary>
            Private Function StyleFont(style As FontStyle) As Font
                Dim grow = If(style.HasFlag(FontStyle.Heading3), 4.0F, If(style.HasFlag(FontStyle.Heading4), 2.0F, 0F))
                Dim ds = CType(style And (FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline), Drawing.FontStyle) Or If(grow > 0, Drawing.FontStyle.Bold, Drawing.FontStyle.Regular)
                Return New Font(_box.Font.FontFamily, _box.Font.Size + grow, ds)
            End Function

            Private Sub InsertAt(pos As Integer, text As String, font As Font, lineEnd As Boolean)
                If text Is Nothing Then Return
                Edit(Sub()
                         If pos >= 0 Then _box.Select(pos, 0)
                         ' A paragraph mark that RTF put last in Mono's text box stays in its line, and what is
                         ' inserted after it would be stored on that line: the mark goes in again as a line break.
                         Dim p = _box.SelectionStart
                         If _box.SelectionLength = 0 AndAlso p > 0 AndAlso _box.Text(p - 1) = ControlChars.Lf Then
                             _box.Select(p - 1, 1)
                             _box.SelectedText = vbLf
                         End If
                         If text.TrimStart().StartsWith("{\rtf") Then
                             _box.SelectedRtf = ForDisplay(text)
                         Else
                             _box.SelectionFont = font
                             _box.SelectedText = text.Replace(vbCrLf, vbLf)
                         End If
                         If lineEnd Then _box.SelectedText = vbLf
                     End Sub)
            End Sub

#End Region

#Region "Table cells"

            Private ReadOnly _cellStyles As New Dictionary(Of String, FontStyle)

            ''' <summary>
            ''' Writes text into a cell of the template (table, row and column from 1; see the
            ''' class for how tables are counted): plain text in the cell's style
            ''' (<see cref="FormatCellText"/>), or a whole RTF document when isRtf. With replace the
            ''' cell's former text goes (its formatting stays), else the text is appended.
            ''' </summary>
            Public Sub AddCellText(table As Integer, row As Integer, column As Integer, text As String, Optional isRtf As Boolean = False, Optional replace As Boolean = True)
                Dim style As FontStyle = FontStyle.Regular
                _cellStyles.TryGetValue($"{table}|{row}|{column}", style)
                Dim part = If(isRtf, RtfBody(If(text, "")), "{" & StyleWords(style) & " " & RtfEscape(text) & "}")
                ChangeCell(table, row, column, Function(seg) If(replace, StripText(seg), seg) & part)
            End Sub

            ''' <summary>Sets the style of a cell: its present text and the text written into it later.</summary>
            Public Sub FormatCellText(table As Integer, row As Integer, column As Integer, style As FontStyle)
                _cellStyles($"{table}|{row}|{column}") = style
                ChangeCell(table, row, column, Function(seg) "{" & StyleWords(style) & " " & seg & "}")
            End Sub

            ''' <summary>Puts a picture (PNG) at the end of a cell, marked by a bookmark of the given name.</summary>
            Public Sub AddCellImage(table As Integer, row As Integer, column As Integer, image As Image, name As String)
                If image Is Nothing Then Return
                Dim png As Byte()
                Using ms As New MemoryStream
                    image.Save(ms, Imaging.ImageFormat.Png)
                    png = ms.ToArray()
                End Using
                Dim pict = $"{{\*\bkmkstart {name}}}{{\pict\pngblip\picw{image.Width}\pich{image.Height}\picwgoal{image.Width * 15}\pichgoal{image.Height * 15} {BitConverter.ToString(png).Replace("-", "")}}}{{\*\bkmkend {name}}}"
                ChangeCell(table, row, column, Function(seg) seg & pict)
            End Sub

            Private Shared Function StyleWords(style As FontStyle) As String
                Return If(style.HasFlag(FontStyle.Bold), "\b", "") & If(style.HasFlag(FontStyle.Italic), "\i", "") & If(style.HasFlag(FontStyle.Underline), "\ul", "")
            End Function

            Private Sub ChangeCell(table As Integer, row As Integer, column As Integer, change As Func(Of String, String))
                If _template Is Nothing Then Return
                Dim start As Integer
                Dim pos = FindCell(_template, table, row, column, start)
                If pos < 0 Then Return
                _template = _template.Substring(0, start) & change(_template.Substring(start, pos - start)) & _template.Substring(pos)
                RenderTemplate()
            End Sub

            ''' <summary>
            ''' The position of the \cell word that ends the cell (table, row, column from 1) of the
            ''' RTF, its content starting at <paramref name="start"/>; -1 when there is no such cell.
            ''' A row definition repeated before \row (as Word writes it) doesn't count as a row.
            ''' </summary>
            Public Shared Function FindCell(rtf As String, table As Integer, row As Integer, column As Integer, ByRef start As Integer) As Integer
                Dim t = 0, r = 0, c = 0, afterRow = False, rowOpen = False, cellStart = -1, i = 0
                While i < rtf.Length
                    Dim ch = rtf(i)
                    If ch = "\"c Then
                        Dim j = i + 1
                        While j < rtf.Length AndAlso Char.IsLetter(rtf(j))
                            j += 1
                        End While
                        Dim word = rtf.Substring(i + 1, j - i - 1)
                        If word = "" Then
                            ' A control symbol (\\, \{, \'hh …) is text.
                            afterRow = False
                            i += 2
                            Continue While
                        End If
                        If j < rtf.Length AndAlso rtf(j) = "-"c Then j += 1
                        While j < rtf.Length AndAlso Char.IsDigit(rtf(j))
                            j += 1
                        End While
                        If j < rtf.Length AndAlso rtf(j) = " "c Then j += 1
                        Select Case word
                            Case "trowd"
                                If Not rowOpen Then
                                    If Not afterRow Then t += 1 : r = 0
                                    r += 1 : c = 0 : rowOpen = True : afterRow = False : cellStart = -1
                                End If
                            Case "cellx"
                                If c = 0 Then cellStart = j
                            Case "cell"
                                c += 1
                                If t = table AndAlso r = row AndAlso c = column Then
                                    start = If(cellStart < 0, i, cellStart)
                                    Return i
                                End If
                                cellStart = j
                            Case "row"
                                rowOpen = False : afterRow = True
                            Case "par", "sect", "page"
                                If Not rowOpen Then afterRow = False
                        End Select
                        i = j
                    Else
                        If ch <> "{"c AndAlso ch <> "}"c AndAlso Not Char.IsWhiteSpace(ch) AndAlso Not rowOpen Then afterRow = False
                        i += 1
                    End If
                End While
                Return -1
            End Function

            ''' <summary>The RTF without its text (letters, \'hh, \u, \par, \line, \tab); groups and formatting stay.</summary>
            Private Shared Function StripText(seg As String) As String
                Dim sb As New StringBuilder, i = 0
                While i < seg.Length
                    Dim ch = seg(i)
                    If ch = "\"c AndAlso i + 1 < seg.Length Then
                        Dim m = Regex.Match(seg.Substring(i), "^\\([a-z]+)(-?\d+)? ?")
                        If Not m.Success Then
                            ' \'hh is a character; \{ \} \\ and the like are text too.
                            i += If(seg(i + 1) = "'"c, 4, 2)
                            Continue While
                        End If
                        Select Case m.Groups(1).Value
                            Case "par", "line", "tab"
                            Case "u"
                                ' The fallback character after \uN goes with it.
                                i += If(i + m.Length < seg.Length AndAlso seg(i + m.Length) <> "\"c AndAlso seg(i + m.Length) <> "{"c AndAlso seg(i + m.Length) <> "}"c, 1, 0)
                            Case Else
                                sb.Append(m.Value)
                        End Select
                        i += m.Length
                    ElseIf ch = "{"c OrElse ch = "}"c OrElse ch = ControlChars.Cr OrElse ch = ControlChars.Lf Then
                        sb.Append(ch)
                        i += 1
                    Else
                        i += 1
                    End If
                End While
                Return sb.ToString()
            End Function

#End Region

#Region "Merge documents"

            Private Shared ReadOnly BlockPattern As New Regex("<#BEGIN (\w+)>(?:\\par\s?)?(.*?)<#END \1>(?:\\par\s?)?", RegexOptions.Singleline)
            Private Shared ReadOnly MergePattern As New Regex("<#(\w+)\.(\w+)>")

            ''' <summary>
            ''' Merges a template with data. The template is RTF in which &lt;#TABLE.FIELD&gt; stands
            ''' for the column FIELD of the DataSet's table TABLE, and the text between
            ''' &lt;#BEGIN TABLE&gt; and &lt;#END TABLE&gt; (each best in a paragraph of its own; a
            ''' \par right after a marker goes with it) is repeated for every row of TABLE with that
            ''' row's values (e.g. around the rows of an RTF table). Outside such a block a field takes
            ''' the table's first row; a missing table, column or row gives "". The markers must be
            ''' written as plain text (no formatting inside them).
            ''' </summary>
            Public Shared Function MergeTemplate(rtf As String, data As DataSet) As String
                Dim value = Function(row As DataRow, col As String) If(row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse IsDBNull(row(col)), "", RtfEscape(row(col).ToString()))
                Dim merged = BlockPattern.Replace(If(rtf, ""), Function(b)
                                                                   Dim tbl = data?.Tables(b.Groups(1).Value)
                                                                   If tbl Is Nothing Then Return ""
                                                                   Dim sb As New StringBuilder
                                                                   For Each row As DataRow In tbl.Rows
                                                                       sb.Append(MergePattern.Replace(b.Groups(2).Value, Function(f) If(String.Equals(f.Groups(1).Value, tbl.TableName, StringComparison.OrdinalIgnoreCase), value(row, f.Groups(2).Value), f.Value)))
                                                                   Next
                                                                   Return sb.ToString()
                                                               End Function)
                Return MergePattern.Replace(merged, Function(f)
                                                        Dim tbl = data?.Tables(f.Groups(1).Value)
                                                        Return If(tbl Is Nothing OrElse tbl.Rows.Count = 0, "", value(tbl.Rows(0), f.Groups(2).Value))
                                                    End Function)
            End Function

            ''' <summary>
            ''' The program's embedded template whose resource name is <paramref name="name"/> or ends in "." and it, from
            ''' the entry assembly or (under a test host, the entry being the host) the loaded one that embeds it;
            ''' Nothing when none does.
            ''' </summary>
            Friend Shared Function EmbeddedTemplate(name As String) As StreamReader
                For Each asm In {Assembly.GetEntryAssembly()}.Concat(AppDomain.CurrentDomain.GetAssemblies()).Where(Function(a) a IsNot Nothing AndAlso Not a.IsDynamic)
                    Dim res = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase) OrElse n.EndsWith("." & name, StringComparison.OrdinalIgnoreCase))
                    If res IsNot Nothing Then Return New StreamReader(asm.GetManifestResourceStream(res))
                Next
                Return Nothing
            End Function

            ''' <summary>
            ''' Merges the template with the data (<see cref="MergeTemplate"/>), protects it and shows
            ''' the window. Without a reader the template is the program's embedded resource whose
            ''' name ends in <paramref name="name"/>. The title is the template's name when none is given.
            ''' </summary>
            Public Sub ShowMergeDocument(name As String, template As StreamReader, title As String, data As DataSet, protect As Protection)
                If template Is Nothing Then
                    template = EmbeddedTemplate(name)
                    If template Is Nothing Then
                        NucleusApplication.ShowError("Dokumentum", $"A(z) {name} sablon nem található!", Nothing)
                        Return
                    End If
                End If
                Dim rtf As String
                Using template
                    rtf = template.ReadToEnd()
                End Using
                If String.IsNullOrEmpty(DocName) Then DocName = name
                Me.Title = If(title, Path.GetFileNameWithoutExtension(If(name, "")))
                Text = Me.Title
                _withTitle = False
                SetTemplate(MergeTemplate(rtf, data))
                SetProtection(protect)
                Show()
            End Sub

#End Region

#Region "Drawing, logo, EESZT state"

            ''' <summary>Stops drawing the template's changes (with a wait cursor when asked) until <see cref="ReleaseRedraw"/>.</summary>
            Public Sub LockRedraw(waitCursor As Boolean)
                _redrawLocked = True
                If waitCursor Then Cursor = Cursors.WaitCursor
            End Sub

            ''' <summary>Draws the document again with the changes made while drawing was locked.</summary>
            Public Sub ReleaseRedraw()
                _redrawLocked = False
                Cursor = Cursors.Default
                RenderTemplate()
            End Sub

            ''' <summary>Shows the logo (<see cref="LogoFile"/>) above the text; it is printed at the top of the first page.</summary>
            Public Sub ShowLogo()
                If String.IsNullOrEmpty(LogoFile) OrElse Not File.Exists(LogoFile) Then Return
                Using img = Image.FromFile(LogoFile)
                    _logoBox.Image = New Bitmap(img)
                End Using
                _logoBox.Height = Math.Min(_logoBox.Image.Height, CInt(80 * _scale))
                _logoBox.Visible = True
            End Sub

            ''' <summary>Shows the document's EESZT state on the toolbar: sent or not sent yet.</summary>
            Public Sub EnableEESZT(sent As Boolean)
                _eeszt.Text = If(sent, "EESZT: beküldve", "EESZT: nincs beküldve")
                _eeszt.ForeColor = If(sent, Color.DarkGreen, Color.Black)
                _eeszt.Visible = True
            End Sub

            ''' <summary>Shows the result of sending the document to EESZT.</summary>
            Public Sub SetEESZTRes(failed As Boolean)
                _eeszt.Text = If(failed, "EESZT: hibás beküldés", "EESZT: beküldve")
                _eeszt.ForeColor = If(failed, Color.Red, Color.DarkGreen)
                _eeszt.Visible = True
            End Sub

            ''' <summary>The EESZT ID of the document as a referral (its last successful "BS" send); "" when not sent.</summary>
            Public ReadOnly Property EID As String
                Get
                    Dim db = NucleusApplication.NucleusApp.DBConn
                    If db Is Nothing OrElse RecordID <= 0 Then Return ""
                    Dim v = db.DBClient.RunParametricScalar("SELECT TOP(1) EID FROM EESZTTasks WHERE TaskType='BS' AND RefID=@ID AND Status=1 ORDER BY ID DESC", "@ID", RecordID)
                    Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
                End Get
            End Property

#End Region

#Region "Document properties, PDF"

            ''' <summary>
            ''' Asks for the document's type (from <paramref name="types"/>) and title, offering the
            ''' present ones or the defaults; on cancel the empty ones take the defaults.
            ''' </summary>
            Public Sub SetDocProperties(types As List(Of String), defaultType As String, defaultTitle As String)
                If DocumentType = "" Then DocumentType = If(defaultType, "")
                If DocumentTitle = "" Then DocumentTitle = If(defaultTitle, "")
                Using dlg As New Form With {.Text = "Dokumentum adatai", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                            .ClientSize = New Size(360, 110), .MinimizeBox = False, .MaximizeBox = False}
                    Dim cb As New ComboBox With {.Location = New Point(90, 10), .Width = 260, .Text = DocumentType}
                    If types IsNot Nothing Then cb.Items.AddRange(types.ToArray())
                    Dim tb As New TextBox With {.Location = New Point(90, 40), .Width = 260, .Text = DocumentTitle}
                    Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(194, 75)}
                    Dim cancel As New Button With {.Text = "Mégsem", .DialogResult = DialogResult.Cancel, .Location = New Point(275, 75)}
                    dlg.Controls.AddRange({New Label With {.Text = "Típus:", .Location = New Point(8, 13), .AutoSize = True}, cb,
                                           New Label With {.Text = "Megnevezés:", .Location = New Point(8, 43), .AutoSize = True}, tb, ok, cancel})
                    dlg.AcceptButton = ok
                    dlg.CancelButton = cancel
                    If dlg.ShowDialog(Me) = DialogResult.OK Then
                        If cb.Text.Trim() <> "" Then DocumentType = cb.Text.Trim()
                        If tb.Text.Trim() <> "" Then DocumentTitle = tb.Text.Trim()
                    End If
                End Using
            End Sub

            Private Sub SavePdfToArchive(message As String)
                Dim file = CreatePDF(False)
                If file <> "" Then _callBack?.Invoke(Me, New oEventArgs(message, Me, file))
            End Sub

            ''' <summary>The PDF made of the document opens with the patient's personal password (<see cref="DataModel.Person.CreatePersPwd"/>).</summary>
            Public Property SetPersPwd As Boolean

            ''' <summary>The PDF locked with the patient's personal password when <see cref="SetPersPwd"/> is set (as it is without a password).</summary>
            Private Function Protect(pdf As Byte()) As Byte()
                Dim pwd = If(SetPersPwd, DataModel.Person.CreatePersPwd(RootID, 0), Nothing)
                If String.IsNullOrEmpty(pwd) Then Return pdf
                Using src As New MemoryStream(pdf), dst As New MemoryStream
                    Using doc = PdfSharp.Pdf.IO.PdfReader.Open(src, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Modify)
                        doc.SecuritySettings.UserPassword = pwd
                        doc.Save(dst)
                    End Using
                    Return dst.ToArray()
                End Using
            End Function

            ''' <summary>
            ''' Writes the document's text as a PDF (A4 or A5) into the temporary folder and returns
            ''' its path ("" on failure). With <paramref name="archive"/> the PDF goes into the
            ''' patient's archive instead (a stored document's own file, else a new document) and the
            ''' program is told (its front-end's event, Id = that document) so that it can send it to EESZT.
            ''' </summary>
            Public Function CreatePDF(archive As Boolean) As String
                Dim safe = String.Join("_", If(DocumentTitle = "", Title, DocumentTitle).Split(Path.GetInvalidFileNameChars()))
                Dim file = Path.Combine(Path.GetTempPath(), $"{If(safe = "", "dokumentum", safe)}_{Now:yyyyMMddHHmmss}.pdf")
                Try
                    IO.File.WriteAllBytes(file, Protect(BuildPdf()))
                Catch ex As Exception
                    NucleusApplication.NucleusApp.AddLogEntry(2, "A PDF nem készíthető el: " & ex.Message)
                    Return ""
                End Try
                If Not archive Then Return file
                Dim id = NucleusApplication.NucleusApp.AddFileToArchive(RootID, ParentID, file, If(DocumentType = "", "Egyéb dokumentum", DocumentType), If(DocumentTitle = "", Title, DocumentTitle), Today.ToString("yyyy.MM.dd"), 0, RecordID)
                IO.File.Delete(file)
                If id <= 0 Then Return ""
                _callBack?.Invoke(Me, New nedEventArgs(ArchivedEvent(), id, Me))
                Return id.ToString()
            End Function

            ''' <summary>The event each front-end reads an archived document under: GP SaveRTFDocument, on-call PrintQuery, MD CompleteDocument, CO onEESZTSend.</summary>
            Private Shared Function ArchivedEvent() As EventTypes
                Select Case NucleusApplication.NucleusApp.FrontEnd
                    Case NucleusApplication.FE.MD : Return EventTypes.CompleteDocument
                    Case NucleusApplication.FE.CO : Return EventTypes.onEESZTSend
                    Case NucleusApplication.FE.UGY : Return EventTypes.PrintQuery
                    Case Else : Return EventTypes.SaveRTFDocument
                End Select
            End Function

            Private Function BuildPdf() As Byte()
                Dim b As New PdfDocumentBuilder
                ' A TrueType font with the Hungarian letters: Arial on Windows, DejaVu Sans here.
                Dim ttf = {Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Fonts), "arial.ttf"),
                           Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "fonts", "truetype", "dejavu", "DejaVuSans.ttf")}.FirstOrDefault(AddressOf IO.File.Exists)
                Dim font = If(ttf IsNot Nothing, b.AddTrueTypeFont(IO.File.ReadAllBytes(ttf)), b.AddStandard14Font(Standard14Font.Helvetica))
                Dim size = If(_paper = "A5", PageSize.A5, PageSize.A4)
                Const fontSize = 10.0, lineH = 13.0, margin = 50.0
                Dim page As PdfPageBuilder = Nothing
                Dim y = 0.0, pages = 0
                Dim maxChars = If(_paper = "A5", 60, 90) * If(_landscape, 3, 2) \ 2
                For Each para In _box.Text.Replace(vbTab, "    ").Split(ControlChars.Lf)
                    For Each line In Wrap(para, Function(l) l.Length <= maxChars)
                        If page Is Nothing OrElse y < margin Then
                            page = b.AddPage(size, Not _landscape)
                            pages += 1
                            y = page.PageSize.Height - margin
                            If _logoBox.Image IsNot Nothing AndAlso pages = 1 Then
                                Using ms As New MemoryStream
                                    _logoBox.Image.Save(ms, Imaging.ImageFormat.Png)
                                    Dim h = Math.Min(60.0, _logoBox.Image.Height), w = h * _logoBox.Image.Width / _logoBox.Image.Height
                                    page.AddPng(ms.ToArray(), New PdfRectangle(page.PageSize.Width - margin - w, y - h, page.PageSize.Width - margin, y))
                                    y -= h + lineH
                                End Using
                            End If
                        End If
                        page.AddText(line, fontSize, New PdfPoint(margin, y), font)
                        y -= lineH
                    Next
                Next
                If page Is Nothing Then b.AddPage(size, Not _landscape)
                Return b.Build()
            End Function

            ''' <summary>Breaks a line after its last word that fits; a word longer than a line breaks where it stops fitting.</summary>
            Friend Shared Iterator Function Wrap(text As String, fits As Func(Of String, Boolean)) As IEnumerable(Of String)
                Dim rest = text.TrimEnd()
                Do
                    If fits(rest) Then
                        Yield rest
                        Exit Do
                    End If
                    Dim width = Math.Max(1, Enumerable.Range(1, rest.Length).TakeWhile(Function(n) fits(rest.Substring(0, n))).Count())
                    Dim cut = rest.LastIndexOf(" "c, width)
                    If cut <= 0 Then cut = width
                    Yield rest.Substring(0, cut)
                    rest = rest.Substring(cut).TrimStart()
                Loop
            End Function

#End Region

#Region "Page and printing"

            ''' <summary>Turns the page to landscape A4: the window widens and prints across.</summary>
            Public Sub SetToA4L()
                _paper = "A4"
                SetPage(True)
            End Sub

            ''' <summary>Turns the page to portrait A4.</summary>
            Public Sub SetToA4()
                _paper = "A4"
                SetPage(False)
            End Sub

            ''' <summary>Turns the page to portrait A5: the window narrows and prints on A5.</summary>
            Public Sub SetToA5()
                _paper = "A5"
                SetPage(False)
            End Sub

            Private Sub SetPage(landscape As Boolean)
                _landscape = landscape
                ' An A4 page at 96 dpi is about 794 x 1123 pixels, an A5 page 559 x 794.
                Size = New Size(CInt(If(landscape, 1160, If(_paper = "A5", 620, 840)) * _scale), CInt(760 * _scale))
            End Sub

            Private Sub SaveToFile(sender As Object, e As EventArgs)
                Using dlg As New SaveFileDialog With {.DefaultExt = "rtf", .Filter = "RTF dokumentum|*.rtf", .FileName = Title & ".rtf"}
                    If dlg.ShowDialog(Me) = DialogResult.OK Then File.WriteAllText(dlg.FileName, Rtf)
                End Using
            End Sub

            ''' <summary>Prints the document on the default printer.</summary>
            Public Sub PrintDocument()
                PrintDoc(Me, EventArgs.Empty)
            End Sub

            Private Sub PrintDoc(sender As Object, e As EventArgs)
                TakePanelInputs()
                Using pd As New PrintDocument
                    pd.DocumentName = Title
                    pd.DefaultPageSettings.Landscape = _landscape
                    ' Sizes in hundredths of an inch.
                    pd.DefaultPageSettings.PaperSize = If(_paper = "A5", New PaperSize("A5", 583, 827), New PaperSize("A4", 827, 1169))
                    AddHandler pd.BeginPrint, Sub()
                                                  _printLines = New Queue(Of String)(_box.Text.Split(ControlChars.Lf))
                                                  _printPage = 0
                                              End Sub
                    AddHandler pd.PrintPage, AddressOf PrintPage
                    pd.Print()
                End Using
            End Sub

            Private _printPage As Integer

            Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
                ' The margins are in hundredths of an inch (0.72 pt); Mono draws and measures a printed page in points whatever its unit,
                ' so the page is drawn in points and a line's height is measured as drawn (Font.GetHeight follows the unit, Mono's drawing doesn't).
                e.Graphics.PageUnit = GraphicsUnit.Point
                Dim m As New RectangleF(e.MarginBounds.X * 0.72F, e.MarginBounds.Y * 0.72F, e.MarginBounds.Width * 0.72F, e.MarginBounds.Height * 0.72F)
                Dim y As Single = m.Top
                _printPage += 1
                If _printPage = 1 AndAlso _logoBox.Image IsNot Nothing Then
                    Dim img = _logoBox.Image, h = Math.Min(80, img.Height), w = CInt(h * img.Width / img.Height)
                    e.Graphics.DrawImage(img, m.Right - w, m.Top, w, h)
                    y += h + 8
                End If
                If _printPage = 1 Then
                    ' A line wider than the page (a table's row) breaks where its measured width would pass the right margin.
                    _printLines = New Queue(Of String)(_printLines.SelectMany(Function(l) Wrap(l.Replace(vbTab, "    "), Function(p) e.Graphics.MeasureString(p, _box.Font).Width <= m.Width)))
                End If
                Dim lh = e.Graphics.MeasureString("Ág", _box.Font).Height
                While _printLines.Count > 0 AndAlso y + lh <= m.Bottom
                    e.Graphics.DrawString(_printLines.Dequeue(), _box.Font, Brushes.Black, m.Left, y)
                    y += lh
                End While
                e.HasMorePages = _printLines.Count > 0
            End Sub

#End Region

        End Class

    End Module

End Namespace
