Imports System.Globalization
Imports System.IO
Imports telroZo.Common.nedReports.RtfWriter

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "Dates and age groups"

        ''' <summary>
        ''' Today's date as the program writes dates (yyyy.MM.dd), for the "Mai dátum" entry of
        ''' the text pop-ups.
        ''' </summary>
        Public Shared Function GetTodayDateString() As String
            Return Today.ToString("yyyy.MM.dd")
        End Function

        ''' <summary>
        ''' The row index of an age in the age-group tables of the statistics. Mode 1 (practice
        ''' headcount, OSAP 1021): 0: under 1, 1: 1-4, 2: 5-14, 3: 15-18, (4 is the children's
        ''' subtotal), 5: 19-24, 6: 25-34, 7: 35-44, 8: 45-54, 9: 55-64, 10: 65-74, 11: 75 and
        ''' over. Mode 2: 0: under 1, 1: 1-2, 2: 3-5, 3: 6-9, 4: 10-14, 5: 15-18, 6: 19-24,
        ''' 7: 25-34, 8: 35-59, 9: 60-64, 10: 65 and over.
        ''' </summary>
        ''' <param name="age">Age in whole years (a negative age counts as 0).</param>
        ''' <param name="mode">1 or 2, the layout of the table.</param>
        Public Shared Function GetKorcsopIdx(age As Integer, mode As Integer) As Integer
            Dim bounds As Integer(), rows As Integer()
            If mode = 2 Then
                bounds = {1, 3, 6, 10, 15, 19, 25, 35, 60, 65}
                rows = {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10}
            Else
                bounds = {1, 5, 15, 19, 25, 35, 45, 55, 65, 75}
                rows = {0, 1, 2, 3, 5, 6, 7, 8, 9, 10, 11}
            End If
            Dim i = 0
            While i < bounds.Length AndAlso age >= bounds(i)
                i += 1
            End While
            Return rows(i)
        End Function

        ''' <summary>
        ''' The week of pregnancy today from the expected date of delivery (280 days after the
        ''' start of pregnancy): the completed weeks, as text; "" when the date is missing or
        ''' not a date.
        ''' </summary>
        ''' <param name="varhSzul">The expected date of delivery (yyyy.MM.dd).</param>
        Public Shared Function CalcTerhHet(varhSzul As String) As String
            Dim due As Date
            If Not TryParseDate(varhSzul, due) Then Return ""
            Dim days = 280 - CInt((due - Today).TotalDays)
            Return (days \ 7).ToString()
        End Function

        ''' <summary>
        ''' Reads a date written as yyyy.MM.dd (a closing dot allowed), yyyyMMdd or in the
        ''' current culture.
        ''' </summary>
        Friend Shared Function TryParseDate(text As String, ByRef value As Date) As Boolean
            If String.IsNullOrWhiteSpace(text) Then Return False
            Dim s = text.Trim().TrimEnd("."c)
            Return Date.TryParseExact(s, {"yyyy.MM.dd", "yyyy.M.d", "yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, value) OrElse
                   Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, value)
        End Function

#End Region

#Region "Texts, files and links"

        ''' <summary>
        ''' The value of a labelled part of a free text such as the referral data of a cytology
        ''' request ("Kenetszám: 123"): the rest of the label's line after the label and its
        ''' colon, trimmed; "" when the label is not in the text.
        ''' </summary>
        ''' <param name="text">The text holding "label: value" lines.</param>
        ''' <param name="label">The label, e.g. "Kenetszám".</param>
        Public Shared Function GetTextDataPart(text As String, label As String) As String
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(label) Then Return ""
            Dim i = text.IndexOf(label, StringComparison.CurrentCultureIgnoreCase)
            If i < 0 Then Return ""
            Dim rest = text.Substring(i + label.Length)
            Dim eol = rest.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            If eol >= 0 Then rest = rest.Substring(0, eol)
            Return rest.TrimStart(" "c, ControlChars.Tab, ":"c, "="c).Trim()
        End Function

        ''' <summary>
        ''' Plain text as the RTF of a card's text box (in the cards' default font when one is
        ''' set), for fields that keep both the text and its RTF.
        ''' </summary>
        Public Function TextToRtf(text As String) As String
            ' Written with the RTF writer rather than through RichTextBox.Rtf, which Mono escapes wrongly.
            Dim f = If(GUI.RTBDefaultFont, Control.DefaultFont)
            Dim doc As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Default, f.Name, f.SizeInPoints)
            doc.addParagraph().AddText(If(text, ""))
            Return doc.render()
        End Function

        ''' <summary>
        ''' Opens a file with the program that the system assigns to its type.
        ''' </summary>
        Public Shared Sub OpenFileExt(fileName As String)
            If String.IsNullOrEmpty(fileName) Then Return
            Dim f = If(Path.DirectorySeparatorChar = "\"c, fileName, fileName.Replace("\"c, Path.DirectorySeparatorChar))
            StartShell(f)
        End Sub

        ''' <summary>
        ''' Opens a web address in the system's browser.
        ''' </summary>
        Public Shared Sub OpenLinkExt(url As String)
            If String.IsNullOrEmpty(url) Then Return
            StartShell(url)
        End Sub

        Private Shared Sub StartShell(target As String)
            Try
                Process.Start(New ProcessStartInfo(target) With {.UseShellExecute = True})
            Catch ex As Exception
                NucleusApp.AddLogEntry(2, $"Nem nyitható meg: {target}: {ex.Message}")
                ShowWarrning("Megnyitás", $"Nem nyitható meg:<br/>{target}<br/><br/>{ex.Message}", Nothing)
            End Try
        End Sub

#End Region

    End Class

End Namespace
