' Builds a certificate of sent eRecepts as text lines when the window is made, shows them in a
' read-only box and prints the same lines on request. The constructor adds the patient, then each
' Receptek row with its Data XML and EESZT task data, then the date and the doctor. PrintDoc only
' reads Lines, so whatever Lines holds when it runs is printed.
Imports System.Drawing.Printing
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The certificate of sent eRecepts for the patient (eRecept igazolás): the patient, each
    ''' chosen prescription with its EESZT identifier, and the doctor; shown, and printed on the
    ''' document printer with the Nyomtatás button.
    ''' </summary>
    Partial Public Class eReceptIgDoc
        Inherits Form

        ''' <summary>The certificate's lines.</summary>
        Public ReadOnly Property Lines As New List(Of String)

        ''' <summary>
        ''' May be Nothing: PrintDoc then keeps the document's default printer and adds no offsets.
        ''' </summary>
        Private ReadOnly _Printer As PrinterConfig

        ''' <summary>
        ''' The certificate for patient <paramref name="root"/> of the Receptek rows in
        ''' <paramref name="ids"/> (comma separated), signed by <paramref name="orvos"/>.
        ''' </summary>
        Public Sub New(root As Long, orvos As Orvos, printer As PrinterConfig, ids As String)
            Text = "eRecept igazolás"
            Size = New Size(640, 560)
            StartPosition = FormStartPosition.CenterParent
            _Printer = printer
            Dim p = Person.GetPerson(root, True)
            Lines.Add("IGAZOLÁS elektronikus vényről (eRecept)")
            Lines.Add("")
            ' Without a person record the name line is left out, but the blank separator still
            ' follows.
            If p IsNot Nothing Then Lines.Add($"Név: {p.Nev}   TAJ: {p.TAJ}   Szül.: {p.SzulIdo}")
            Lines.Add("")
            ' Val reads each piece's leading number and non-positive results are dropped, so "12,
            ' x,0,7" gives the ids 12 and 7.
            Dim idList = If(ids, "").Split(","c).Select(Function(s) CLng(Val(s))).Where(Function(i) i > 0)
            For Each id In idList
                ' Both subqueries take only RS tasks with Status 1 for this row; with none they
                ' return NULL, which prints as empty below.
                Dim r = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToRow(
                    "SELECT D.XML, (SELECT MAX(EID) FROM EESZTTasks T WHERE T.TaskType='RS' AND T.RefID=R.ID AND T.Status=1), (SELECT MAX(Processed) FROM EESZTTasks T WHERE T.TaskType='RS' AND T.RefID=R.ID AND T.Status=1) " &
                    "FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE R.ID=@ID", "@ID", id)
                If r Is Nothing Then Continue For
                ' Built without a database client only to parse the stored XML into fields; a NULL
                ' XML leaves every field empty.
                Dim rc As New nedRecept(0, 0, 0, Nothing, If(IsDBNull(r(0)), "", CStr(r(0))), "", "", "")
                ' A magistral has no drug name, so its short name stands in.
                Lines.Add($"{If(rc.GYOGYSZER_NEV <> "", rc.GYOGYSZER_NEV, rc.MAGISZT_NEV)} {rc.KISZERELES}   No. {rc.MENNYISEG}   S.: {rc.DOZIS}")
                Lines.Add($"   eRecept azonosító: {If(IsDBNull(r(1)), "", CStr(r(1)))}   Beküldve: {If(IsDBNull(r(2)), "", CDate(r(2)).ToString("yyyy.MM.dd HH:mm"))}")
            Next
            Lines.Add("")
            Lines.Add($"Kelt: {Today:yyyy.MM.dd}")
            If orvos IsNot Nothing Then Lines.Add($"{orvos.Nev}   Pecsétszám: {orvos.PecsetSzam}")
            Dim view As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical, .Text = String.Join(vbCrLf, Lines)}
            Dim bottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
            Dim bPrint As New Button With {.Text = "Nyomtatás", .Dock = DockStyle.Right, .Width = 100}
            Dim bClose As New Button With {.Text = "Bezárás", .Dock = DockStyle.Right, .Width = 100, .DialogResult = DialogResult.Cancel}
            bottom.Controls.AddRange({bPrint, bClose})
            Controls.AddRange({view, bottom})
            CancelButton = bClose
            AddHandler bPrint.Click, Sub() PrintDoc()
            ' Switches the wait cursor off once the window is shown.
            AddHandler Shown, Sub() Application.UseWaitCursor = False
        End Sub

        ''' <summary>Prints the certificate; False (with a message) when printing failed.</summary>
        Public Function PrintDoc() As Boolean
            Try
                Using pd As New PrintDocument, f As New Font("Arial", 10)
                    If _Printer IsNot Nothing AndAlso _Printer.PrinterName <> "" Then pd.PrinterSettings.PrinterName = _Printer.PrinterName
                    pd.DocumentName = Text
                    AddHandler pd.PrintPage, Sub(s, e)
                                                 ' Lines run down from the top margin, one font
                                                 ' height plus 2 apart, with the configured offsets
                                                 ' added to the margin position.
                                                 Dim y = e.MarginBounds.Top + If(_Printer Is Nothing, 0, _Printer.OffsetY)
                                                 For Each l In Lines
                                                     e.Graphics.DrawString(l, f, Brushes.Black, e.MarginBounds.Left + If(_Printer Is Nothing, 0, _Printer.OffsetX), y)
                                                     y += f.Height + 2
                                                 Next
                                             End Sub
                    ' Print draws the page synchronously here, so the font and document are still
                    ' alive while the handler runs.
                    pd.Print()
                End Using
                Return True
            Catch ex As Exception
                ' Any printer or drawing error is reported with this window as owner and turned
                ' into False.
                NucleusApplication.ShowError("eRecept igazolás", "A nyomtatás nem sikerült: " & ex.Message, Me)
                Return False
            End Try
        End Function

    End Class

End Namespace
