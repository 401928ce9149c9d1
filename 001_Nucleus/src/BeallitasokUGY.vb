''' <summary>
''' The settings dialog of the on-call (UGY) front-end: the GP dialog with the UGY licence element
''' ("NucleusUGY") and the database password of the UGY start. The provider and the shift leader
''' (the doctor of the licence file) are stored as practice 1, where LoadAndSetLicence reads them.
''' </summary>
Public Class BeallitasokUGY
    Inherits BeallitasokGP

    Protected Overrides ReadOnly Property LicElement As String
        Get
            Return "NucleusUGY"
        End Get
    End Property

    Protected Overrides ReadOnly Property DBPassword As String
        Get
            Return "<DB_PASSWORD>"
        End Get
    End Property

End Class
