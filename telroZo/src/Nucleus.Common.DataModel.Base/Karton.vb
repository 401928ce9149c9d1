Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common.DataModel.Base

    ''' <summary>
    ''' Lookups shared by every patient card: the patient of a card record, of a card window or
    ''' of a control on it.
    ''' </summary>
    Public Class Karton

        ''' <summary>The root (patient) of the card record <paramref name="recID"/> (Data.Root); 0 when none.</summary>
        Public Shared Function GetRoot(recID As Long) As Long
            Return Data.GetRoot(recID)
        End Function

        ''' <summary>
        ''' The TAJ of the patient whose card window holds <paramref name="ctl"/> (a control on the
        ''' card, or the card's nedForm); "" when it is on no card.
        ''' </summary>
        Public Shared Function GetTAJ(ctl As Object) As String
            Dim frm = TryCast(ctl, nedForm)
            If frm Is Nothing AndAlso TypeOf ctl Is Control Then frm = TryCast(CType(ctl, Control).FindForm(), nedForm)
            If frm Is Nothing OrElse frm.ExtraID <= 0 Then Return ""
            Return If(Person.GetTAJ(frm.ExtraID), "")
        End Function

        ''' <summary>The card's root panel (the one whose record is the card itself); Nothing when it has none.</summary>
        Public Shared Function GetRootPanel(frm As nedForm) As nedFormPanel
            If frm Is Nothing Then Return Nothing
            Return frm.FindPanel(frm.RootPanel)
        End Function

    End Class

End Namespace
