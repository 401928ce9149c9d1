Imports telroZo.Nucleus.EESZT

Namespace telroZo.Nucleus.Common.IF

    ''' <summary>
    ''' The outpatient-system interface ("Jaroka"): the outside system writes its care events and
    ''' documents into the tables Esemenyek and Dokumentumok of the interface database, and the NET
    ''' service takes the new rows over into the EESZT task queue. A row is new while its
    ''' Szinkronizalva is NULL; the tables are reached through the prefix the caller gives
    ''' (e.g. "EESZT.dbo." for the database EESZT beside the practice's own).
    ''' </summary>
    Public NotInheritable Class Jaroka

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Queues an eKatalógus send ("KS") for every new care event (RefID = the card record);
        ''' True when there was new data.
        ''' </summary>
        Public Shared Function SyncEsemenyek(dbPrefix As String) As Boolean
            Return Sync(dbPrefix & "Esemenyek", "KS")
        End Function

        ''' <summary>
        ''' Queues an eHR document send ("ES") for every new document (RefID = the record, ImgID =
        ''' the document); True when there was new data.
        ''' </summary>
        Public Shared Function SyncDokumentumok(dbPrefix As String) As Boolean
            Return Sync(dbPrefix & "Dokumentumok", "ES")
        End Function

        Private Shared Function Sync(table As String, taskType As String) As Boolean
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing Then Return False
            Dim cols = If(taskType = "ES", "ID, RefID, Praxis, ImgID", "ID, RefID, Praxis")
            Dim rows = db.RunSqlToTable($"SELECT {cols} FROM {table} WHERE Szinkronizalva IS NULL ORDER BY ID")
            If rows Is Nothing Then Return False
            For Each r As DataRow In rows.Rows
                Dim prx = If(IsDBNull(r("Praxis")), 0, CInt(r("Praxis")))
                If taskType = "ES" Then
                    EESZTService.QueueTask(taskType, CLng(r("RefID")), CLng(r("ImgID")), prx)
                Else
                    EESZTService.QueueTask(taskType, CLng(r("RefID")), prx)
                End If
                db.RunParametricSql($"UPDATE {table} SET Szinkronizalva=@Now WHERE ID=@ID", "@Now", Date.Now, "@ID", r("ID"))
            Next
            Return rows.Rows.Count > 0
        End Function

    End Class

End Namespace
