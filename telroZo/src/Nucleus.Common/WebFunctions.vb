Imports System.Net

Namespace telroZo.Nucleus.Common

    ''' <summary>Calls of outside web services (the patient caller) that the program does not wait for.</summary>
    Partial Public Class WebFunctions

        ''' <summary>
        ''' Sends a GET to the address made of urlFormat and the (URL-encoded) values, in the
        ''' background. With showResult a desktop alert titled title tells whether it succeeded.
        ''' </summary>
        Public Shared Sub AsyncGet(title As String, urlFormat As String, showResult As Boolean, values As Object())
            Dim url = String.Format(urlFormat, values.Select(Function(v) CObj(Uri.EscapeDataString(CStr(If(v, ""))))).ToArray())
            Dim wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
            AddHandler wc.DownloadStringCompleted,
                Sub(s, e)
                    wc.Dispose()
                    If e.Error IsNot Nothing Then
                        NucleusApplication.NucleusApp.LogLog($"{title}: {url} {e.Error.Message}")
                        If showResult Then NucleusApplication.ShowDesktopAlert($"{title}: sikertelen ({e.Error.Message})", NucleusApplication.AlertImage.Err)
                    ElseIf showResult Then
                        NucleusApplication.ShowDesktopAlert($"{title}: rendben", NucleusApplication.AlertImage.Ok)
                    End If
                End Sub
            wc.DownloadStringAsync(New Uri(url))
        End Sub

    End Class

End Namespace
