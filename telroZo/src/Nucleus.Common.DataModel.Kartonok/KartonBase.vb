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

        ''' <summary>The patient of the card, read on first use; an empty person when the patient has no personal data.</summary>
        Public ReadOnly Property PersonalData As Person Implements IKarton.PersonalData
            Get
                If _PersonalData Is Nothing Then _PersonalData = If(Person.GetPerson(Root, True), New Person())
                Return _PersonalData
            End Get
        End Property

        ''' <summary>Whether the root panel changed since the card was last saved (set by the program before saving).</summary>
        Public ReadOnly Property RootChanged As Boolean

        ''' <summary>Notes whether the card's root panel changed (False: its values are being saved).</summary>
        Public Sub RootPanelChanged(changed As Boolean)
            _RootChanged = changed
        End Sub

    End Class

End Namespace
