Imports System.Text

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Reading and writing the XML of the Data records. A record is one element (mostly
    ''' <c>&lt;Record …/&gt;</c>) whose attributes are the field values; a list inside a record is
    ''' a child element <c>&lt;List Name="…"&gt;</c> holding one <c>&lt;ListItem …/&gt;</c> per row,
    ''' the columns as attributes:
    ''' <c>&lt;Record&gt;&lt;List Name="OLTASOK"&gt;&lt;ListItem DATUM="2020.01.02" Oltóanyag="…"/&gt;&lt;/List&gt;&lt;/Record&gt;</c>.
    ''' Missing, empty or broken XML reads as no record: "" for a value, no items for a list.
    ''' A module: the front-ends call its members unqualified where they import the namespace.
    ''' </summary>
    Public Module XmlFunctions

        ''' <summary>The root element of the XML; Nothing for Nothing, DBNull, "" or broken XML.</summary>
        Private Function Root(xml As Object) As XElement
            If xml Is Nothing OrElse IsDBNull(xml) Then Return Nothing
            Dim s = CStr(xml)
            If String.IsNullOrEmpty(s) Then Return Nothing
            Try
                Return XDocument.Parse(s).Root
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The element called <paramref name="elementName"/>: the root or the first one below it.</summary>
        Private Function FindElement(xml As Object, elementName As String) As XElement
            Dim r = Root(xml)
            If r Is Nothing Then Return Nothing
            Return r.DescendantsAndSelf().FirstOrDefault(Function(e) e.Name.LocalName = elementName)
        End Function

        ''' <summary>The first <c>List</c> element named <paramref name="listName"/> anywhere in the record.</summary>
        Private Function FindList(xml As Object, listName As String) As XElement
            Dim r = Root(xml)
            If r Is Nothing Then Return Nothing
            Return r.Descendants("List").FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = listName)
        End Function

        ''' <summary>The value of an attribute of the element, "" when the element or the attribute is missing.</summary>
        Private Function Attr(el As XElement, name As String) As String
            If el Is Nothing Then Return ""
            Return If(CStr(el.Attribute(name)), "")
        End Function

        ''' <summary>The format filled with the named attributes of the element ("" for each one missing).</summary>
        Private Function Fill(el As XElement, fmt As String, names As String()) As String
            Return String.Format(fmt, (If(names, New String() {})).Select(Function(n) CObj(Attr(el, n))).ToArray())
        End Function

        ''' <summary>An attribute of the record element (the root); "" when it or the XML is missing.</summary>
        Public Function GetXMLAttribute(xml As Object, attributeName As String) As String
            Return Attr(Root(xml), attributeName)
        End Function

        ''' <summary>
        ''' An attribute of the element called <paramref name="elementName"/> (the root or the first
        ''' one below it, e.g. "NucleusCO" in a licence file); "" when missing.
        ''' </summary>
        Public Function GetXMLAttribute(xml As Object, elementName As String, attributeName As String) As String
            Return Attr(FindElement(xml, elementName), attributeName)
        End Function

        ''' <summary>
        ''' Every attribute of the element called <paramref name="elementName"/>, name → value
        ''' (String). Empty, never Nothing, when the element or the XML is missing; a missing key
        ''' gives Nothing.
        ''' </summary>
        Public Function GetXMLAttributes(xml As Object, elementName As String) As Hashtable
            Dim ht As New Hashtable
            Dim el = FindElement(xml, elementName)
            If el IsNot Nothing Then
                For Each a In el.Attributes()
                    ht(a.Name.LocalName) = a.Value
                Next
            End If
            Return ht
        End Function

        ''' <summary>
        ''' The format (String.Format) filled with the named attributes of the element called
        ''' <paramref name="elementName"/>; "" when the element or the XML is missing.
        ''' </summary>
        Public Function GetXMLAttributesFormatted(xml As Object, elementName As String, format As String, ParamArray attributeNames() As String) As String
            Dim el = FindElement(xml, elementName)
            If el Is Nothing Then Return ""
            Return Fill(el, format, attributeNames)
        End Function

        ''' <summary>The format filled with the named attributes of the record element (the root); "" when the XML is missing.</summary>
        Public Function GetXMLFormatted(xml As Object, format As String, ParamArray attributeNames() As String) As String
            Dim el = Root(xml)
            If el Is Nothing Then Return ""
            Return Fill(el, format, attributeNames)
        End Function

        ''' <summary>
        ''' The items of the list <paramref name="listName"/> as a table: one row per item, one
        ''' String column per attribute, in the order the items first name them (the order
        ''' <see cref="CreateXMLListFromDataTable"/> writes); an attribute that an item lacks is "".
        ''' A missing list or XML gives an empty table without columns, never Nothing.
        ''' </summary>
        Public Function GetXMLAllListItems(xml As Object, listName As String) As DataTable
            Dim dt As New DataTable
            Dim list = FindList(xml, listName)
            If list Is Nothing Then Return dt
            Dim items = list.Elements("ListItem").ToList()
            For Each it In items
                For Each a In it.Attributes()
                    If Not dt.Columns.Contains(a.Name.LocalName) Then dt.Columns.Add(a.Name.LocalName, GetType(String))
                Next
            Next
            For Each it In items
                Dim row = dt.NewRow()
                For Each c As DataColumn In dt.Columns
                    row(c) = Attr(it, c.ColumnName)
                Next
                dt.Rows.Add(row)
            Next
            Return dt
        End Function

        ''' <summary>
        ''' Each item of the list <paramref name="listName"/> as the format filled with its named
        ''' attributes, in list order; an empty list (never Nothing) when there are none.
        ''' </summary>
        Public Function GetXMLAllListItemsFormatted(xml As Object, listName As String, format As String, ParamArray attributeNames() As String) As List(Of String)
            Dim list = FindList(xml, listName)
            If list Is Nothing Then Return New List(Of String)
            Return list.Elements("ListItem").Select(Function(it) Fill(it, format, attributeNames)).ToList()
        End Function

        ''' <summary>The first item of the list <paramref name="listName"/> formatted; "" when the list has no item.</summary>
        Public Function GetXMLListFirstItemFormatted(xml As Object, listName As String, format As String, ParamArray attributeNames() As String) As String
            Dim list = FindList(xml, listName)
            Dim it = list?.Elements("ListItem").FirstOrDefault()
            If it Is Nothing Then Return ""
            Return Fill(it, format, attributeNames)
        End Function

        ''' <summary>
        ''' The whole <c>&lt;List Name="<paramref name="listName"/>"&gt;</c> element inside the
        ''' element called <paramref name="elementName"/>, as XML text (to wrap in another record);
        ''' "" when missing.
        ''' </summary>
        Public Function GetXMLListItemNode(xml As Object, elementName As String, listName As String) As String
            Dim el = FindElement(xml, elementName)
            Dim list = el?.Elements("List").FirstOrDefault(Function(e) CStr(e.Attribute("Name")) = listName)
            If list Is Nothing Then Return ""
            Return list.ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' A record holding the table as the list <paramref name="listName"/>:
        ''' <c>&lt;Record&gt;&lt;List Name="…"&gt;&lt;ListItem col="value" …/&gt;…&lt;/List&gt;&lt;/Record&gt;</c>,
        ''' one item per row, every column as an attribute (NULL as ""), in column order. It reads
        ''' back with <see cref="GetXMLAllListItems"/>.
        ''' </summary>
        Public Function CreateXMLListFromDataTable(table As DataTable, listName As String) As String
            Dim list As New XElement("List", New XAttribute("Name", listName))
            If table IsNot Nothing Then
                For Each row As DataRow In table.Rows
                    If row.RowState = DataRowState.Deleted Then Continue For
                    Dim it As New XElement("ListItem")
                    For Each c As DataColumn In table.Columns
                        it.Add(New XAttribute(c.ColumnName, If(IsDBNull(row(c)), "", Convert.ToString(row(c)))))
                    Next
                    list.Add(it)
                Next
            End If
            Return New XElement("Record", list).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>
        ''' An address record (attributes IR_SZAM, HELYSEG, CIMSOR1, CIMSOR2) on one line:
        ''' "IR_SZAM HELYSEG, CIMSOR1 CIMSOR2", empty parts left out; "" when there is no address.
        ''' </summary>
        Public Function GetCim(xml As Object) As String
            Dim r = Root(xml)
            Dim hely = $"{Attr(r, "IR_SZAM")} {Attr(r, "HELYSEG")}".Trim()
            Dim utca = $"{Attr(r, "CIMSOR1")} {Attr(r, "CIMSOR2")}".Trim()
            Return String.Join(", ", {hely, utca}.Where(Function(s) s <> ""))
        End Function

        ''' <summary>
        ''' The text escaped for an XML attribute value in double quotes: &amp; &lt; &gt; " as
        ''' entities, tab and line breaks as character references so they survive reading back.
        ''' </summary>
        Public Function StrToXmlStr(text As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Dim sb As New StringBuilder(text.Length + 16)
            For Each ch In text
                Select Case ch
                    Case "&"c : sb.Append("&amp;")
                    Case "<"c : sb.Append("&lt;")
                    Case ">"c : sb.Append("&gt;")
                    Case """"c : sb.Append("&quot;")
                    Case ControlChars.Cr : sb.Append("&#xD;")
                    Case ControlChars.Lf : sb.Append("&#xA;")
                    Case ControlChars.Tab : sb.Append("&#x9;")
                    Case Else : sb.Append(ch)
                End Select
            Next
            Return sb.ToString()
        End Function

    End Module

End Namespace
