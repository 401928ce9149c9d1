' The calendar window's one piece of state is the day picked in the month control. RefreshDay
' reloads that day's events from the PraxisCalendar and then the traffic log, and both the add and
' delete buttons call it again after changing the calendar. Each event item keeps its calendar ID
' in its Tag, and each log item keeps its card's Root; DeleteEvent and CallPatient read these
' back.
Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The calendar window (NucleusApp.AppForms.Naptar): a month to pick a day, the day's events
    ''' of the practice calendar (add, delete) and the day's patient traffic log (the cards opened
    ''' that day, Kartonok.DateOpen). With a patient-caller address the selected patient of the log
    ''' can be called in.
    ''' </summary>
    Partial Public Class NaptarForm
        Inherits Form

        Private ReadOnly _behivo As String
        Private ReadOnly _cal As PraxisCalendar
        Private ReadOnly _month As New MonthCalendar With {.Dock = DockStyle.Left, .MaxSelectionCount = 1}
        Private ReadOnly _events As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        Private ReadOnly _log As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        Private ReadOnly _time As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True, .Width = 70}
        Private ReadOnly _len As New NumericUpDown With {.Maximum = 600, .Increment = 5, .Width = 60}
        Private ReadOnly _subject As New TextBox With {.Width = 300}

        ''' <summary>The calendar of the user's doctor (all events when ACLs are off); behivo is the patient caller's address ("" or Nothing = none).</summary>
        Public Sub New(Optional behivo As String = Nothing)
            ' Nothing becomes "" so that the check below and the later string join in CallPatient
            ' both work on a string.
            _behivo = If(behivo, "")
            Dim app = NucleusApplication.NucleusApp
            ' Only with ACLs on is the calendar limited to the logged-in doctor's stamp number;
            ' with ACLs off, or with no user or doctor info, Nothing is passed.
            _cal = New PraxisCalendar(If(app.UseACLs, app.LoggedInUser?.OrvosInfo?.PecsetSzam, Nothing))
            Text = "Naptár"
            Size = New Size(900, 600)
            StartPosition = FormStartPosition.CenterScreen
            _events.Columns.Add("Időpont", 110) : _events.Columns.Add("Perc", 50) : _events.Columns.Add("Esemény", 400) : _events.Columns.Add("Beteg", 200)
            _log.Columns.Add("Beteg", 300) : _log.Columns.Add("Karton", 150)
            Dim add As New Button With {.Text = "Új esemény", .AutoSize = True}
            Dim del As New Button With {.Text = "Törlés", .AutoSize = True}
            AddHandler add.Click, AddressOf AddEvent
            AddHandler del.Click, AddressOf DeleteEvent
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34}
            bar.Controls.AddRange(New Control() {_time, _len, _subject, add, del})
            Dim evBox As New GroupBox With {.Text = "Események", .Dock = DockStyle.Fill}
            ' The Fill list is added before the Bottom bar because WinForms docks the last-added
            ' control first; in the other order the list would cover the bar.
            evBox.Controls.Add(_events) : evBox.Controls.Add(bar)
            Dim logBox As New GroupBox With {.Text = "Forgalmi napló", .Dock = DockStyle.Bottom, .Height = 220}
            logBox.Controls.Add(_log)
            If _behivo <> "" Then
                Dim hiv As New Button With {.Text = "Beteg behívása", .Dock = DockStyle.Bottom}
                AddHandler hiv.Click, AddressOf CallPatient
                logBox.Controls.Add(hiv)
            End If
            Dim right As New Panel With {.Dock = DockStyle.Fill}
            right.Controls.Add(evBox) : right.Controls.Add(logBox)
            ' The same docking order applies here: the month docks left first, and the panel fills
            ' what is left.
            Controls.Add(right) : Controls.Add(_month)
            AddHandler _month.DateSelected, Sub() RefreshDay()
            RefreshDay()
        End Sub

        Private ReadOnly Property Day As Date
            Get
                Return _month.SelectionStart.Date
            End Get
        End Property

        Private Sub RefreshDay()
            _events.Items.Clear()
            ' The range runs from the picked day's midnight to the next midnight.
            Dim t = _cal.GetEvents(Day, Day.AddDays(1))
            If t IsNot Nothing Then
                For Each r As DataRow In t.Rows
                    Dim d = CDate(r("EventDate")), len = CInt(r("Duration"))
                    ' A Root that is null or not positive means no patient is linked. Otherwise
                    ' the patient's RecordKey is read from the SzemAdatok row, with one query per
                    ' event.
                    Dim beteg = If(IsDBNull(r("Root")) OrElse CLng(r("Root")) <= 0, Nothing, NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar("SELECT RecordKey FROM Data WHERE Root=@Root AND RecordType='SzemAdatok'", "@Root", r("Root")))
                    ' A zero-length event at midnight shows as "egész nap". This is exactly what
                    ' AddEvent stores when the length is 0.
                    _events.Items.Add(New ListViewItem({If(len = 0 AndAlso d.TimeOfDay = TimeSpan.Zero, "egész nap", d.ToString("HH:mm")), len.ToString(), CStr(If(IsDBNull(r("Subject")), "", r("Subject"))),
                                                        If(beteg Is Nothing OrElse IsDBNull(beteg), "", CStr(beteg))}) With {.Tag = CLng(r("ID"))})
                Next
            End If
            RefreshForgNaplo()
        End Sub

        ''' <summary>Reloads the traffic log of the shown day (after a new card was saved).</summary>
        Public Sub RefreshForgNaplo()
            _log.Items.Clear()
            Dim app = NucleusApplication.NucleusApp
            Dim sql = "SELECT k.Root, k.Type, d.RecordKey FROM Kartonok k LEFT JOIN Data d ON d.Root=k.Root AND d.RecordType='SzemAdatok' WHERE k.DateOpen=@Day"
            ' @Prx is always passed but is used only when GroupPrx adds this filter.
            If app.GroupPrx Then sql &= " AND k.Prx=@Prx"
            ' DateOpen is matched against the day as yyyyMMdd text. Because of the left join, a
            ' card with no SzemAdatok row still appears, with an empty patient name.
            Dim t = app.DBConn.DBClient.RunSqlToTable(sql & " ORDER BY k.ID", "@Day", Day.ToString("yyyyMMdd"), "@Prx", app.LoggedInUser.Praxis)
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                _log.Items.Add(New ListViewItem({CStr(If(IsDBNull(r("RecordKey")), "", r("RecordKey"))), CStr(r("Type"))}) With {.Tag = CLng(r("Root"))})
            Next
        End Sub

        Private Sub AddEvent(sender As Object, e As EventArgs)
            If _subject.Text.Trim() = "" Then Return
            ' Length 0 ignores the time picker and stores the day at midnight, as an all-day
            ' event. Otherwise, for example, 09:30 with 20 minutes gives that day at 09:30.
            Dim at = If(_len.Value = 0, Day, Day.Add(_time.Value.TimeOfDay))
            ' The date is rebuilt with zero seconds because the picker's time of day carries the
            ' seconds of the moment it was set.
            _cal.AddEvent(New Date(at.Year, at.Month, at.Day, at.Hour, at.Minute, 0), CInt(_len.Value), _subject.Text.Trim())
            _subject.Clear()
            RefreshDay()
        End Sub

        Private Sub DeleteEvent(sender As Object, e As EventArgs)
            ' Only the first selected event is deleted.
            If _events.SelectedItems.Count = 0 Then Return
            If Not NucleusApplication.ShowYesNoQuestion("Naptár", "Törli a kijelölt eseményt?", Me) Then Return
            _cal.DeleteEvent(CLng(_events.SelectedItems(0).Tag))
            RefreshDay()
        End Sub

        ''' <summary>Asks the patient caller to call the selected patient of the log (by register number).</summary>
        Private Sub CallPatient(sender As Object, e As EventArgs)
            If _log.SelectedItems.Count = 0 Then Return
            Dim app = NucleusApplication.NucleusApp
            ' This takes the card's data row whose XML mentions REGISZTERSZAM. The register number
            ' comes from the root element's attribute, or "" when that row or attribute is
            ' missing.
            Dim xml = app.DBConn.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND XML LIKE '%REGISZTERSZAM=%'", "@Root", CLng(_log.SelectedItems(0).Tag))
            Dim reg = ""
            If xml IsNot Nothing AndAlso Not IsDBNull(xml) Then reg = If(CStr(XElement.Parse(CStr(xml)).Attribute("REGISZTERSZAM")), "")
            ' _behivo is joined directly before "callnext", so it must carry its own trailing
            ' separator. The array gives the doctor's stamp, the register number and "0" for the
            ' three placeholders.
            WebFunctions.AsyncGet("Új paciens hívása", _behivo & "callnext?stamp={0}&patientid={1}&nextpatientid={2}", True, {app.LoggedInUser.OrvosInfo.PecsetSzam, reg, "0"})
        End Sub

    End Class

End Namespace
