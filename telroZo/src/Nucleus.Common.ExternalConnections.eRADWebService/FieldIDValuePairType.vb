Namespace telroZo.Nucleus.Common.ExternalConnections.eRADWebService

    ''' <summary>One field of an eRad web service report: its column id (ISTI status, SRFT findings, SRIT impression, IADT date …) and value.</summary>
    Partial Public Class FieldIDValuePairType
        ''' <summary>The column id.</summary>
        Public Property Colid As String = ""
        ''' <summary>The value.</summary>
        Public Property Value As String = ""
    End Class

End Namespace
