Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' A card window built from a form definition (Resources, type 'nedForm'): a column of panels
    ''' under a row of buttons. The definition is XML of the form
    ''' <code>
    ''' &lt;nedForm Text="title" Width="900" Height="700" RootPanel="BETEGFORGNAPLO"&gt;
    '''   &lt;Button Name="BtnSave" Text="Mentés" Event="DocSave" /&gt;
    '''   &lt;Panel Name="BETEGFORGNAPLO" Panel="BETEGFORGNAPLO" Version="1" RecordType="Vizsgalat" /&gt;
    '''   &lt;Panel Name="DIAG" Panel="DIAGNOZISOK" Version="1" RecordType="Diagnozis" ParentPanel="BETEGFORGNAPLO" /&gt;
    ''' &lt;/nedForm&gt;
    ''' </code>
    ''' Panel names the panel definition (nedPanel; default: the panel's Name, version 1);
    ''' RecordType (default: the definition's) and ParentPanel say how its values are saved.
    ''' RootPanel defaults to the first panel. A button sends its Event (an
    ''' <see cref="EventTypes"/> name) with the form's <see cref="RecID"/> to the callback.
    ''' </summary>
    Partial Public Class nedForm
        Inherits Form

        ''' <summary>The form definition's name.</summary>
        Public ReadOnly Property ResourceName As String
        ''' <summary>The form definition's version.</summary>
        Public ReadOnly Property ResourceVersion As Integer
        ''' <summary>The Data ID of the root panel's record (0 for a new card).</summary>
        Public Property RecID As Long
        ''' <summary>The root the card belongs to (the patient).</summary>
        Public Property ExtraID As Long
        ''' <summary>The name of the root panel.</summary>
        Public Property RootPanel As String = ""
        ''' <summary>The panels (nedFormPanel) in the order of the definition.</summary>
        Public ReadOnly Property Panels As New ArrayList
        ''' <summary>False while the card is only shown: its panels are read-only.</summary>
        Public ReadOnly Property EditMode As Boolean

        Private ReadOnly _callback As EventHandler

        ''' <summary>
        ''' Builds the window and its (not yet initialized) panels from the definition.
        ''' </summary>
        ''' <param name="resourceName">The definition's name.</param>
        ''' <param name="version">Its version.</param>
        ''' <param name="xml">The nedForm XML.</param>
        ''' <param name="root">The root the card belongs to (<see cref="ExtraID"/>); every panel's record root at first.</param>
        ''' <param name="recID">The root panel's record (0 = new card).</param>
        ''' <param name="editMode">Open for editing; False shows the values read-only with an edit button.</param>
        ''' <param name="callback">Receives the form's events.</param>
        Public Sub New(resourceName As String, version As Integer, xml As String, root As Long, recID As Long, editMode As Boolean, callback As EventHandler)
            Me.ResourceName = resourceName
            ResourceVersion = version
            Me.RecID = recID
            ExtraID = root
            _EditMode = editMode
            _callback = callback
            Dim def = XElement.Parse(xml)
            Text = If(def.Attribute("Text")?.Value, resourceName)
            Size = New Size(If(CType(def.Attribute("Width"), Integer?), 900), If(CType(def.Attribute("Height"), Integer?), 700))
            StartPosition = FormStartPosition.CenterScreen
            Dim body As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 32}
            For Each b In def.Elements("Button")
                Dim evName = If(b.Attribute("Event")?.Value, "")
                Dim evType = CType([Enum].Parse(GetType(EventTypes), evName, True), EventTypes)
                Dim btn As New Button With {.Name = If(b.Attribute("Name")?.Value, ""), .Text = If(b.Attribute("Text")?.Value, evName), .AutoSize = True}
                AddHandler btn.Click, Sub() _callback?.Invoke(Me, New nedEventArgs(evType, Me.RecID))
                bar.Controls.Add(btn)
            Next
            If Not editMode Then
                Dim edit As New Button With {.Name = "BtnEdit", .Text = "Szerkesztés", .AutoSize = True}
                AddHandler edit.Click, Sub()
                                           _EditMode = True
                                           For Each p As nedFormPanel In Panels
                                               p.ReadOnly = False
                                           Next
                                           edit.Enabled = False
                                       End Sub
                bar.Controls.Add(edit)
            End If
            For Each p In def.Elements("Panel")
                Dim name = If(p.Attribute("Name")?.Value, "")
                Dim pnl As New nedFormPanel With {
                    .Name = name,
                    .PanelXMLName = If(p.Attribute("Panel")?.Value, name),
                    .PanelXMLVersion = If(CType(p.Attribute("Version"), Integer?), 1),
                    .RecordType = If(p.Attribute("RecordType")?.Value, ""),
                    .ParentPanel = If(p.Attribute("ParentPanel")?.Value, ""),
                    .RecordRoot = root,
                    .ReadOnly = Not editMode}
                Panels.Add(pnl)
                body.Controls.Add(pnl)
            Next
            RootPanel = If(def.Attribute("RootPanel")?.Value, If(Panels.Count > 0, CType(Panels(0), nedFormPanel).Name, ""))
            Controls.Add(body)
            Controls.Add(bar)
            AddHandler FormClosed, Sub() _callback?.Invoke(Me, New nedEventArgs(EventTypes.DocClose, Me.RecID))
        End Sub

        ''' <summary>The panel with that name; Nothing when the form has none.</summary>
        Public Function FindPanel(name As String) As nedFormPanel
            For Each p As nedFormPanel In Panels
                If String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase) Then Return p
            Next
            Return Nothing
        End Function

    End Class

End Namespace
