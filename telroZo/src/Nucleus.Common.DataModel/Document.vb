Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A row of the Dokumentumok table (a report, an archived card or a scanned file of a patient).
    ''' </summary>
    Public Class Document

        ''' <summary>Bits of Dokumentumok.Status.</summary>
        <Flags>
        Public Enum DocStates
            ''' <summary>A file taken into the archive (scanned or received), not made by a report.</summary>
            Scanned = 128
        End Enum

        ''' <summary>
        ''' Root, Parent, ReportRecordID and FormDataRecID of the document (DBNull read as 0);
        ''' Nothing when there is no such document.
        ''' </summary>
        Public Shared Function GetIds(docID As Long) As Object()
            Dim r = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToRow(
                "SELECT Root, Parent, ReportRecordID, FormDataRecID FROM Dokumentumok WHERE ID=@ID", "@ID", docID)
            If r Is Nothing Then Return Nothing
            Return r.Select(Function(v) CObj(If(IsDBNull(v), 0L, Convert.ToInt64(v)))).ToArray()
        End Function

        ''' <summary>Deletes the document row; True when it ran.</summary>
        Public Shared Function Delete(docID As Long) As Boolean
            Return NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricSql("DELETE FROM Dokumentumok WHERE ID=@ID", "@ID", docID)
        End Function

    End Class

End Namespace
