Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A point-of-care lab sheet (kislabor): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class MiniLab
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

        ''' <summary>Fills the lab sheet's header for the patient <paramref name="rootID"/> (as the exam sheet's) and returns its text.</summary>
        Public Function SetHeader(rootID As Long, regiszter As String, torzskartKey As Object, hdrPanel As nedFormPanel) As String
            Root = rootID
            Return VizsgalatiLap.FillHeader(rootID, regiszter, torzskartKey, Nothing, hdrPanel)
        End Function

    End Class

End Namespace
