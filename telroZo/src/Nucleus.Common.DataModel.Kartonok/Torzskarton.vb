Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A patient's master card (törzskarton, Kartonok.Type 'Törzskarton…' or
    ''' 'AmbulansBetegKarton'): the content of its window, for the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class Torzskarton
        Implements IKarton

        Private _PersonalData As Person
        Private ReadOnly _full As Boolean

        ''' <summary>The patient's root ID.</summary>
        Public Property Root As Long

        ''' <summary>The patient's root ID, under the name the programs read it from any card's content.</summary>
        Public ReadOnly Property PID As Long
            Get
                Return Root
            End Get
        End Property

        ''' <summary>
        ''' The master card of the patient <paramref name="root"/>; <paramref name="full"/> is
        ''' handed to <see cref="Person.GetPerson(Long, Boolean)"/> when the patient is read.
        ''' </summary>
        Public Sub New(root As Long, Optional full As Boolean = True)
            Me.Root = root
            _full = full
        End Sub

        ''' <summary>The patient of the card, read on first use; an empty person when the patient has no personal data.</summary>
        Public ReadOnly Property PersonalData As Person Implements IKarton.PersonalData
            Get
                If _PersonalData Is Nothing Then _PersonalData = If(Person.GetPerson(Root, _full), New Person())
                Return _PersonalData
            End Get
        End Property

        ''' <summary>
        ''' The card's root panel changed (the card is being saved): the patient's data are read
        ''' again, at once with <paramref name="reload"/>, else on next use.
        ''' </summary>
        Public Sub RootPanelChanged(reload As Boolean)
            _PersonalData = Nothing
            If reload Then _PersonalData = PersonalData
        End Sub

        ''' <summary>
        ''' The number of patients on the practice's list: the roots with an open master card
        ''' (no DateClose) of practice <paramref name="praxis"/> (0 = every practice).
        ''' </summary>
        Public Shared Function Letszam(praxis As Integer) As Integer
            Dim v = NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar(
                "SELECT COUNT(DISTINCT Root) FROM Kartonok WHERE Type LIKE 'Törzs%' AND (DateClose IS NULL OR DateClose='') AND (@Prx=0 OR Prx=@Prx)", "@Prx", praxis)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
        End Function

    End Class

End Namespace
