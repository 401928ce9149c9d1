Imports System.IO
Imports System.Text
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' The FőnixWeb lab result loader: reads result files (text, one result a line:
    ''' "TAJ;yyyy.MM.dd;test;value;unit", UTF-8) and stores each patient's results of a day as one
    ''' 'Labor' record (Root the patient, RecordKey the day, list LABORLIST with VIZSGALAT, ERTEK,
    ''' MEGYS), as the front-ends' own lab import does.
    ''' </summary>
    Partial Public Class LeletImport
        Inherits Form

        ''' <summary>The log of the load.</summary>
        Protected ReadOnly LogBox As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical}
        ''' <summary>The button bar.</summary>
        Protected ReadOnly Bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}

        ''' <summary>The loader window.</summary>
        Public Sub New()
            Text = "FőnixWeb leletbetöltő"
            Size = New Size(640, 420)
            StartPosition = FormStartPosition.CenterParent
            Controls.Add(LogBox)
            Controls.Add(Bar)
            If Me.GetType() Is GetType(LeletImport) Then
                Dim open As New Button With {.Text = "Leletfájlok betöltése...", .AutoSize = True}
                AddHandler open.Click, AddressOf OpenFiles
                Bar.Controls.Add(open)
            End If
        End Sub

        Private Sub OpenFiles(sender As Object, e As EventArgs)
            Using dlg As New OpenFileDialog With {.Multiselect = True, .Filter = "Leletfájlok (*.txt;*.csv)|*.txt;*.csv|Minden fájl|*.*"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                For Each f In dlg.FileNames
                    Dim n = SaveLabor(File.ReadAllLines(f, Encoding.UTF8))
                    Log($"{Path.GetFileName(f)}: {n} leletrekord mentve.")
                Next
            End Using
        End Sub

        ''' <summary>Adds a line to the log.</summary>
        Protected Sub Log(text As String)
            LogBox.AppendText(text & vbCrLf)
        End Sub

        ''' <summary>
        ''' Stores result lines "TAJ;yyyy.MM.dd;test;value;unit" as 'Labor' records, one per
        ''' patient and day; lines of an unknown TAJ or with a bad date are left out (logged).
        ''' Returns the number of records written.
        ''' </summary>
        Public Function SaveLabor(lines As IEnumerable(Of String)) As Integer
            Dim groups As New Dictionary(Of String, DataTable)
            Dim roots As New Dictionary(Of String, Long)
            For Each line In lines
                Dim p = line.Split(";"c)
                If p.Length < 4 Then Continue For
                Dim taj = p(0).Replace(" ", "").Replace("-", "").Trim()
                Dim d As Date
                If Not Date.TryParse(p(1).Trim(), Globalization.CultureInfo.GetCultureInfo("hu-HU"), Globalization.DateTimeStyles.None, d) Then Continue For
                If Not roots.ContainsKey(taj) Then roots(taj) = Person.GetID(taj)
                If roots(taj) <= 0 Then
                    Log($"Ismeretlen TAJ szám: {taj}")
                    Continue For
                End If
                Dim key = $"{roots(taj)}|{d:yyyy.MM.dd}"
                If Not groups.ContainsKey(key) Then
                    Dim t As New DataTable
                    t.Columns.Add("VIZSGALAT", GetType(String))
                    t.Columns.Add("ERTEK", GetType(String))
                    t.Columns.Add("MEGYS", GetType(String))
                    groups(key) = t
                End If
                groups(key).Rows.Add(p(2).Trim(), p(3).Trim(), If(p.Length > 4, p(4).Trim(), ""))
            Next
            Dim n = 0
            For Each g In groups
                Dim k = g.Key.Split("|"c)
                If NucleusApplication.NucleusApp.DBConn.RunSqlAddRecord("Labor", 1, k(1), CLng(k(0)), 0, XmlFunctions.CreateXMLListFromDataTable(g.Value, "LABORLIST")) > 0 Then n += 1
            Next
            Return n
        End Function

    End Class

End Namespace
