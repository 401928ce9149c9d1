Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class Torzskarton

        ''' <summary>
        ''' Stores the family anamnesis of the multi-panel as the patient's 'CsaladiAnamnezis' Data
        ''' record (the panel's rows, <see cref="nedMultiPanel.CreateXML"/>), replacing the earlier one.
        ''' </summary>
        Public Sub SetCsalAnam(panel As nedMultiPanel)
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing OrElse panel Is Nothing OrElse Root <= 0 Then Return
            Dim id = db.GetRecordID($"Root={Root} AND RecordType='CsaladiAnamnezis'")
            If id > 0 Then
                db.RunSqlUpdtRecord(id, "CsaladiAnamnezis", 1, "", Root, Root, panel.CreateXML())
            Else
                db.RunSqlAddRecord("CsaladiAnamnezis", 1, "", Root, Root, panel.CreateXML())
            End If
        End Sub

    End Class

End Namespace
