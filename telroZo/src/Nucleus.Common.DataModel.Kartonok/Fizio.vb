Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A physiotherapy sheet: an exam sheet (<see cref="VizsgalatiLap"/>) of a physiotherapy case.
    ''' </summary>
    Partial Public Class Fizio
        Inherits VizsgalatiLap

        ''' <summary>The sheet <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

    End Class

End Namespace
