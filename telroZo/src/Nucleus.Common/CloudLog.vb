Imports System.Collections.Specialized
Imports System.Net

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Usage reports to the maker's log service: each call posts a form (Type, and the values
    ''' named below) to the address in the Config row "CloudLogURL", in the background. Nothing is
    ''' sent while that row is empty; a failed post is only written to the program's log.
    ''' </summary>
    Partial Public Class CloudLog

        Private Shared Sub Send(type As String, ParamArray namesAndValues() As String)
            Dim url = NucleusApplication.NucleusApp.DBConn?.GetConfig("CloudLogURL")
            If String.IsNullOrEmpty(url) Then Return
            Dim form As New NameValueCollection From {{"Type", type}, {"Time", Now.ToString("yyyy.MM.dd HH:mm:ss")}}
            For i = 0 To namesAndValues.Length - 2 Step 2
                form.Add(namesAndValues(i), If(namesAndValues(i + 1), ""))
            Next
            Dim wc As New WebClient
            AddHandler wc.UploadValuesCompleted, Sub(s, e)
                                                     If e.Error IsNot Nothing Then NucleusApplication.NucleusApp.LogLog($"CloudLog {type}: {e.Error.Message}")
                                                     wc.Dispose()
                                                 End Sub
            Try
                wc.UploadValuesAsync(New Uri(url), "POST", form)
            Catch ex As Exception
                NucleusApplication.NucleusApp.LogLog($"CloudLog {type}: {ex.Message}")
                wc.Dispose()
            End Try
        End Sub

        ''' <summary>Reports a login of the front-end (GP, MD …) of the version on the installation (GUID).</summary>
        Public Shared Sub SendLogin(frontEnd As String, version As String, guid As String)
            Send("Login", "FrontEnd", frontEnd, "Version", version, "GUID", guid)
        End Sub

        ''' <summary>Reports a login of the provider (its OTH code) with the front-end, version and installation.</summary>
        Public Shared Sub SendLogin(oth As String, frontEnd As String, version As String, guid As String)
            Send("Login", "OTH", oth, "FrontEnd", frontEnd, "Version", version, "GUID", guid)
        End Sub

        ''' <summary>Reports the practice (its EESZT unit or provider code) that logs in to EESZT.</summary>
        Public Shared Sub SendPraxis(unitID As String)
            Send("Praxis", "Unit", unitID)
        End Sub

        ''' <summary>Reports the use of a function.</summary>
        Public Shared Sub SendFunctLog(frontEnd As String, version As String, text As String)
            Send("Funct", "FrontEnd", frontEnd, "Version", version, "Text", text)
        End Sub

        ''' <summary>Reports the licence state of the installation.</summary>
        Public Shared Sub SendLicInfo(guid As String, info As String)
            Send("Licence", "GUID", guid, "Info", info)
        End Sub

    End Class

End Namespace
