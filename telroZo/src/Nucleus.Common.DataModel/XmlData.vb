Imports telroZo.DBConn

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' The structured records of a patient in the XMLSD table (XID, PID the patient's root, XTY
    ''' the two-letter type such as 'MH' workplace, 'ST' status, 'OL' vaccination, REF the record
    ''' it belongs to, KEY, XML, RCR created, RCH changed).
    ''' </summary>
    Partial Public Class XmlData

        ''' <summary>Deletes the row with that XID; True when the statement ran.</summary>
        Public Shared Function Delete(client As DBClient, xid As String) As Boolean
            Dim id As Long
            If Not Long.TryParse(xid, id) Then Return False
            Return client.RunParametricSql("DELETE FROM XMLSD WHERE XID=@XID", "@XID", id)
        End Function

        ''' <summary>Deletes the rows of the type that belong to the record ref of the patient pid.</summary>
        Public Shared Function Delete(client As DBClient, type As String, pid As Long, ref As Long) As Boolean
            Return client.RunParametricSql("DELETE FROM XMLSD WHERE XTY=@XTY AND PID=@PID AND REF=@REF", "@XTY", type, "@PID", pid, "@REF", ref)
        End Function

        ''' <summary>The XML of the row with that XID; Nothing when there is none.</summary>
        Public Shared Function GetXML(xid As Long) As String
            Dim v = NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricScalar("SELECT [XML] FROM XMLSD WHERE XID=@XID", "@XID", xid)
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, Convert.ToString(v))
        End Function

    End Class

End Namespace
