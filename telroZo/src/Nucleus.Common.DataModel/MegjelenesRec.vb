Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>An attendance (eKatalógus entry) row; its EESZT mark follows the entry's sending ("X" once in the catalogue).</summary>
    Partial Public Class MegjelenesRec
        Inherits EESZTRec
    End Class

End Namespace
