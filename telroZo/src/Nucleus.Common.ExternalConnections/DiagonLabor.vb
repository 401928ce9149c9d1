' Fetches lab results for the chosen start day from the configured DIAGON address and hands the
' answer's lines to the inherited SaveLabor, logging how many records it saved.
Imports System.Net
Imports System.Text

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' Downloads lab results from the DIAGON laboratory system: an HTTP GET of
    ''' "address?from=yyyy.MM.dd" (address: Config 'DiagonLaborURL') answers result lines
    ''' "TAJ;yyyy.MM.dd;test;value;unit", stored as 'Labor' records like the FőnixWeb loader's.
    ''' </summary>
    Partial Public Class DiagonLabor
        Inherits LeletImport

        ''' <summary>
        ''' The picker's format matches the "from" parameter that Download sends.
        ''' </summary>
        Private ReadOnly _From As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy.MM.dd", .Width = 110}

        ''' <summary>The download window.</summary>
        Public Sub New()
            Text = "Laboradatok letöltése (DIAGON)"
            Dim dl As New Button With {.Text = "Letöltés", .AutoSize = True}
            ' Starts a week before today.
            _From.Value = Date.Today.AddDays(-7)
            Bar.Controls.AddRange({New Label With {.Text = "Leletek ettől:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, _From, dl})
            AddHandler dl.Click, AddressOf Download
        End Sub

        Private Sub Download(sender As Object, e As EventArgs)
            Dim address = NucleusApplication.NucleusApp.DBConn.GetConfig("DiagonLaborURL").Trim()
            If address = "" Then
                NucleusApplication.ShowWarrning(Text, "Nincs beállítva a DIAGON laborrendszer címe (DiagonLaborURL)!", Me)
                Return
            End If
            Try
                Using wc As New WebClient With {.Encoding = Encoding.UTF8}
                    ' Uses "&" when the configured address already holds a query, so "x?key=1"
                    ' becomes "x?key=1&from=" followed by the picked day.
                    Dim body = wc.DownloadString(address & If(address.Contains("?"), "&", "?") & "from=" & _From.Value.ToString("yyyy.MM.dd"))
                    ' vbCrLf is listed before vbLf so Windows line ends are split whole and no CR
                    ' is left on a line; blank lines are dropped.
                    Log($"{SaveLabor(body.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))} leletrekord mentve.")
                End Using
            Catch ex As Exception
                ' Any failure of the download or of saving ends up in this one message.
                NucleusApplication.ShowError(Text, "A laborrendszer nem érhető el: " & ex.Message, Me)
            End Try
        End Sub

    End Class

End Namespace
