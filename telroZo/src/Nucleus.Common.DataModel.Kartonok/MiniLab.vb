Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A point-of-care lab sheet (kislabor): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class MiniLab
        Inherits KartonBase

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

        ''' <summary>Fills the lab sheet's header for the patient <paramref name="rootID"/> (as the exam sheet's) and returns its text.</summary>
        Public Function SetHeader(rootID As Long, regiszter As String, torzskartKey As Object, hdrPanel As nedFormPanel) As String
            Root = rootID
            Return VizsgalatiLap.FillHeader(rootID, regiszter, torzskartKey, Nothing, hdrPanel)
        End Function

    End Class

End Namespace
