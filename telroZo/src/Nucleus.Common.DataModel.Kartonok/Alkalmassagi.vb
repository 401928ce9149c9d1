Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' An occupational fitness sheet (alkalmassági lap, Kartonok.Type 'Alkalmassagi'): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class Alkalmassagi
        Implements IKarton

        Private _PersonalData As Person

        ''' <summary>The card's record ID (0 = not saved yet).</summary>
        Public Property ID As Long
        ''' <summary>The patient's root ID.</summary>
        Public Property Root As Long

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            Me.ID = id
            Me.Root = root
        End Sub

        ''' <summary>The patient of the card, read on first use; an empty person when the patient has no personal data.</summary>
        Public ReadOnly Property PersonalData As Person Implements IKarton.PersonalData
            Get
                If _PersonalData Is Nothing Then _PersonalData = If(Person.GetPerson(Root, True), New Person())
                Return _PersonalData
            End Get
        End Property

    End Class

End Namespace
