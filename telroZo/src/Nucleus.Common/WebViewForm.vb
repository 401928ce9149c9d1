Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Shows a structured document: its XML turned into HTML by its XSLT, or a web page, in a
    ''' browser window.
    ''' </summary>
    Partial Public Class WebViewForm
        Inherits Form

        ''' <summary>The document's kind (the caller's reference).</summary>
        Public ReadOnly Property Refer As String

        ''' <summary>
        ''' A window showing url when given, else the xml transformed by the xslt (the xml as text
        ''' when there is no xslt); title is the window's caption.
        ''' </summary>
        Public Sub New(refer As String, url As String, xml As String, xslt As String, title As String)
            Me.Refer = refer
            Text = If(title, refer)
            Size = New Size(900, 700)
            StartPosition = FormStartPosition.CenterScreen
            Dim web As New WebBrowser With {.Dock = DockStyle.Fill}
            Controls.Add(web)
            If Not String.IsNullOrEmpty(url) Then
                web.Navigate(url)
            Else
                web.DocumentText = Transform(xml, xslt)
            End If
        End Sub

        ''' <summary>The HTML of the xml by the stylesheet.</summary>
        Private Shared Function Transform(xml As String, xslt As String) As String
            If String.IsNullOrEmpty(xslt) Then Return "<html><body><pre>" & System.Net.WebUtility.HtmlEncode(If(xml, "")) & "</pre></body></html>"
            Dim t As New XslCompiledTransform
            Using r = XmlReader.Create(New StringReader(xslt))
                t.Load(r)
            End Using
            Using r = XmlReader.Create(New StringReader(xml)), w As New StringWriter
                t.Transform(r, Nothing, w)
                Return w.ToString()
            End Using
        End Function

    End Class

End Namespace
