Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' An employer's card (Kartonok.Type 'Munkáltató'): the content of its window. Its records
    ''' hang under the employer's root <see cref="Root"/> (0 for a new employer).
    ''' </summary>
    Partial Public Class Munkaltato

        ''' <summary>The employer's root ID (0 = not saved yet).</summary>
        Public Property Root As Long

        ''' <summary>The card of the employer <paramref name="root"/>.</summary>
        Public Sub New(root As Long)
            Me.Root = root
        End Sub

    End Class

End Namespace
