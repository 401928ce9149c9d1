Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>A referral (eBeutaló) row of the referrals table; its EESZT mark follows the sending of the referral.</summary>
    Partial Public Class TovkuldesRec
        Inherits EESZTRec
    End Class

End Namespace
