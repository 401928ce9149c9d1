Imports telroZo.DBConn

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>A drug of the drug database (table GYOGYSZ, keyed by its TTT code).</summary>
    Partial Public Class Gyogyszer

        ''' <summary>
        ''' The drug <paramref name="ttt"/> may be prescribed under the exemption
        ''' (közgyógyellátás): its GYOGYSZ row has OEP_KGY '1'. False for an unknown code.
        ''' </summary>
        Public Shared Function IsKgyIrhato(client As DBClient, ttt As String) As Boolean
            Dim c = If(client, NucleusApplication.NucleusApp.DBConn?.DBClient)
            If c Is Nothing OrElse String.IsNullOrEmpty(ttt) Then Return False
            Dim v = c.RunParametricScalar("SELECT MAX(OEP_KGY) FROM GYOGYSZ WHERE OEP_TTT=@TTT", "@TTT", ttt)
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CStr(v).Trim() = "1"
        End Function

    End Class

End Namespace
