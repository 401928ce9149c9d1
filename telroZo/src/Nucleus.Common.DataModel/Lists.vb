Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>Fixed lists and code look-ups.</summary>
    Public Class Lists

        ''' <summary>Month names by month number (1 = január … 12 = december; 0 is "").</summary>
        Public Shared ReadOnly Honapok As String() = {"", "január", "február", "március", "április", "május", "június",
                                                      "július", "augusztus", "szeptember", "október", "november", "december"}

        ''' <summary>The name of a BNO code from the BNO table; "" when the code is unknown.</summary>
        Public Shared Function GetBNOText(bno As String) As String
            If String.IsNullOrEmpty(bno) Then Return ""
            Dim v = NucleusApplication.NucleusApp.DBConn?.DBClient.RunParametricScalar("SELECT NEV FROM BNO WHERE BNO=@BNO", "@BNO", bno.Trim())
            Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
        End Function

    End Class

End Namespace
