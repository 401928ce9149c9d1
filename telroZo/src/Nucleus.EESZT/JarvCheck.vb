' Recording a rapid test always uses the TAJ currently in the panel's term box, whether it was
' typed in or filled in by the patient search, and whether or not it has been searched. A query
' panel runs the "JQ" query on that TAJ. The patient button goes through AskPatient, which asks
' the program for a patient and searches for them. SaveRAT stores the test as a Data record,
' queues task RT for its ID and starts the queue when the EESZT connection checks out.
Imports telroZo.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The epidemiological (CoVid) test results of a patient in EESZT; in recording mode the
    ''' practice's own rapid antigen test is also recorded (Data 'RAT' record) and queued for
    ''' sending (task RT). The patient button raises <see cref="SearchForPatient"/>.
    ''' </summary>
    Public Class JarvCheck
        Inherits Form

        Private ReadOnly _EESZT As EESZTService
        Private ReadOnly _Panel As QueryPanel
        Private ReadOnly _Eredm As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
        Private ReadOnly _Datum As New DateTimePicker With {.Width = 160}

        ''' <summary>Asks the program for a patient.</summary>
        Public Event SearchForPatient As EventHandler

        ''' <summary>A window titled <paramref name="title"/>; <paramref name="createRes"/> also records a rapid test.</summary>
        Public Sub New(title As String, createRes As Boolean, eeszt As EESZTService)
            _EESZT = eeszt
            Text = title
            Size = New Size(800, 500)
            StartPosition = FormStartPosition.CenterParent
            _Panel = New QueryPanel(eeszt, "JQ", "TAJ:", True)
            AddHandler _Panel.PatientClicked, AddressOf AskPatient
            Controls.Add(_Panel)
            If createRes Then
                _Eredm.Items.AddRange({"Negatív", "Pozitív"})
                _Eredm.SelectedIndex = 0
                Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34}
                Dim save As New Button With {.Text = "Gyorsteszt rögzítése", .AutoSize = True}
                AddHandler save.Click, AddressOf SaveRAT
                bar.Controls.AddRange({New Label With {.Text = "Eredmény:", .AutoSize = True}, _Eredm, _Datum, save})
                Controls.Add(bar)
            End If
        End Sub

        ''' <summary>
        ''' Handlers answer by setting Content or Cancel on the same event args, so the object is
        ''' read back after RaiseEvent returns; a search runs only when they supply a Person and do
        ''' not cancel.
        ''' </summary>
        Private Sub AskPatient(sender As Object, e As EventArgs)
            Dim ne As New nedEventArgs(EventTypes.ButtonClick)
            RaiseEvent SearchForPatient(Me, ne)
            Dim p = TryCast(ne.Content, Person)
            If ne.Cancel OrElse p Is Nothing Then Return
            _Panel.Term = p.TAJ
            _Panel.Search()
        End Sub

        Private Sub SaveRAT(sender As Object, e As EventArgs)
            Dim app = NucleusApplication.NucleusApp
            ' A root of zero or below means the term matched no patient, so no test is recorded.
            Dim root = Person.GetID(_Panel.Term)
            If root <= 0 Then
                NucleusApplication.ShowWarrning(Text, "Válassza ki a pácienst (TAJ)!", Me)
                Return
            End If
            Dim rec As New XElement("Record", New XAttribute("DATUM", _Datum.Value.ToString("yyyy.MM.dd")), New XAttribute("EREDMENY", _Eredm.Text),
                                    New XAttribute("TAJ", _Panel.Term), New XAttribute("PRAXIS", app.LoggedInUser.Praxis))
            ' The key is the day as yyyy.MM.dd, which sorts by date as plain text; the rapid test
            ' list relies on this for newest-first order. Root and parent are both the patient.
            Dim id = app.DBConn.RunSqlAddRecord("RAT", 1, _Datum.Value.ToString("yyyy.MM.dd"), root, root, rec.ToString(SaveOptions.DisableFormatting))
            ' If the insert fails, the method returns silently: nothing is queued and no message
            ' is shown.
            If id <= 0 Then Return
            EESZTService.QueueTask("RT", id, app.LoggedInUser.Praxis)
            ' If the connection check fails, the task stays queued for a later run, and the
            ' message below is shown anyway.
            If EESZTFunctions.IsEESZTOK(_EESZT, False, Me, False) Then _EESZT.ProcessTasks()
            NucleusApplication.ShowInfo(Text, "A gyorsteszt eredménye rögzítve, beküldése elindult.", Me)
        End Sub

    End Class

End Namespace
