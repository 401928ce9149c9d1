Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The laboratory results of a patient: the Data rows 'Labor' (RecordKey the day, the tests in
    ''' the list LABORLIST: VIZSGALAT, ERTEK, MEGYS) as a table of tests by days, the newest first.
    ''' </summary>
    Partial Public Class LaborForm
        Inherits Form

        ''' <summary>The grid of the results.</summary>
        Public ReadOnly Property Grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}

        ''' <summary>The results of patient <paramref name="root"/>.</summary>
        Public Sub New(root As Long)
            Dim p = DataModel.Person.GetPerson(root, False)
            Text = "Laboreredmények" & If(p Is Nothing, "", " - " & p.Nev)
            Size = New Size(800, 560)
            StartPosition = FormStartPosition.CenterScreen
            Controls.Add(Grid)
            Grid.DataSource = Results(root)
        End Sub

        ''' <summary>The table of the patient's results: a row per test, a column per day ("value unit").</summary>
        Public Shared Function Results(root As Long) As DataTable
            Dim t As New DataTable
            t.Columns.Add("Vizsgálat", GetType(String))
            Dim rows = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT RecordKey, XML FROM Data WHERE RecordType='Labor' AND Root=@Root ORDER BY RecordKey DESC, ID DESC", "@Root", root)
            If rows Is Nothing Then Return t
            Dim byTest As New Dictionary(Of String, DataRow)
            For Each r As DataRow In rows.Rows
                Dim day = Convert.ToString(r("RecordKey"))
                If t.Columns.Contains(day) Then Continue For
                t.Columns.Add(day, GetType(String))
                Dim items = XmlFunctions.GetXMLAllListItems(Convert.ToString(r("XML")), "LABORLIST")
                If items Is Nothing Then Continue For
                For Each it As DataRow In items.Rows
                    Dim test = Field(it, "VIZSGALAT")
                    If test = "" Then Continue For
                    Dim row As DataRow = Nothing
                    If Not byTest.TryGetValue(test, row) Then
                        row = t.Rows.Add(test)
                        byTest(test) = row
                    End If
                    row(day) = (Field(it, "ERTEK") & " " & Field(it, "MEGYS")).Trim()
                Next
            Next
            Return t
        End Function

        Private Shared Function Field(r As DataRow, name As String) As String
            Return If(r.Table.Columns.Contains(name), Convert.ToString(r(name)), "")
        End Function

        ''' <summary>Opens the results of the patient of a card window (its ExtraID).</summary>
        Public Shared Sub OpenLaborForm(form As Form)
            If form Is Nothing Then Return
            Dim root = CLng(CallByName(form, "ExtraID", CallType.Get))
            Dim f As New LaborForm(root)
            f.Show(form)
        End Sub

    End Class

End Namespace
