' Builds an RTF declaration from the patient's data and the prescriptions written on one sheet,
' then shows it and sends it to the printer.
Imports System.Text
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.nedRecept

    Partial Public Class ReceptPrintQueue

        ''' <summary>
        ''' Prints the patient's declaration as a document (RTF, shown and printed): the
        ''' patient <paramref name="root"/>, the drugs prescribed on sheet <paramref name="parent"/>
        ''' and the statement that the patient was informed about getting them, with date and
        ''' signature lines.
        ''' </summary>
        Public Shared Sub PrintRtfNyilatkozat(root As Long, parent As Long)
            Dim app = NucleusApplication.NucleusApp
            ' Without a database connection nothing is built, shown or printed.
            If app.DBConn Is Nothing Then Return
            Dim p = Person.GetPerson(root, True)
            Dim sb As New StringBuilder(GyszerLists.RtfHead)
            Dim line = Sub(t As String) sb.Append(GyszerLists.RtfText(t)).Append("\par ")
            ' The title is centred and bold at a larger size; \b0\fs18 goes back to the RtfHead
            ' size, and \pard ends the centring for the lines below.
            sb.Append("\qc\b\fs28 ").Append(GyszerLists.RtfText("NYILATKOZAT")).Append("\b0\fs18\par\pard\par ")
            ' When no person is found, the name, TAJ and address lines are left out, but the
            ' document is still printed.
            If p IsNot Nothing Then
                line($"Név: {p.Nev}")
                line($"TAJ: {p.TAJ}    Születési idő: {p.SzulIdo}")
                line($"Lakcím: {p.Lakcim}")
            End If
            sb.Append("\par ")
            ' The filter leaves out open permanent-therapy rows (type "A" with Status 0). Acute
            ' rows and permanent drugs marked on this sheet are kept, in the order they were
            ' written.
            Dim rows = app.DBConn.DBClient.RunSqlToTable("SELECT D.XML FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE R.Parent=@P AND (R.Type<>'A' OR R.Status<>0) ORDER BY R.ID", "@P", parent)
            If rows IsNot Nothing AndAlso rows.Rows.Count > 0 Then
                line("A felírt gyógyszer(ek):")
                For Each r As DataRow In rows.Rows
                    Dim rc As New nedRecept(0, 0, 0, Nothing, If(IsDBNull(r(0)), "", CStr(r(0))), "", "", "")
                    ' A compounded medicine has no drug name, so its magisztrális name is used
                    ' instead.
                    line($"   {If(rc.GYOGYSZER_NEV <> "", rc.GYOGYSZER_NEV, rc.MAGISZT_NEV)} {rc.KISZERELES}   No. {rc.MENNYISEG}   S.: {rc.DOZIS}")
                Next
                sb.Append("\par ")
            End If
            line("Alulírott kijelentem, hogy a felírt gyógyszer(ek) kiváltására vonatkozó tájékoztatást megkaptam.")
            sb.Append("\par\par ")
            line($"Kelt: {Today:yyyy.MM.dd}")
            sb.Append("\par\par ")
            line("........................................")
            line("aláírás")
            Dim doc As New Common.RTFDocument(app.GUI.DPIScale, True, True, app.ExtCallBackHandler) With {.RootID = root, .ParentID = parent, .DocName = "Nyilatkozat"}
            ' The closing brace ends the group that RtfHead opens, so it must be appended after
            ' the last line.
            doc.LoadRtf("Nyilatkozat", sb.Append("}").ToString())
            doc.Show()
            doc.PrintDocument()
        End Sub

    End Class

End Namespace
