Imports System.IO

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A document editor placed in a form panel (e.g. the cytology finding, LELET): an RTF text
    ''' kept as a Data record of the patient's case whose RecordType is the <see cref="TemplateName"/>
    ''' (XML &lt;Record text="…RTF…" /&gt;). A case without one starts from the template, the
    ''' program's embedded resource whose name ends in <see cref="TemplateName"/>.
    ''' </summary>
    Partial Public Class TXControl
        Inherits UserControl

        Private ReadOnly _box As New RichTextBox With {.Dock = DockStyle.Fill, .AcceptsTab = True}
        Private _root As Long
        Private _loaded As String = ""

        ''' <summary>An empty editor.</summary>
        Public Sub New()
            BorderStyle = BorderStyle.FixedSingle
            Controls.Add(_box)
        End Sub

        ''' <summary>The name of the template, also the RecordType of the stored text.</summary>
        Public Property TemplateName As String = ""

        ''' <summary>The case record the text belongs to (its Data record's Root); setting it loads the stored text or the template.</summary>
        Public Property Root As Long
            Get
                Return _root
            End Get
            Set(value As Long)
                _root = value
                Dim xml = If(value = 0, "", NucleusApplication.NucleusApp.DBConn?.GetDataXML(value, TemplateName))
                Dim rtf = NucleusApplication.XmlAttr(If(xml, ""), "text")
                If rtf = "" Then rtf = ReadTemplate()
                If rtf.StartsWith("{\rtf") Then _box.Rtf = rtf Else _box.Text = rtf
                _loaded = Global.telroZo.Common.nedForms.Controls.nedFormattedTextBox.RtfOf(_box)
            End Set
        End Property

        Private Function ReadTemplate() As String
            If String.IsNullOrEmpty(TemplateName) Then Return ""
            Dim template = RTFDocument.EmbeddedTemplate(TemplateName)
            If template Is Nothing Then Return ""
            Using template
                Return template.ReadToEnd()
            End Using
        End Function

        ''' <summary>The text was changed since it was loaded.</summary>
        Public ReadOnly Property HasChanged As Boolean
            Get
                Return Global.telroZo.Common.nedForms.Controls.nedFormattedTextBox.RtfOf(_box) <> _loaded
            End Get
        End Property

        ''' <summary>The record XML of the text to store: &lt;Record text="…RTF…" /&gt;.</summary>
        Public Function CreateXML() As String
            Return New XElement("Record", New XAttribute("text", Global.telroZo.Common.nedForms.Controls.nedFormattedTextBox.RtfOf(_box))).ToString()
        End Function

    End Class

End Namespace
