Imports System.Net
Imports DevComponents.DotNetBar

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Provider messages and law links from the update web site's message file:
    ''' <code>
    ''' &lt;Messages&gt;
    '''   &lt;Message Praxis="XXXXXXXXX" From="2026.01.01" To="2026.02.01"&gt;text for everyone&lt;/Message&gt;
    '''   &lt;Message Praxis="123456789"&gt;text for one provider&lt;/Message&gt;
    '''   &lt;Link Text="Eütv." Url="https://…" /&gt;
    ''' &lt;/Messages&gt;
    ''' </code>
    ''' </summary>
    Partial Public Class Messages

        ''' <summary>The message file's text; "" when it can't be read.</summary>
        Public Shared Function GetRemoteXml(url As String) As String
            Try
                Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
                    Return wc.DownloadString(url)
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Shared Function Parse(xml As String) As XElement
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing
            Try
                Return XElement.Parse(xml)
            Catch ex As Xml.XmlException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The messages for the provider ("XXXXXXXXX": those for everyone) that are current today,
        ''' joined with two line breaks; "" when none.
        ''' </summary>
        Public Shared Function CheckForMessages(xml As String, praxis As String) As String
            Dim root = Parse(xml)
            If root Is Nothing OrElse String.IsNullOrEmpty(praxis) Then Return ""
            Dim current = Function(e As XElement, a As String, after As Boolean)
                              Dim d As Date
                              If Not Date.TryParse(CStr(e.Attribute(a)), d) Then Return True
                              Return If(after, Today >= d, Today <= d)
                          End Function
            Return String.Join("<br/><br/>", root.Elements("Message").
                Where(Function(e) CStr(e.Attribute("Praxis")) = praxis AndAlso current(e, "From", True) AndAlso current(e, "To", False)).
                Select(Function(e) e.Value.Trim()))
        End Function

        ''' <summary>The links of the file as menu items; a click opens the address.</summary>
        Public Shared Function CheckForLinks(xml As String) As List(Of BaseItem)
            Dim items As New List(Of BaseItem)
            Dim root = Parse(xml)
            If root Is Nothing Then Return items
            For Each l In root.Elements("Link")
                Dim url = CStr(l.Attribute("Url"))
                Dim b As New ButtonItem("JOGSZ" & items.Count, CStr(l.Attribute("Text")))
                AddHandler b.Click, Sub() Process.Start(url)
                items.Add(b)
            Next
            Return items
        End Function

    End Class

End Namespace
