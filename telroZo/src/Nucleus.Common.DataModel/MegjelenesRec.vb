Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>An attendance (eKatalógus entry) row; its EESZT mark follows the entry's sending ("X" once in the catalogue).</summary>
    Partial Public Class MegjelenesRec
        Inherits EESZTRec

        ''' <summary>The sheet's time (yyyy.MM.dd HH:mm; first: the printed list's first column).</summary>
        Public Property Idopont As New FieldView("")
        ''' <summary>The log number (the sheet's record key).</summary>
        Public Property Naplosorszam As New FieldView("")
        ''' <summary>The reason of the care (ELL_OK).</summary>
        Public Property EllatasOka As New FieldView("")
        ''' <summary>The first diagnosis ("BNO - name").</summary>
        Public Property Diagnozis As New FieldView("")
    End Class

End Namespace
