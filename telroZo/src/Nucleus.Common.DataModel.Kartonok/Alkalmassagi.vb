Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' An occupational fitness sheet (alkalmassági lap, Kartonok.Type 'Alkalmassagi'): the content of its card window,
    ''' an exam sheet (its lists and saving) of a fitness exam. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class Alkalmassagi
        Inherits VizsgalatiLap

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

    End Class

End Namespace
