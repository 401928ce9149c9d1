Imports System.Net

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' The client of the eRad radiology interface (Config "eRad IFACE", an HTTP address):
    ''' GET address?cmd=study&amp;accn=exam id answers "yyyyMMdd HHmm&lt;tab&gt;study UID" ("" when
    ''' not found); GET address?cmd=report&amp;uid=study UID answers
    ''' &lt;Report UID="" Status="" Doctor=""&gt;&lt;ObservationResult/&gt;&lt;Impression/&gt;&lt;/Report&gt;.
    ''' </summary>
    Partial Public Class eRadConn

        Private ReadOnly _url As String

        ''' <summary>A client of the interface at the address.</summary>
        Public Sub New(url As String)
            _url = url
        End Sub

        Private Function [Get](query As String) As String
            Try
                Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
                    Return wc.DownloadString(_url & If(_url.Contains("?"), "&", "?") & query)
                End Using
            Catch ex As WebException
                NucleusApplication.NucleusApp.LogLog($"eRad {_url}: {ex.Message}")
                Return ""
            End Try
        End Function

        ''' <summary>The exam's date and time and study UID, separated by a tab; "" when not found.</summary>
        Public Function GetStudyDateAndUID(examID As String) As String
            Return [Get]("cmd=study&accn=" & Uri.EscapeDataString(If(examID, ""))).Trim()
        End Function

        ''' <summary>The report of the study; UID "" when there is none.</summary>
        Public Function GetReport(studyUID As String) As eRadLelet
            Dim res As New eRadLelet
            If String.IsNullOrEmpty(studyUID) Then Return res
            Dim text = [Get]("cmd=report&uid=" & Uri.EscapeDataString(studyUID))
            If text.Trim() = "" Then Return res
            Try
                Dim x = XElement.Parse(text)
                res.UID = If(CStr(x.Attribute("UID")), "")
                res.Status = If(CStr(x.Attribute("Status")), "")
                res.Doctor = If(CStr(x.Attribute("Doctor")), "")
                res.ObservationResult = If(CStr(x.Element("ObservationResult")), "")
                res.Impression = If(CStr(x.Element("Impression")), "")
            Catch ex As Xml.XmlException
                NucleusApplication.NucleusApp.LogLog($"eRad report {studyUID}: {ex.Message}")
            End Try
            Return res
        End Function

    End Class

End Namespace
