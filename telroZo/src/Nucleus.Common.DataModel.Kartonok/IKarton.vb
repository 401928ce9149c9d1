Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' The content of a patient card window (the Content of its form): every card knows the
    ''' patient it belongs to.
    ''' </summary>
    Partial Public Interface IKarton

        ''' <summary>The patient of the card, read from the patient's master records.</summary>
        ReadOnly Property PersonalData As Person

    End Interface

End Namespace
