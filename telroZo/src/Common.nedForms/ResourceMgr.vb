Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' The cache of panel definitions (Resources rows of type 'nedPanel'), by name and version, so
    ''' that each definition is read and parsed once. A panel definition is XML of the form
    ''' <code>
    ''' &lt;nedPanel Text="caption" RecordType="SzemAdatok" RecordKey="{CSALADI_NEV} {KERESZTNEV}"
    '''           Width="600" BackColor="#F0F0F0" BackColor.&lt;scheme&gt;="#..."&gt;
    '''   &lt;Control Name="CSALADI_NEV" Type="TextBox" Label="Családi név" X="4" Y="20" Width="200" Height="20"
    '''            Items="a|b" List="dictionary" Event="message" Verify="message" Value="" Mandatory="True" /&gt;
    ''' &lt;/nedPanel&gt;
    ''' </code>
    ''' Type is TextBox (default), TextInput (the same), Memo, ComboBox, CheckBox, Label, Button, ListView (Columns="a|b",
    ''' CheckBoxes="True", Items="a|b" the first column of the rows it starts with; a Verify makes its cells editable and the list raises it when an edit ends, Editable="True" makes them editable; also for a TableView; Delete="message": the list sends it when Delete is pressed on a row), TableView (a table of
    ''' records, Columns="PROPERTY|…" or "PROPERTY=header|…" naming what each column shows), ButtonGroup (a row of buttons
    ''' written inside it as &lt;Button Name Label Event/&gt;), Audiogram (drawing the rows of the list its List names), MultiPanel (rows of the
    ''' fields Items names, showing the root's record of the type List names) or
    ''' WebBrowser (a page the program writes; its Event is raised for a link to "about:…", the address as Source); X/Y are optional (the
    ''' controls are stacked when missing) and a Label stands left of an input (as the caption of a
    ''' check box, label or button); Items fills a combo box; List names the dictionary that
    ''' F1/F2 open (default: the control's name); Event is the message raised when the value changes
    ''' (for a button or a label: when clicked), Verify the message raised when the value has been entered,
    ''' Value the value a new panel starts with, Mandatory an input that must be filled, Mask the fixed form of an
    ''' input (a MaskedTextBox mask such as "000/000"; its text keeps every position, blank ones as spaces); a list's
    ''' Edit the message sent, the list as sender, when an in-place edit of a cell ends, its Delete the message sent when
    ''' the Delete key has taken out the chosen row (Deleted), or with the row still chosen (Delete); a button's Items
    ''' are the choices of its menu (right click), each sent with List as its code.
    ''' RecordType names the Data record the panel is saved as, RecordKey the record's key, with
    ''' {NAME} standing for a control's value.
    ''' </summary>
    Partial Public Class ResourceMgr

        ''' <summary>
        ''' A parsed panel definition with the colour of the scheme it was added with.
        ''' </summary>
        Public Class PanelDescriptor
            ''' <summary>The definition's name (ResourceName).</summary>
            Public ReadOnly Property Name As String
            ''' <summary>The definition's version.</summary>
            Public ReadOnly Property Version As Integer
            ''' <summary>The nedPanel element (an empty one when the definition is missing).</summary>
            Public ReadOnly Property Definition As XElement
            ''' <summary>The panel's background colour (Empty = the default).</summary>
            Public ReadOnly Property BackColor As Color = Color.Empty

            Public Sub New(name As String, version As Integer, xml As String, colors As String)
                Me.Name = name
                Me.Version = version
                Definition = If(String.IsNullOrWhiteSpace(xml), New XElement("nedPanel"), XElement.Parse(xml))
                ' A scheme's name may hold what no XML name can (a space), so the attribute is looked up by its text.
                Dim clr = If(Definition.Attributes().FirstOrDefault(Function(a) a.Name.LocalName = "BackColor." & colors), Definition.Attribute("BackColor"))
                If clr IsNot Nothing Then BackColor = ColorTranslator.FromHtml(clr.Value)
            End Sub

            ''' <summary>An attribute of the nedPanel element; "" when missing.</summary>
            Public Function Attr(attrName As String) As String
                Return If(Definition.Attribute(attrName)?.Value, "")
            End Function
        End Class

        Private ReadOnly _panels As New Dictionary(Of String, PanelDescriptor)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function Key(name As String, version As Integer) As String
            Return name & "|" & version
        End Function

        ''' <summary>
        ''' Parses the definition and keeps it (replacing one of the same name and version).
        ''' Returns the descriptor.
        ''' </summary>
        ''' <param name="name">The panel definition's name.</param>
        ''' <param name="version">Its version.</param>
        ''' <param name="xml">The nedPanel XML (Nothing or "" gives an empty panel).</param>
        ''' <param name="colors">The colour scheme's name (GUI.Colors).</param>
        Public Function AddPanel(name As String, version As Integer, xml As String, colors As String) As PanelDescriptor
            Dim d As New PanelDescriptor(name, version, xml, colors)
            SyncLock _panels
                _panels(Key(name, version)) = d
            End SyncLock
            Return d
        End Function

        ''' <summary>
        ''' True when the definition is in the cache; it is then returned in descriptor.
        ''' </summary>
        Public Function GetPanel(name As String, version As Integer, ByRef descriptor As PanelDescriptor) As Boolean
            SyncLock _panels
                Dim d As PanelDescriptor = Nothing
                If Not _panels.TryGetValue(Key(name, version), d) Then Return False
                descriptor = d
                Return True
            End SyncLock
        End Function

    End Class

End Namespace
