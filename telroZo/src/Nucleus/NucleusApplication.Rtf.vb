Imports telroZo.Common.nedReports.RtfWriter

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "Lists as document text"

        ''' <summary>
        ''' The current diagnoses of an exam sheet, one a line. As RTF (in the documents' default
        ''' font) under the bold heading "Aktuális diagnózisok:"; as plain text without heading.
        ''' The caller's list is emptied. Nothing gives an empty document or "".
        ''' </summary>
        Public Function FormatDiagList(LST As List(Of String), ReturnAsRtf As Boolean) As String
            Dim lines As New List(Of String)
            If LST IsNot Nothing Then
                lines.AddRange(LST)
                LST.Clear()
            End If
            Return FormatRtfList(If(LST Is Nothing, Nothing, "Aktuális diagnózisok:"), lines, ReturnAsRtf)
        End Function

        ''' <summary>
        ''' The medicines prescribed on an exam sheet, one a line as "name /column 2/: column 1".
        ''' As RTF under the bold heading Title followed by a colon (RTF is the default); as plain
        ''' text without heading. The caller's table is emptied and disposed. Nothing gives an
        ''' empty document or "".
        ''' </summary>
        Public Function FormatGyszerList(Title As String, DTS As DataTable, Optional ReturnAsRtf As Boolean = True) As String
            Dim lines As New List(Of String)
            If DTS IsNot Nothing Then
                For Each row As DataRow In DTS.Rows
                    lines.Add(row(0).ToString & " /" & row(2).ToString & "/: " & row(1).ToString)
                Next
                DTS.Clear()
                DTS.Dispose()
            End If
            Return FormatRtfList(If(DTS Is Nothing, Nothing, Title & ":"), lines, ReturnAsRtf)
        End Function

        ''' <summary>
        ''' Lines ending in a line break each; as RTF in the documents' default font, after the
        ''' bold heading when one is given.
        ''' </summary>
        Private Function FormatRtfList(heading As String, lines As List(Of String), asRtf As Boolean) As String
            If Not asRtf Then Return String.Concat(lines.Select(Function(l) l & vbNewLine))
            Dim f = GUI.RTFDocDefaultFont
            Dim doc As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian, f.FontFamily.Name, f.Size)
            If heading IsNot Nothing Then
                Dim para = doc.addParagraph()
                para.AddText(heading & vbNewLine, doc.DefaultCharFormat.Font, f.Size, FontStyleFlag.Bold)
                For Each l In lines
                    para.AddText(l & vbNewLine)
                Next
            End If
            Return doc.render()
        End Function

#End Region

    End Class

End Namespace
