Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>A radiology report as the eRad interface gives it; UID "" = no report yet.</summary>
    Partial Public Class eRadLelet
        ''' <summary>The study's UID ("" when there is no report).</summary>
        Public Property UID As String = ""
        ''' <summary>The report's status (F…/V… = final).</summary>
        Public Property Status As String = ""
        ''' <summary>The findings text.</summary>
        Public Property ObservationResult As String = ""
        ''' <summary>The opinion (impression).</summary>
        Public Property Impression As String = ""
        ''' <summary>The reporting doctor (with his code).</summary>
        Public Property Doctor As String = ""
    End Class

End Namespace
