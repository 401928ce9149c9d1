Imports telroZo.Common.Models

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>A prescription row of the medication tables (ID: the prescription's Data record).</summary>
    Partial Public Class GyogyszerRec
        Inherits EESZTRec

        ''' <summary>The drug prescribed (the prescription's GYOGYSZER_NEV).</summary>
        Public Property Gyogyszer As New FieldView("")
        ''' <summary>The day the prescription was written.</summary>
        Public Property Feliras As New FieldView("")
        ''' <summary>The quantity prescribed (the prescription's MENNYISEG).</summary>
        Public Property Mennyiseg As New FieldView("")
        ''' <summary>The dosage (the prescription's DOZIS).</summary>
        Public Property Adagolas As New FieldView("")
        ''' <summary>True for permanent medication (Receptek type 'A'), False for an acute one ('T').</summary>
        Public Property Allando As Boolean

    End Class

End Namespace
