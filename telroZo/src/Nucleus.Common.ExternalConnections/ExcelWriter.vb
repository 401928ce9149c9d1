' Builds a minimal .xlsx package by hand: the worksheet XML is assembled in memory first, then
' written into a new zip together with the fixed parts a workbook needs. Every cell holds its
' value inline, so the package has no shared-strings or styles part. Only file-system errors are
' turned into False.
Imports System.IO
Imports System.IO.Compression
Imports System.Security
Imports System.Text

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' Writes a table to an Excel workbook (.xlsx) of one worksheet: a heading row, then the rows;
    ''' numbers as numbers, everything else as text.
    ''' </summary>
    Public Class ExcelWriter

        ''' <summary>
        ''' Writes the view's rows to fileName as worksheet sheetName under the headings given, or
        ''' the column names when none are given. True when the file was written.
        ''' </summary>
        Public Shared Function WriteExcelFile(fileName As String, sheetName As String, view As DataView, headings As String()) As Boolean
            ' With no view nothing is written and no file is touched.
            If view Is Nothing Then Return False
            Try
                ' Cells are written without cell references, so each falls into the next column of
                ' its row.
                Dim sheet As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
                Dim cols = view.Table.Columns.Cast(Of DataColumn).ToList()
                sheet.Append("<row>")
                For i = 0 To cols.Count - 1
                    ' Missing headings fall back to column names: two headings for three columns
                    ' leave the third titled by its ColumnName, and surplus headings are ignored.
                    AppendCell(sheet, If(headings IsNot Nothing AndAlso i < headings.Length, headings(i), cols(i).ColumnName))
                Next
                sheet.Append("</row>")
                ' Iterating the view keeps its sort and row filter.
                For Each r As DataRowView In view
                    sheet.Append("<row>")
                    For i = 0 To cols.Count - 1
                        AppendCell(sheet, r(i))
                    Next
                    sheet.Append("</row>")
                Next
                sheet.Append("</sheetData></worksheet>")
                ' Excel allows sheet names of at most 31 characters; escaping keeps quotes and
                ' ampersands valid inside the name attribute.
                Dim name = SecurityElement.Escape(If(String.IsNullOrEmpty(sheetName), "Munka1", Left(sheetName, 31)))
                ' ZipArchiveMode.Create cannot open an existing file, so an old file is removed
                ' first.
                If File.Exists(fileName) Then File.Delete(fileName)
                Using zip = ZipFile.Open(fileName, ZipArchiveMode.Create)
                    ' Each part of the package must be declared here, or Excel rejects the file.
                    Put(zip, "[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>")
                    Put(zip, "_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
                    Put(zip, "xl/workbook.xml", $"<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""{name}"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>")
                    Put(zip, "xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>")
                    Put(zip, "xl/worksheets/sheet1.xml", sheet.ToString())
                End Using
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return False
            End Try
        End Function

        Private Shared Sub AppendCell(sb As StringBuilder, v As Object)
            ' An empty cell element keeps the following values in their own columns.
            If v Is Nothing OrElse IsDBNull(v) Then
                sb.Append("<c/>")
            ElseIf TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Short OrElse TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single Then
                sb.Append("<c><v>").Append(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)).Append("</v></c>")
            Else
                ' Escaping covers <, > and &, and xml:space="preserve" keeps leading and trailing
                ' spaces.
                sb.Append("<c t=""inlineStr""><is><t xml:space=""preserve"">").Append(SecurityElement.Escape(v.ToString())).Append("</t></is></c>")
            End If
        End Sub

        Private Shared Sub Put(zip As ZipArchive, name As String, text As String)
            ' UTF-8 without a byte-order mark, matching the encoding each part declares.
            Using w As New StreamWriter(zip.CreateEntry(name).Open(), New UTF8Encoding(False))
                w.Write(text)
            End Using
        End Sub

    End Class

End Namespace
