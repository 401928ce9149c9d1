Imports System.Net

Namespace telroZo.Nucleus.Common.IF

    ''' <summary>
    ''' The connection to the Medio GlobalAPI, an outside patient-data service: its endpoint
    ''' (Config Medio, ResourceName), its configuration string (ConfigString) and the user, and
    ''' whether personal data may be updated or created there.
    ''' </summary>
    Public Class MedioAPI

        ''' <summary>The address of the API.</summary>
        Public ReadOnly Property Endpoint As String
        ''' <summary>The configuration string of the connection (Config Medio ConfigString).</summary>
        Public ReadOnly Property Config As String
        ''' <summary>The user the connection works for ("" for the NET service).</summary>
        Public ReadOnly Property User As String
        ''' <summary>Patients' personal data may be updated in Medio.</summary>
        Public Property PersDataUpdateEnabled As Boolean
        ''' <summary>New patients' personal data may be created in Medio.</summary>
        Public Property PersDataCreateEnabled As Boolean
        ''' <summary>Why the last <see cref="Connect"/> failed ("" after success).</summary>
        Public Property ErrorMsg As String = ""

        ''' <summary>A connection to <paramref name="endpoint"/>; not opened here.</summary>
        Public Sub New(endpoint As String, config As String, user As String)
            Me.Endpoint = If(endpoint, "").Trim()
            Me.Config = If(config, "")
            Me.User = If(user, "")
        End Sub

        ''' <summary>True when the endpoint answers (any HTTP status below 500).</summary>
        Public Function Connect() As Boolean
            ErrorMsg = ""
            Try
                Dim req = WebRequest.Create(Endpoint)
                req.Timeout = 10000
                Using req.GetResponse()
                End Using
                Return True
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse AndAlso CInt(DirectCast(ex.Response, HttpWebResponse).StatusCode) < 500
                Return True
            Catch ex As Exception
                ErrorMsg = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
