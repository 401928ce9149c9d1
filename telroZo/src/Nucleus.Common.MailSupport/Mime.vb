Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace telroZo.Nucleus.Common.MailSupport

    ''' <summary>The header fields of a received message that the communicator reads.</summary>
    Public Class MailHeader
        ''' <summary>The sender's address (without name and angle brackets).</summary>
        Public Property From As String = ""
        ''' <summary>The subject, encoded words decoded.</summary>
        Public Property Subject As String = ""
        ''' <summary>The sending time in local time (the time of reading when the message gives none).</summary>
        Public Property [Date] As Date
        ''' <summary>The multipart boundary (without the leading dashes); Nothing when the message is not multipart.</summary>
        Public Property Boundary As String
    End Class

    ''' <summary>The header fields of one part of a multipart message that the communicator reads.</summary>
    Public Class MailPart
        ''' <summary>The name parameter of Content-Type ("" if none).</summary>
        Public Property Name As String = ""
        ''' <summary>The filename parameter of Content-Disposition ("" if none).</summary>
        Public Property FileName As String = ""
    End Class

    ''' <summary>MIME header decoding (RFC 2045-2047, 2231, 5322).</summary>
    Public NotInheritable Class Mime

        Private Shared ReadOnly EncodedWord As New Regex("=\?([^?]+)\?([BbQq])\?([^?]*)\?=(\s+(?==\?))?")

        ''' <summary>Decodes RFC 2047 encoded words ("=?utf-8?B?...?=", "=?iso-8859-2?Q?...?=") in a header value.</summary>
        Public Shared Function DecodeEncodedWords(text As String) As String
            If text Is Nothing Then Return ""
            Return EncodedWord.Replace(text,
                Function(m)
                    Try
                        Dim enc = GetEncoding(m.Groups(1).Value)
                        If m.Groups(2).Value.ToUpperInvariant() = "B" Then
                            Return enc.GetString(Convert.FromBase64String(m.Groups(3).Value))
                        End If
                        Return enc.GetString(QDecode(m.Groups(3).Value.Replace("_", " ")))
                    Catch ex As Exception
                        Return m.Value
                    End Try
                End Function)
        End Function

        ''' <summary>The fields of a header block, unfolded, as (lower-case name, value) in their order.</summary>
        Friend Shared Function HeaderFields(header As String) As List(Of KeyValuePair(Of String, String))
            Dim result As New List(Of KeyValuePair(Of String, String))
            Dim unfolded = Regex.Replace(If(header, ""), "\r?\n[ \t]", " ")
            For Each line In unfolded.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                Dim colon = line.IndexOf(":"c)
                If colon > 0 Then
                    result.Add(New KeyValuePair(Of String, String)(line.Substring(0, colon).Trim().ToLowerInvariant(), line.Substring(colon + 1).Trim()))
                End If
            Next
            Return result
        End Function

        ''' <summary>The address of an address field: the part in angle brackets, or the whole.</summary>
        Friend Shared Function Address(value As String) As String
            Dim m = Regex.Match(value, "<([^>]*)>")
            If m.Success Then Return m.Groups(1).Value.Trim()
            Return Regex.Replace(value, "\([^)]*\)", "").Trim()
        End Function

        ''' <summary>
        ''' A parameter of a structured field ("application/pdf; name=""a.pdf""") unquoted and decoded,
        ''' also in the RFC 2231 form (name*=utf-8''a%20b.pdf); Nothing when absent.
        ''' </summary>
        Friend Shared Function Parameter(value As String, name As String) As String
            Dim m = Regex.Match(value, ";\s*" & Regex.Escape(name) & "\*\s*=\s*""?([^'""]*)'[^']*'([^;""]*)", RegexOptions.IgnoreCase)
            If m.Success Then
                Try
                    Return GetEncoding(m.Groups(1).Value).GetString(PercentDecode(m.Groups(2).Value.Trim()))
                Catch ex As Exception
                    Return m.Groups(2).Value.Trim()
                End Try
            End If
            m = Regex.Match(value, ";\s*" & Regex.Escape(name) & "\s*=\s*(""(?:[^""\\]|\\.)*""|[^;\s]*)", RegexOptions.IgnoreCase)
            If Not m.Success Then Return Nothing
            Dim v = m.Groups(1).Value
            If v.StartsWith("""") Then v = Regex.Replace(v.Substring(1, v.Length - 2), "\\(.)", "$1")
            Return DecodeEncodedWords(v)
        End Function

        ''' <summary>An RFC 5322 date ("Tue, 1 Dec 2026 10:00:00 +0100 (CET)") in local time; Date.MinValue if unreadable.</summary>
        Friend Shared Function ParseDate(value As String) As Date
            Dim v = Regex.Replace(value, "\([^)]*\)", "").Trim()
            If v.Contains(",") Then v = v.Substring(v.IndexOf(","c) + 1).Trim()
            v = Regex.Replace(v, "\s+", " ")
            Dim zone = Regex.Match(v, "\s([+-])(\d\d)(\d\d)$")
            If zone.Success Then
                v = v.Substring(0, zone.Index) & " " & zone.Groups(1).Value & zone.Groups(2).Value & ":" & zone.Groups(3).Value
            Else
                v = Regex.Replace(v, "\s(UT|GMT|Z)$", " +00:00")
            End If
            Dim result As DateTimeOffset
            If DateTimeOffset.TryParseExact(v, {"d MMM yyyy H:mm:ss zzz", "d MMM yyyy H:mm zzz"}, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
                Return result.LocalDateTime
            End If
            Return Date.MinValue
        End Function

        Private Shared Function GetEncoding(charset As String) As Encoding
            Try
                Return Encoding.GetEncoding(charset.Trim())
            Catch ex As Exception
                Return Encoding.UTF8
            End Try
        End Function

        Private Shared Function QDecode(text As String) As Byte()
            Dim bytes As New List(Of Byte)
            Dim i = 0
            Do While i < text.Length
                If text(i) = "="c AndAlso i + 2 < text.Length AndAlso Uri.IsHexDigit(text(i + 1)) AndAlso Uri.IsHexDigit(text(i + 2)) Then
                    bytes.Add(Convert.ToByte(text.Substring(i + 1, 2), 16))
                    i += 3
                Else
                    bytes.AddRange(Encoding.UTF8.GetBytes(text(i)))
                    i += 1
                End If
            Loop
            Return bytes.ToArray()
        End Function

        Private Shared Function PercentDecode(text As String) As Byte()
            Return QDecode(text.Replace("=", "%3D").Replace("%", "="))
        End Function
    End Class

End Namespace
