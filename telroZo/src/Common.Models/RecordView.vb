Namespace telroZo.Common.Models

    ''' <summary>
    ''' The base of the records the cards' lists and tables hold (allergies, diseases, drugs,
    ''' vaccinations …): the record's ID, a temporary negative one while it is not yet saved.
    ''' </summary>
    Partial Public Class RecordView

        ''' <summary>The record's ID; negative while the record exists only in its list.</summary>
        Public Property ID As Long

        ''' <summary>Gives a new, not yet saved record the temporary ID its table hands out.</summary>
        Public Sub SetTempID(tempID As Long)
            ID = tempID
        End Sub

    End Class

End Namespace
