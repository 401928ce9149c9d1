Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A diagnosis of a patient in the DIAG table (DID, PID the patient's root, DGT the kind:
    ''' 'K' chronic disease, 'A' past history; REF the case or sheet it belongs to, 0 for none;
    ''' BNO code, BNT its name, DTM the day it was found "yyyy.MM.dd", CMT comment, RCR/RCH
    ''' created/changed).
    ''' </summary>
    Public Class Diag

        ''' <summary>DID once saved, 0 before.</summary>
        Public Property ID As Long
        ''' <summary>The kind (DGT): "K" chronic disease, "A" past history.</summary>
        Public Property Tipus As String
        ''' <summary>The BNO code.</summary>
        Public Property BNO As String
        ''' <summary>The name of the BNO code (BNT); looked up in the BNO table when left empty.</summary>
        Public Property BNONev As String = ""
        ''' <summary>The day the disease was found, "yyyy.MM.dd" (DTM).</summary>
        Public Property Felfedezve As String = ""
        ''' <summary>Comment (CMT).</summary>
        Public Property Megjegyzes As String = ""

        ''' <summary>A new diagnosis of the kind with the BNO code.</summary>
        Public Sub New(tipus As String, bno As String)
            Me.Tipus = tipus
            Me.BNO = bno
        End Sub

        ''' <summary>Inserts the diagnosis for the patient root under ref; True when saved.</summary>
        Public Function Save(root As Long, ref As Long) As Boolean
            Dim client = NucleusApplication.NucleusApp.DBConn.DBClient
            If String.IsNullOrEmpty(BNONev) Then BNONev = Lists.GetBNOText(BNO)
            Dim now = Date.Now
            ID = client.RunSqlCmdID("INSERT INTO DIAG (PID,DGT,[REF],BNO,BNT,DTM,CMT,RCR,RCH) VALUES (@PID,@DGT,@REF,@BNO,@BNT,@DTM,@CMT,@RCR,@RCH)",
                "@PID", root, "@DGT", Tipus, "@REF", ref, "@BNO", BNO, "@BNT", BNONev, "@DTM", Felfedezve, "@CMT", Megjegyzes, "@RCR", now, "@RCH", now)
            Return ID > 0
        End Function

        ''' <summary>True when the patient already has a diagnosis of that kind with the BNO code.</summary>
        Public Shared Function IsExists(root As Long, tipus As String, bno As String) As Boolean
            Return NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar("SELECT TOP(1) 1 FROM DIAG WHERE PID=@PID AND DGT=@DGT AND BNO=@BNO", "@PID", root, "@DGT", tipus, "@BNO", bno) IsNot Nothing
        End Function

        ''' <summary>
        ''' Moves the patient's diagnoses recorded under oldRef (0: not yet tied to a case) to the
        ''' case record newRef; True when the statement ran.
        ''' </summary>
        Public Shared Function UpdateCaseDiagRef(root As Long, oldRef As Long, newRef As Long) As Boolean
            Return NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricSql("UPDATE DIAG SET [REF]=@NewRef, RCH=@RCH WHERE PID=@PID AND [REF]=@OldRef",
                "@NewRef", newRef, "@RCH", Date.Now, "@PID", root, "@OldRef", oldRef)
        End Function

    End Class

End Namespace
