Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Reads the text of PDF files (the labs' result sheets), so that the patient's identifiers
    ''' can be found in it.
    ''' </summary>
    Public NotInheritable Class PdfToText

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The text of every page of a PDF file in reading order, lines and pages separated by
        ''' line breaks (CR LF). The control shows the wait cursor while the file is read.
        ''' "" when the file can't be read.
        ''' </summary>
        ''' <param name="control">The control that shows the wait cursor (may be Nothing).</param>
        ''' <param name="fileName">The PDF file.</param>
        Public Shared Function ReadAllToText(control As Control, fileName As String) As String
            Dim oldCursor As Cursor = Nothing
            If control IsNot Nothing Then
                oldCursor = control.Cursor
                control.Cursor = Cursors.WaitCursor
            End If
            Try
                Dim sb As New Text.StringBuilder
                Using doc = PdfDocument.Open(fileName)
                    For Each page In doc.GetPages()
                        If sb.Length > 0 Then sb.Append(vbCrLf)
                        sb.Append(ContentOrderTextExtractor.GetText(page).Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
                    Next
                End Using
                Return sb.ToString()
            Catch ex As Exception
                NucleusApplication.NucleusApp.AddLogEntry(2, $"A PDF fájl nem olvasható ({fileName}): {ex.Message}")
                Return ""
            Finally
                If control IsNot Nothing Then control.Cursor = oldCursor
            End Try
        End Function

    End Class

End Namespace
