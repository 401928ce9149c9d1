Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' An e-consultation sheet (e-rendelés): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class ERendeles
        Inherits KartonBase

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

    End Class

End Namespace
