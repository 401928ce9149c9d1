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

        ''' <summary>The card got its record ID on its first saving.</summary>
        Public Sub UpdateId(newID As Long)
            ID = newID
        End Sub

        ''' <summary>Saves what the card holds besides its panels (nothing, unless the card keeps lists).</summary>
        Public Overridable Sub SaveAll()
        End Sub

        ''' <summary>
        ''' The card's root panel changed (the card is being saved): the patient's data are read
        ''' again, at once with <paramref name="reload"/>, else on next use.
        ''' </summary>
        Public Sub RootPanelChanged(reload As Boolean)
            _PersonalData = Nothing
            If reload Then _PersonalData = PersonalData
        End Sub

    End Class

End Namespace
