Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' What every card kept in Kartonok shares: its record <see cref="ID"/> (Data.ID,
    ''' Kartonok.RecordID; 0 while it is not saved) and its patient <see cref="Root"/>, whose
    ''' personal data are read on first use.
    ''' </summary>
    Public MustInherit Class KartonBase
        Implements IKarton

        Private _PersonalData As Person

        ''' <summary>The card's record ID (0 = not saved yet).</summary>
        Public Property ID As Long
        ''' <summary>The patient's root ID.</summary>
        Public Property Root As Long

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Protected Sub New(id As Long, root As Long)
            Me.ID = id
            Me.Root = root
        End Sub

        ''' <summary>Whether the card's root panel holds changes not stored yet (<see cref="RootPanelChanged"/>).</summary>
        Public Property IsRootPanelChanged As Boolean

        ''' <summary>The window tells the card whether its root panel holds changes not stored yet (False: they are being stored).</summary>
        Public Sub RootPanelChanged(changed As Boolean)
            IsRootPanelChanged = changed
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
