Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A care (gondozás) of a patient: a DIAG row of kind 'G' whose comment is "type|start|end"
    ''' (the form the care journal and the statistics read).
    ''' </summary>
    Public NotInheritable Class GondRec

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Closes the patient's open cares of the type <paramref name="gondozas"/> (the journal
        ''' row's care type): their end becomes today.
        ''' </summary>
        Public Shared Sub GondLezaras(root As Long, gondozas As String)
            Dim db = NucleusApplication.NucleusApp.DBConn?.DBClient
            If db Is Nothing Then Return
            Dim rows = db.RunSqlToTable("SELECT DID, CMT FROM DIAG WHERE PID=@PID AND DGT='G'", "@PID", root)
            If rows Is Nothing Then Return
            For Each r As DataRow In rows.Rows
                Dim parts = (Convert.ToString(r("CMT")) & "||").Split("|"c)
                If parts(0) <> If(gondozas, "") OrElse parts(2).Trim() <> "" Then Continue For
                db.RunParametricSql("UPDATE DIAG SET CMT=@CMT WHERE DID=@DID", "@CMT", $"{parts(0)}|{parts(1)}|{Today:yyyy.MM.dd}", "@DID", r("DID"))
            Next
        End Sub

    End Class

End Namespace
