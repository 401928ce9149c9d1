' Builds statistics reports for this form and opens them in RTF document windows. SzuresElojegyz
' checks the year and month fields and queries record keys of open main cards, limited to the
' logged-in user's practice when that is nonzero. It reads a year and month out of each key and
' lists those whose age in months matches a fixed schedule, two entries per row, merged into a
' template. The other handlers open a modal dialog, clamp a masked box's value, and display
' prepared content, optionally on landscape A4.
Imports System.ComponentModel
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus

Partial Public Class Statisztikak
    Inherits System.Windows.Forms.Form

    Private Sub SzuresElojegyz()
        Dim CurrentKarton As String
        Dim sql As String
        Dim prx As String
        Dim catList As List(Of String)

        If SZ_EV.Text = "" OrElse SZ_HO.Text = "" Then
            NucleusApplication.ShowWarrning("Az év/hónap nincs megadva!", "Az időszak megadása kötelező.", Me)
            Exit Sub
        End If
        ' A practice of 0 adds no filter, so cards from every practice are listed; otherwise the
        ' condition is appended inside the join.
        prx = IIf(NucleusApp.LoggedInUser.Praxis = 0, "", String.Format(" AND K.Prx={0}", NucleusApp.LoggedInUser.Praxis.ToString))
        sql = $"Select D.RecordKey FROM Data D INNER JOIN Kartonok K On K.Root=D.Root And D.RecordType='Szemadatok' AND K.Type like 'Törzs%' AND K.DateClose IS NULL{prx} ORDER BY D.RecordKey"
        catList = NucleusApp.DBConn.RunSqlToList(sql)

        Dim ev As Integer
        Dim sz_honap As Integer
        ' If either field is not a whole number, nothing is shown and no warning is given.
        If Integer.TryParse(SZ_EV.Text, ev) AndAlso Integer.TryParse(SZ_HO.Text, sz_honap) Then
            If sz_honap > 12 OrElse sz_honap < 1 Then
                NucleusApplication.ShowWarrning("Hibás időszak!", "A megadott hónap nem megfelelő.", Me)
                Exit Sub
            End If
            Dim RTFDoc = New Common.RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf GP.CallBack)
            Dim data_year As Integer
            Dim data_month As Integer
            Dim xpdiff As Integer
            Dim xpstr As String
            Dim ds = New DataSet
            Dim dt = New DataTable("doc")
            dt.Columns.Add("RptTitle", GetType(String))
            dt.Columns.Add("RptSubTitle", GetType(String))
            dt.Columns.Add("H1", GetType(String))
            dt.Columns.Add("H2", GetType(String))
            dt.Columns.Add("H3", GetType(String))
            dt.Columns.Add("H4", GetType(String))
            ' The single "doc" row holds the title, the period subtitle, and headers for two
            ' side-by-side name/exam column pairs.
            dt.Rows.Add("Esedékes státuszvizsgálatok", $"{SZ_EV.Text} év {SZ_HO.Text}. hónap", "Név (szül.idő)", "Vizsgálat", "Név (szül.idő)", "Vizsgálat")
            ds.Tables.Add(dt)
            dt = New DataTable("REP")
            dt.Columns.Add("C1", GetType(String))
            dt.Columns.Add("C2", GetType(String))
            dt.Columns.Add("C3", GetType(String))
            dt.Columns.Add("C4", GetType(String))
            ds.Tables.Add(dt)
            Dim tcnt As Integer = 0
            Dim telem As String = ""
            Dim tdiff As String = ""
            For Each CurrentKarton In catList
                ' Keys of 12 characters or fewer are skipped. The year is the 4 characters
                ' starting 11 from the end, and the month is the 2 characters starting 6 from the
                ' end.
                If CurrentKarton.Length > 12 Then
                    If Integer.TryParse(CurrentKarton.Substring(CurrentKarton.Length - 11, 4), data_year) AndAlso Integer.TryParse(CurrentKarton.Substring(CurrentKarton.Length - 6, 2), data_month) Then
                        ' This is the number of months from the key's date to the selected period.
                        ' For example, with period 2024/3 and key date 2023/3, the value is 1*12 +
                        ' 3 - 3 = 12, which gives "12 hónapos".
                        xpdiff = (ev - data_year) * 12 + sz_honap - data_month
                        Select Case xpdiff
                            Case 1, 2, 3, 4, 6, 9, 12, 15, 18
                                xpstr = xpdiff.ToString & " hónapos"
                            Case 24, 36, 48, 60, 72, 96, 120, 144, 168, 192
                                ' Every case here is a multiple of 12, so the division gives a
                                ' whole number, for example 36 gives "3 éves".
                                xpstr = (xpdiff / 12).ToString & " éves"
                            Case Else
                                xpstr = ""
                        End Select
                        If xpstr <> "" Then
                            ' The first match is held as the pending left half; the next match
                            ' completes the row and clears it.
                            If tcnt = 0 Then
                                telem = CurrentKarton
                                tdiff = xpstr
                                tcnt = 1
                            Else
                                dt.Rows.Add(telem, tdiff, CurrentKarton, xpstr)
                                tcnt = 0
                            End If
                        End If
                    End If
                End If
            Next
            ' With an odd number of matches, the last one gets a row of its own with a blank right
            ' half.
            If tcnt = 1 Then
                dt.Rows.Add(telem, tdiff, "", "")
            End If
            RTFDoc.HideSaveButton = True
            RTFDoc.ShowMergeDocument("R4C1.rtf", Nothing, Nothing, ds, Common.RTFDocument.Protection.Full)
        End If
    End Sub

    Private Sub OSAPXML_Click(sender As Object, e As EventArgs) Handles OSAPXML.Click
        Dim sv As New OSAP1021()
        sv.ShowDialog()
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        sv.Dispose()
    End Sub

    ''' <summary>
    ''' An empty or non-numeric value becomes 1, and values above 4 are reduced to 4. Numbers below
    ''' 1 are kept as typed.
    ''' </summary>
    Private Sub OLIG_NEV_Leave(sender As Object, e As EventArgs) Handles OLIG_NEV.Leave
        Dim olignev As MaskedTextBox = sender
        If olignev.Text = "" Then
            olignev.Text = "1"
        Else
            Dim vz As Integer
            If Integer.TryParse(olignev.Text, vz) Then
                If vz > 4 Then
                    vz = 4
                    olignev.Text = vz.ToString("0")
                End If
            Else
                olignev.Text = "1"
            End If
        End If
    End Sub

    Private Sub ShowStat(title As String, paramline As String, content As String, landscape As Boolean)
        Dim napp = NucleusApplication.NucleusApp
        Dim RTFDoc As New Common.RTFDocument(napp.GUI.DPIScale, False, False, napp.ExtCallBackHandler)
        RTFDoc.LoadContent(title, paramline, content)
        RTFDoc.Show()
        ' The landscape page size is applied after the window is shown.
        If landscape Then
            RTFDoc.SetToA4L()
        End If
        RTFDoc.HideSaveButton = True
        RTFDoc.HideMenu = True
    End Sub


End Class
