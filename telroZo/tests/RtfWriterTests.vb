Imports telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus
Imports Xunit

''' <summary>
''' The RTF writer: documents as the front-ends build them, and the lists that
''' NucleusApplication formats with it.
''' </summary>
<Collection("NucleusApp")>
Public Class RtfWriterTests

    <Fact>
    Public Sub DocumentRendersFontsRunsEscapesAndPageSize()
        ' Arial becomes \f0, the default font, and createFont adds Courier New as \f1.
        Dim doc As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian, "Arial", 10)
        Dim para = doc.addParagraph()
        Dim font = doc.createFont("Courier New")
        para.Alignment = Align.Center
        ' Size 11 renders as \fs22 because RTF counts half-points, and the trailing newline
        ' becomes \par inside the run.
        para.AddText("Krónikus betegségek:" & vbNewLine, font, 11, FontStyleFlag.Bold, FontStyleFlag.Underline)
        para.AddText("Tüdő {ű}" & vbTab & "x\y")
        Dim rtf = doc.render()

        Assert.StartsWith("{\rtf1\ansi\ansicpg1250\deff0\deflang1038{\fonttbl{\f0\fnil\fcharset238 Arial;}{\f1\fnil\fcharset238 Courier New;}}", rtf)
        ' A4 measured in twips is 11906 by 16838.
        Assert.Contains("\paperw11906\paperh16838" & vbCrLf, rtf)
        Assert.Contains("\pard\qc{\f1\fs22\b\ul Kr\u243?nikus betegs\u233?gek:\par }{\f0\fs20 T\u252?d\u337? \{\u369?\}\tab x\\y}", rtf)
        Assert.EndsWith("}", rtf)

        ' Landscape swaps the page's width and height.
        Dim wide As New RtfDocument(PaperSize.A4, PaperOrientation.Landscape, Lcid.Hungarian)
        Assert.Contains("\paperw16838\paperh11906\landscape", wide.render())

        ' The text box loads it with the Hungarian letters intact.
        Using box As New System.Windows.Forms.RichTextBox
            box.Rtf = rtf
            Assert.Equal("Krónikus betegségek:" & vbLf & "Tüdő {ű}" & vbTab & "x\y", box.Text.TrimEnd(ControlChars.Lf))
        End Using
    End Sub

    <Fact>
    Public Sub DiagAndGyszerListsFormatAsRtfOrText()
        Dim app = NucleusApplication.NucleusApp
        ' A 12 pt default font gives \fs24 in every run of both lists.
        app.GUI.RTFDocDefaultFont = New System.Drawing.Font("Arial", 12.0F)

        Dim diags As New List(Of String) From {"I10 - Magasvérnyomás", "E11 - Cukorbetegség"}
        Dim rtf = app.FormatDiagList(diags, True)
        Assert.Contains("{\f0\fs24\b Aktu\u225?lis diagn\u243?zisok:\par }{\f0\fs24 I10 - Magasv\u233?rnyom\u225?s\par }", rtf)
        ' Formatting consumes the list, so it is empty afterwards.
        Assert.Empty(diags)
        Assert.Equal("A" & vbNewLine & "B" & vbNewLine, app.FormatDiagList(New List(Of String) From {"A", "B"}, False))
        Assert.DoesNotContain("diagn", app.FormatDiagList(Nothing, True))

        Dim gy As New DataTable
        gy.Columns.Add("NEV") : gy.Columns.Add("ADAG") : gy.Columns.Add("KISZ")
        gy.Rows.Add("Algopyrin", "3x1", "10 tabl.")
        ' Each drug is written as NEV, then KISZ between slashes, then ": " and ADAG; the table is
        ' emptied in the process.
        Assert.Contains("{\f0\fs24\b Felírt:\par }{\f0\fs24 Algopyrin /10 tabl./: 3x1\par }".Replace("í", "\u237?"), app.FormatGyszerList("Felírt", gy))
        Assert.Equal(0, gy.Rows.Count)
        ' The previous call emptied the rows, so a fresh table is built.
        gy = New DataTable
        gy.Columns.Add("NEV") : gy.Columns.Add("ADAG") : gy.Columns.Add("KISZ")
        gy.Rows.Add("Algopyrin", "3x1", "10 tabl.")
        Assert.Equal("Algopyrin /10 tabl./: 3x1" & vbNewLine, app.FormatGyszerList("Felírt", gy, False))
    End Sub

End Class
