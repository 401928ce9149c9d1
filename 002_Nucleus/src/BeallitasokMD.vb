''' <summary>
''' The settings dialog of the MD front-end: the GP dialog (its source is shared with NucleusGP.exe)
''' with the MD licence element ("NucleusMD") and the SQL Server user and database password of the
''' MD start.
''' </summary>
Public Class BeallitasokMD
    Inherits BeallitasokGP

    Protected Overrides ReadOnly Property LicElement As String
        Get
            Return "NucleusMD"
        End Get
    End Property

    Protected Overrides ReadOnly Property DBUser As String
        Get
            Return "NucleusMDUser"
        End Get
    End Property

    Protected Overrides ReadOnly Property DBPassword As String
        Get
            Return "DB_PASSWORD_PLACEHOLDER"
        End Get
    End Property

End Class
