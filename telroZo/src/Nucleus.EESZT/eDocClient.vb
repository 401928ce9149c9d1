Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The eDocument (eDokumentum) services of one EESZT connection: send (DS), revoke (DR) and
    ''' status check (DC) run in the background and are reported by the connection's
    ''' ProgressChanged; OpenEDoc shows the document.
    ''' </summary>
    Public Class eDocClient

        Private ReadOnly _EESZT As EESZTService

        ''' <summary>A client working through <paramref name="eeszt"/>.</summary>
        Public Sub New(eeszt As EESZTService)
            _EESZT = eeszt
        End Sub

        ''' <summary>Sends the document <paramref name="id"/>.</summary>
        Public Sub SendEDoc(id As Long)
            _EESZT.StartAsyncTask("DS", Nothing, id, Nothing, False)
        End Sub

        ''' <summary>Revokes the sent document <paramref name="id"/>.</summary>
        Public Sub RevokeEDoc(id As Long)
            _EESZT.StartAsyncTask("DR", EESZTService.EESZTGetEID("DS", id), id, Nothing, False)
        End Sub

        ''' <summary>Asks for the processing result of document <paramref name="id"/>; with <paramref name="show"/> it is shown.</summary>
        Public Sub CheckEDoc(id As Long, show As Boolean)
            _EESZT.StartAsyncTask("DC", EESZTService.EESZTGetEID("DS", id), id, If(show, _EESZT.TaskExecutor, Nothing), False)
        End Sub

        ''' <summary>Downloads document <paramref name="id"/> and shows it.</summary>
        Public Sub OpenEDoc(id As Long)
            Try
                Dim ans = _EESZT.Query("DG", "EID", EESZTService.EESZTGetEID("DS", id), "ID", id)
                EESZTService.ShowHtml("eDokumentum", If(EESZTService.AnswerHtml("DG", ans), "<html><body><pre>" & Net.WebUtility.HtmlEncode(ans.ToString()) & "</pre></body></html>"), True)
            Catch ex As Exception
                NucleusApplication.ShowError("eDokumentum", ex.Message)
            End Try
        End Sub

    End Class

End Namespace
