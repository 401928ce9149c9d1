Imports System.Drawing.Printing
Imports telroZo.Common
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

Namespace telroZo.Common.nedReports

    ''' <summary>
    ''' A report window (a certificate, a referral, an opinion …) built from a report template: a
    ''' column of labelled elements whose values are stored as one record element
    ''' (&lt;Record NAME="value" … /&gt;, see <see cref="CreateXML"/>).
    ''' The template is the XML of the Resources row (ResourceType 'nedReport'):
    ''' &lt;nedReport Title="…"&gt;&lt;Element Name="…" Type="TextBox|MultiLine|RichText|ComboBox|CheckBox|Button"
    ''' Label="…" Items="a|b|c" Value="…" /&gt;…&lt;/nedReport&gt;; Type TextBox is the default.
    ''' The window raises its events through the program's callback
    ''' (<see cref="NucleusApplication.ExtCallBackHandler"/>): "SaveReport" from the save button
    ''' (and on closing a changed report when <see cref="AutoSave"/> is on), "ReportOptionChanged"
    ''' when a choice list changes, "ReportButtonClicked" from a button and "ReportOptionClicked" from a
    ''' questionnaire's option (Type Option, marked "X" by a click) and "F2Pressed" from F2 in a text page (the
    ''' program's insert list), each with the element's name as Source and the element as Target.
    ''' </summary>
    Partial Public Class nedReportForm
        Inherits Form

        Private ReadOnly _elements As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _labels As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2, .Padding = New Padding(8)}
        Private _loading As Boolean
        Private _printLines As Queue(Of String)
        Private _printWrapped As Boolean

        ''' <summary>The report's template name (Resources ResourceName).</summary>
        Public Property ReportName As String = ""
        ''' <summary>The template's version.</summary>
        Public Property ReportVersion As Integer
        ''' <summary>The patient (root record).</summary>
        Public Property RootID As Long
        ''' <summary>The owner record (the exam sheet), 0 for none.</summary>
        Public Property ParentID As Long
        ''' <summary>The exam sheet a copy of the report would belong to (-1 or 0: none).</summary>
        Public Property NewParentID As Long
        ''' <summary>The stored document (Dokumentumok ID); 0 while not stored.</summary>
        Public Property RecordID As Long
        ''' <summary>The report's title (the window caption).</summary>
        Public Property Title As String = ""
        ''' <summary>The document type the report is listed under ("" until set).</summary>
        Public Property DocumentType As String = ""
        ''' <summary>The description the report is listed under ("" until set).</summary>
        Public Property DocumentTitle As String = ""
        ''' <summary>A changed report is saved when its window closes.</summary>
        Public Property AutoSave As Boolean
        ''' <summary>An element changed since the report was loaded or saved.</summary>
        Public Property Changed As Boolean
        ''' <summary>The window's kind for the form manager.</summary>
        Public ReadOnly Property FormType As FormManager.FormTypes = FormManager.FormTypes.Report

        ''' <summary>
        ''' A report window of the template <paramref name="template"/> (the Resources XML) under
        ''' the title. The elements start with the template's Value attributes.
        ''' </summary>
        Public Sub New(reportName As String, reportVersion As Integer, template As String, title As String)
            Me.ReportName = If(reportName, "")
            Me.ReportVersion = reportVersion
            Dim root = XElement.Parse(template)
            Me.Title = If(String.IsNullOrEmpty(title), If(root.Attribute("Title")?.Value, Me.ReportName), title)
            Text = Me.Title
            StartPosition = FormStartPosition.CenterScreen
            Dim scale = NucleusApplication.NucleusApp.GUI.DPIScale
            Size = New Size(CInt(640 * scale), CInt(700 * scale))
            _layout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            _layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            _loading = True
            AddReportPanel(root)
            For Each el In root.Elements("Element")
                AddElement(el)
            Next
            _loading = False
            Dim tools As New ToolStrip
            _saveButton = tools.Items.Add("Mentés", Nothing, Sub() Raise("SaveReport", Me.ReportName, Me))
            tools.Items.Add(New ToolStripButton("Nyomtatás", Nothing, AddressOf PrintReport))
            Controls.Add(_layout)
            Controls.Add(tools)
        End Sub

        Private Sub AddElement(el As XElement)
            Dim name = el.Attribute("Name")?.Value
            If String.IsNullOrEmpty(name) Then Return
            Dim ctl As Control
            Select Case If(el.Attribute("Type")?.Value, "TextBox")
                Case "MultiLine"
                    ctl = New TextBox With {.Multiline = True, .Height = 80, .ScrollBars = ScrollBars.Vertical}
                Case "RichText"
                    ctl = New nedRichTextBoxCtlr With {.Height = 300}
                    _pages.Add(CType(ctl, RichTextBox))
                    AddHandler ctl.KeyDown, AddressOf PageKeyDown
                Case "ComboBox"
                    Dim cb As New ComboBox
                    cb.Items.AddRange(If(el.Attribute("Items")?.Value, "").Split("|"c))
                    AddHandler cb.SelectedIndexChanged, Sub() If Not _loading Then Raise("ReportOptionChanged", name, cb)
                    ctl = cb
                Case "CheckBox"
                    Dim chk As New CheckBox With {.AutoSize = True}
                    AddHandler chk.CheckedChanged, Sub() If Not _loading Then Changed = True
                    ctl = chk
                Case "Option"
                    ' An option of a questionnaire: a click marks it (or clears its mark).
                    Dim opt As New TextBox With {.ReadOnly = True}
                    AddHandler opt.Click, Sub()
                                              opt.Text = If(opt.Text = "", "X", "")
                                              Raise("ReportOptionClicked", name, opt)
                                          End Sub
                    ctl = opt
                Case "Button"
                    ctl = New Button With {.Text = If(el.Attribute("Label")?.Value, name), .AutoSize = True}
                    AddHandler ctl.Click, Sub() Raise("ReportButtonClicked", name, ctl)
                Case Else
                    ctl = New TextBox
            End Select
            ctl.Name = name
            ctl.Dock = DockStyle.Fill
            If Not TypeOf ctl Is Button Then SetValue(ctl, If(el.Attribute("Value")?.Value, ""))
            AddHandler ctl.TextChanged, Sub() If Not _loading Then Changed = True
            _elements(name) = ctl
            ' A text page has no caption but its Label.
            _labels(name) = If(TypeOf ctl Is Button, "", If(el.Attribute("Label")?.Value, If(TypeOf ctl Is RichTextBox, "", name)))
            _layout.Controls.Add(New Label With {.Text = _labels(name), .AutoSize = True, .Anchor = AnchorStyles.Left})
            _layout.Controls.Add(ctl)
        End Sub

        ''' <summary>The element called name, or Nothing.</summary>
        Public Function GetReportElement(name As String) As Control
            Dim c As Control = Nothing
            _elements.TryGetValue(If(name, ""), c)
            Return c
        End Function

        ''' <summary>
        ''' The values of the elements as a record element &lt;Record NAME="value" … /&gt;
        ''' (check boxes as True/False, buttons left out), then the text of each page added
        ''' (<see cref="AddNewEmptyPage"/>) under its name. With <paramref name="selectedOnly"/>
        ''' only the selections are written (ticked boxes, marked options), as a lab template keeps them.
        ''' </summary>
        Public Function CreateXML(Optional selectedOnly As Boolean = False) As String
            Dim rec As New XElement("Record")
            For Each kv In _elements
                If TypeOf kv.Value Is Button Then Continue For
                Dim v = GetValue(kv.Value)
                If selectedOnly AndAlso Not (v = "True" AndAlso TypeOf kv.Value Is CheckBox OrElse v = "X" AndAlso TypeOf kv.Value Is TextBox AndAlso CType(kv.Value, TextBox).ReadOnly) Then Continue For
                rec.SetAttributeValue(kv.Key, v)
            Next
            For Each p In _pages.Where(Function(x) Not selectedOnly AndAlso Not _elements.ContainsValue(x))
                rec.SetAttributeValue(p.Name, p.Text)
            Next
            Return rec.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' Sets the elements from a record element made by <see cref="CreateXML"/>, its pages added again. With
        ''' <paramref name="keepOthers"/> the elements the record does not name keep their values,
        ''' otherwise they are emptied. The report counts as changed only when keepOthers is set
        ''' (a template or an earlier document was copied in).
        ''' </summary>
        Public Sub PopulateReport(xml As String, keepOthers As Boolean)
            If String.IsNullOrEmpty(xml) Then Return
            Dim rec = XElement.Parse(xml)
            _loading = True
            For Each kv In _elements
                If TypeOf kv.Value Is Button Then Continue For
                Dim a = rec.Attribute(kv.Key)
                If a IsNot Nothing Then
                    SetValue(kv.Value, a.Value)
                ElseIf Not keepOthers Then
                    SetValue(kv.Value, "")
                End If
            Next
            Dim page = rec.Attribute("Page" & (_pages.Count + 1))
            While page IsNot Nothing
                AddNewEmptyPage().Text = page.Value
                page = rec.Attribute("Page" & (_pages.Count + 1))
            End While
            _loading = False
            Changed = keepOthers
        End Sub

        Private Shared Function GetValue(c As Control) As String
            If TypeOf c Is CheckBox Then Return CType(c, CheckBox).Checked.ToString()
            Return c.Text
        End Function

        Private Shared Sub SetValue(c As Control, value As String)
            If TypeOf c Is CheckBox Then
                CType(c, CheckBox).Checked = String.Equals(value, "True", StringComparison.OrdinalIgnoreCase)
            Else
                c.Text = value
            End If
        End Sub

        Private Sub PageKeyDown(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.F2 Then Raise("F2Pressed", CType(sender, Control).Name, sender)
        End Sub

        Private Sub Raise(message As String, source As String, target As Object)
            NucleusApplication.NucleusApp.ExtCallBackHandler?.Invoke(Me, New oEventArgs(message, target, source))
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If AutoSave AndAlso Changed Then Raise("SaveReport", ReportName, Me)
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' Prints on the default printer what the window shows: the title, what is typed into the panel, the elements as
        ''' "label: value" lines (a text page without a label as its text), then each page added (<see cref="AddNewEmptyPage"/>) on a new sheet.
        ''' </summary>
        Private Sub PrintReport(sender As Object, e As EventArgs)
            Using pd As New PrintDocument
                pd.DocumentName = Title
                AddHandler pd.BeginPrint, Sub()
                                              _printLines = New Queue(Of String)
                                              _printWrapped = False
                                              Dim add = Sub(text As String)
                                                            For Each line In text.Split(ControlChars.Lf)
                                                                _printLines.Enqueue(line.TrimEnd(ControlChars.Cr))
                                                            Next
                                                        End Sub
                                              add(Title & vbLf)
                                              ' A referral's reason, institution and diagnosis are typed into its panel.
                                              If _panel IsNot Nothing Then _panel.GetFilledLines().ForEach(AddressOf _printLines.Enqueue)
                                              For Each kv In _elements
                                                  If TypeOf kv.Value Is Button Then Continue For
                                                  add(If(_labels(kv.Key) = "", "", _labels(kv.Key) & ": ") & GetValue(kv.Value))
                                              Next
                                              For Each page In _pages.Where(Function(p) Not _elements.ContainsValue(p))
                                                  _printLines.Enqueue(Nothing)          ' a new sheet
                                                  add(page.Text)
                                              Next
                                          End Sub
                AddHandler pd.PrintPage, AddressOf PrintPage
                pd.Print()
            End Using
        End Sub

        ''' <summary>
        ''' Prints the lines that fit on the sheet, in points (Mono's printer draws in points whatever the unit; the margins are
        ''' hundredths of an inch), a line wider than the sheet broken as a document's printout breaks it; Nothing starts a new sheet.
        ''' </summary>
        Private Sub PrintPage(sender As Object, e As PrintPageEventArgs)
            e.Graphics.PageUnit = GraphicsUnit.Point
            Dim m = RectangleF.FromLTRB(e.MarginBounds.Left * 0.72F, e.MarginBounds.Top * 0.72F, e.MarginBounds.Right * 0.72F, e.MarginBounds.Bottom * 0.72F)
            If Not _printWrapped Then _printLines = New Queue(Of String)(_printLines.SelectMany(Function(l) If(l Is Nothing, {l}, RTFDocument.Wrap(l, Function(p) e.Graphics.MeasureString(p, Font).Width <= m.Width))))
            _printWrapped = True
            Dim y = m.Top, h = Font.GetHeight(e.Graphics)
            While _printLines.Count > 0
                If _printLines.Peek() Is Nothing Then
                    If y > m.Top Then Exit While
                    _printLines.Dequeue()
                    Continue While
                End If
                If y + h > m.Bottom Then Exit While
                e.Graphics.DrawString(_printLines.Dequeue(), Font, Brushes.Black, m.Left, y)
                y += h
            End While
            e.HasMorePages = _printLines.Count > 0
        End Sub

    End Class

End Namespace
