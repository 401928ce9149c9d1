Imports telroZo.Nucleus.Common.IF

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>The Medio GlobalAPI connection; Nothing unless <see cref="InitializeMedio"/> reached it.</summary>
        Public Property MedioAPI As MedioAPI

        ''' <summary>
        ''' Connects to the Medio GlobalAPI at <paramref name="resource"/> (Config Medio) with the
        ''' configuration string <paramref name="config"/> for <paramref name="user"/>. MedioAPI
        ''' is the connection when the endpoint answers, Nothing otherwise (logged).
        ''' </summary>
        Public Sub InitializeMedio(resource As String, config As String, Optional user As String = "")
            Dim api As New MedioAPI(resource, config, user)
            If api.Connect() Then
                MedioAPI = api
            Else
                MedioAPI = Nothing
                AddLogEntry(2, $"A Medio GlobalAPI nem érhető el ({resource}): {api.ErrorMsg}")
            End If
        End Sub

    End Class

End Namespace
