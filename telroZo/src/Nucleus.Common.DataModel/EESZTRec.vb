Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' A table record that is sent to EESZT. Its EESZT field is the sending mark the table
    ''' shows: "" not sent, "+" to be sent or being sent, "?" waiting, "!" failed, "X" sent, "V" revoked (an eRecept).
    ''' </summary>
    Partial Public Class EESZTRec
        Inherits RecordView

        ''' <summary>The EESZT sending mark of the record.</summary>
        Public Property EESZT As New FieldView("")

    End Class

End Namespace
