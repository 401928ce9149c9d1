Namespace telroZo.Common.nedReports

    ''' <summary>
    ''' The settings of one printer use (prescriptions, documents …): the printer's name, the
    ''' orientation and the offsets that move the printout on the paper.
    ''' </summary>
    Public Class PrinterConfig
        ''' <summary>The printer's name ("" = the system's default printer).</summary>
        Public Property PrinterName As String = ""
        ''' <summary>Print in landscape.</summary>
        Public Property Landscape As Boolean
        ''' <summary>Horizontal offset of the printout (1/100 inch).</summary>
        Public Property OffsetX As Integer
        ''' <summary>Vertical offset of the printout (1/100 inch).</summary>
        Public Property OffsetY As Integer
        ''' <summary>Keep the printer's own page size instead of setting A4/A5.</summary>
        Public Property DoNotOverridePrinterPageSize As Boolean
    End Class

End Namespace
