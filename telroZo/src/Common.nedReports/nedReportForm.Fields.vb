Imports System.Text.RegularExpressions
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus

Namespace telroZo.Common.nedReports

    ''' <summary>
    ''' The report's panel and its form fields. The template may name a panel definition that
    ''' stands above the elements (&lt;nedReport Panel="name" PanelVersion="1" …&gt;); an element of
    ''' Type "RichText" is a formatted text page. A form field is written in a page's text as
    ''' [#KEY] or [#KEY,width] (KEY as CollectFormData knows it), or as the settings' template
    ''' editor puts it in, &lt;#KEY&gt;; filling it replaces the whole field by its value, a field
    ''' with a width padded or cut to the field's length.
    ''' </summary>
    Partial Public Class nedReportForm

        Private Shared ReadOnly FieldPattern As New Regex("\[#([^\]\r\n]+)\]|<#([^<>#\r\n]+)>")
        Private Shared ReadOnly MisreadLetter As New Regex("[\x10-\x1F][0-9A-F]")
        Private _panel As nedFormPanel
        Private ReadOnly _pages As New List(Of RichTextBox)
        Private _fields As List(Of String)
        Private _saveButton As ToolStripItem

        ''' <summary>The report's panel (Nothing when the template names none).</summary>
        Public Function GetReportPanel() As nedFormPanel
            Return _panel
        End Function

        ''' <summary>The name of the report's panel definition; "" when it has none.</summary>
        Public Function GetPanelName() As String
            Return If(_panel?.PanelXMLName, "")
        End Function

        ''' <summary>True when the report's panel has every mandatory value (or there is no panel).</summary>
        Public Function CheckPanel() As Boolean
            Return _panel Is Nothing OrElse _panel.Validate()
        End Function

        ''' <summary>Fills the report's panel from a record's XML.</summary>
        Public Sub PopulatePanel(xml As String)
            _panel?.PopulatePanel(xml)
        End Sub

        ''' <summary>
        ''' Builds the panel the template names (attributes Panel and PanelVersion) above the
        ''' elements; its events go to the program's callback.
        ''' </summary>
        Private Sub AddReportPanel(template As XElement)
            Dim name = template.Attribute("Panel")?.Value
            If String.IsNullOrEmpty(name) Then Return
            Dim version = If(CType(template.Attribute("PanelVersion"), Integer?), 1)
            Dim app = NucleusApplication.NucleusApp
            _panel = New nedFormPanel With {.Name = name, .PanelXMLName = name, .PanelXMLVersion = version}
            If Not app.ResMgr.GetPanel(name, version, _panel.Descriptor) Then
                Dim xml = app.DBConn?.DBClient.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType='nedPanel' AND ResourceName=@N AND Version=@V", "@N", name, "@V", version)
                _panel.Descriptor = app.ResMgr.AddPanel(name, version, If(xml Is Nothing OrElse IsDBNull(xml), "", CStr(xml)), app.GUI.Colors)
            End If
            _panel.Initialize(app.ExtCallBackHandler)
            _layout.Controls.Add(_panel)
            _layout.SetColumnSpan(_panel, 2)
        End Sub

        ''' <summary>
        ''' The fields ([#KEY] or &lt;#KEY&gt; → "KEY") of a text, in their order; fields "Form.…" are left out:
        ''' the program fills them from its own dialog, page by page (<see cref="PopulateFormFields(Integer, List(Of String), String())"/>).
        ''' </summary>
        Public Shared Function GetFormFields(text As String) As List(Of String)
            Return FieldPattern.Matches(If(text, "")).Cast(Of Match)().Select(Function(m) m.Groups(1).Value & m.Groups(2).Value).Where(Function(k) Not k.StartsWith("Form.")).ToList()
        End Function

        ''' <summary>
        ''' The fields of the report: those set by <see cref="UpdateFormFields"/>, else those of all
        ''' its text pages.
        ''' </summary>
        Public Function GetFormFields() As List(Of String)
            If _fields IsNot Nothing Then Return _fields
            Return _pages.SelectMany(Function(p) GetFormFields(p.Text)).ToList()
        End Function

        ''' <summary>From now on the report's fields are those of the text (a template put into the report).</summary>
        Public Sub UpdateFormFields(text As String)
            _fields = GetFormFields(text)
        End Sub

        ''' <summary>
        ''' Replaces, in the text box, the first occurrence of each field by the value at the
        ''' same index; the formatting around it stays. A missing value leaves the field.
        ''' </summary>
        Public Shared Sub ProcessFormFields(rtb As RichTextBox, fields As List(Of String), values As String())
            If rtb Is Nothing OrElse fields Is Nothing OrElse values Is Nothing Then Return
            ' The caret (an inserted template's end) is kept where it stands in the changed text.
            Dim caret = rtb.SelectionStart
            For i = 0 To Math.Min(fields.Count, values.Length) - 1
                If values(i) Is Nothing Then Continue For
                Dim field = "[#" & fields(i) & "]"
                Dim pos = rtb.Text.IndexOf(field, StringComparison.Ordinal)
                If pos < 0 Then
                    field = "<#" & fields(i) & ">"
                    pos = rtb.Text.IndexOf(field, StringComparison.Ordinal)
                End If
                If pos < 0 Then Continue For
                Dim value = values(i), isRtf = value.StartsWith("{\rtf")
                If fields(i).Contains(",") AndAlso Not isRtf Then value = value.PadRight(field.Length).Substring(0, field.Length)
                Dim len = rtb.Text.Length
                rtb.Select(pos, field.Length)
                If isRtf Then rtb.SelectedRtf = value Else rtb.SelectedText = value
                If pos < caret Then caret += rtb.Text.Length - len
            Next
            rtb.Select(caret, 0)
        End Sub

        ''' <summary>Fills the report's fields (<see cref="GetFormFields()"/>) with the values, on every text page.</summary>
        Public Sub PopulateFormFields(values As String())
            Dim fields = GetFormFields()
            For Each p In _pages
                Dim own = GetFormFields(p.Text)
                ' Each page takes the values of its own fields, matched by name in the report's list.
                Dim vals = own.Select(Function(f) If(fields.IndexOf(f) >= 0 AndAlso fields.IndexOf(f) < values.Length, values(fields.IndexOf(f)), Nothing)).ToArray()
                ProcessFormFields(p, own, vals)
            Next
            Changed = True
        End Sub

        ''' <summary>Fills the fields of one text page (0 = the first) with the values.</summary>
        Public Sub PopulateFormFields(page As Integer, fields As List(Of String), values As String())
            If page < 0 OrElse page >= _pages.Count Then Return
            ' A page given another's RTF (RichTextBox.Rtf): Mono writes a letter of U+0100 to U+01FF as \' and three hex digits
            ' (ő as \'151, see nedFormattedTextBox.RtfOf) and reads a control character and the last digit back: the pair is the letter.
            For Each m In MisreadLetter.Matches(_pages(page).Text).Cast(Of Match)().Reverse()
                _pages(page).Select(m.Index, 2)
                _pages(page).SelectedText = ChrW(AscW(m.Value(0)) * 16 + Convert.ToInt32(m.Value.Substring(1), 16))
            Next
            ProcessFormFields(_pages(page), fields, values)
            Changed = True
        End Sub

        ''' <summary>Adds an empty text page at the end of the report and returns it (a RichTextBox).</summary>
        Public Function AddNewEmptyPage() As Control
            Dim page As New nedRichTextBoxCtlr With {.Name = "Page" & (_pages.Count + 1), .Dock = DockStyle.Fill, .Height = 300}
            AddHandler page.TextChanged, Sub() If Not _loading Then Changed = True
            AddHandler page.KeyDown, AddressOf PageKeyDown
            _pages.Add(page)
            _layout.Controls.Add(page)
            _layout.SetColumnSpan(page, 2)
            Return page
        End Function

        ''' <summary>Hides (or shows again) the report's save button.</summary>
        Public Sub HideSaveButton(hide As Boolean)
            If _saveButton IsNot Nothing Then _saveButton.Visible = Not hide
        End Sub

        ''' <summary>Scrolls the report so that the element is in view and gives it the focus.</summary>
        Public Sub ScrollToElement(name As String)
            Dim c = GetReportElement(name)
            If c Is Nothing Then Return
            _layout.ScrollControlIntoView(c)
            c.Focus()
        End Sub

        ''' <summary>
        ''' Sets where and how the stored document is listed: the card it belongs to (Nothing keeps
        ''' <see cref="ParentID"/>), its type and its description (Nothing keeps each).
        ''' </summary>
        Public Sub SetDocProperties(parentID As Object, documentType As String, documentTitle As String)
            If parentID IsNot Nothing AndAlso Not IsDBNull(parentID) Then Me.ParentID = Convert.ToInt64(parentID)
            If documentType IsNot Nothing Then Me.DocumentType = documentType
            If documentTitle IsNot Nothing Then Me.DocumentTitle = documentTitle
        End Sub

    End Class

End Namespace
