Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class Torzskarton

        ''' <summary>
        ''' Fills the status tiles (STATUSTILES) of a card with the patient's drug statuses: drug
        ''' allergy (XMLSD 'AL' rows of key "G", red), and the number of permanent drugs
        ''' (<see cref="Person.AllGyogyszerList"/>). A tile is a label; the tiles replace the old ones.
        ''' </summary>
        Public Shared Sub SetGyStatusok(panel As nedFormPanel, tiles As Control, root As Long)
            If tiles Is Nothing Then Return
            tiles.Controls.Clear()
            Dim db = NucleusApplication.NucleusApp.DBConn?.DBClient
            If db Is Nothing OrElse root <= 0 Then Return
            Dim allergia = db.RunParametricScalar("SELECT TOP(1) XID FROM XMLSD WHERE PID=@PID AND XTY='AL' AND [KEY]='G'", "@PID", root) IsNot Nothing
            Dim allando = If(Person.AllGyogyszerList(root)?.Rows.Count, 0)
            Dim tile = Sub(text As String, back As Color)
                           tiles.Controls.Add(New Label With {.Text = text, .AutoSize = False, .Size = New Size(140, 36), .Margin = New Padding(2),
                                                              .TextAlign = ContentAlignment.MiddleCenter, .BackColor = back, .ForeColor = Color.White})
                       End Sub
            If allergia Then tile("Gyógyszerallergia", Color.Firebrick)
            tile($"Állandó gyógyszer: {allando}", If(allando > 0, Color.SteelBlue, Color.Gray))
        End Sub

    End Class

End Namespace
