Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>A referral (eBeutaló) row of the referrals table; its EESZT mark follows the sending of the referral.</summary>
    Partial Public Class TovkuldesRec
        Inherits EESZTRec

        ''' <summary>The day the referral was written.</summary>
        Public Property Datum As New FieldView(Nothing)
        ''' <summary>The reason of the referral (its form's TOV_OK).</summary>
        Public Property Ok As New FieldView("")
        ''' <summary>The institution referred to (its form's KGY_NEV).</summary>
        Public Property Intezmeny As New FieldView("")

    End Class

End Namespace
