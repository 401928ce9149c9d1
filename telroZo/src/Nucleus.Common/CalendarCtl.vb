Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A date picker popup for a date field: a month calendar and, for the chosen day, the day's
    ''' time slots (of the given length, 7:00–19:00) with the calendar's events (table Naptar) beside
    ''' them. Picking a day (double click on the month) writes "yyyy.MM.dd" into
    ''' <see cref="TargetCtr"/>; picking a slot writes "yyyy.MM.dd HH:mm".
    ''' </summary>
    Partial Public Class CalendarCtl
        Inherits UserControl

        ''' <summary>The field the picked date is written into.</summary>
        Public Property TargetCtr As Control
        ''' <summary>The calendar shown (the practice calendar the callers pass).</summary>
        Public ReadOnly Property Calendar As Object

        Private ReadOnly _slot As Integer
        Private ReadOnly _reference As Date?
        Private ReadOnly _month As New MonthCalendar With {.Dock = DockStyle.Left, .MaxSelectionCount = 1}
        Private ReadOnly _day As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        Private ReadOnly _title As New Label With {.Dock = DockStyle.Top, .Height = 18}

        ''' <summary>A picker over a calendar.</summary>
        ''' <param name="calendar">The practice calendar.</param>
        ''' <param name="slotMinutes">The length of a time slot in minutes.</param>
        Public Sub New(calendar As Object, slotMinutes As Integer)
            Me.Calendar = calendar
            _slot = If(slotMinutes > 0, slotMinutes, 15)
            Size = New Size(520, 200)
            _day.Columns.Add("Idő", 50)
            _day.Columns.Add("Esemény", 200)
            Controls.Add(_day)
            Controls.Add(_title)
            Controls.Add(_month)
            AddHandler _month.DateSelected, Sub() UpdateEventsList()
            AddHandler _month.DoubleClick, Sub() Pick(_month.SelectionStart.ToString("yyyy.MM.dd"))
            AddHandler _day.ItemActivate, Sub() Pick(_month.SelectionStart.ToString("yyyy.MM.dd") & " " & _day.SelectedItems(0).Text)
        End Sub

        ''' <summary>A picker whose days are counted from a reference date (e.g. the record's creation).</summary>
        ''' <param name="reference">The date the days are counted from.</param>
        ''' <param name="calendar">The practice calendar.</param>
        ''' <param name="slotMinutes">The length of a time slot in minutes.</param>
        Public Sub New(reference As Date, calendar As Object, slotMinutes As Integer)
            Me.New(calendar, slotMinutes)
            _reference = reference.Date
            _month.BoldedDates = {reference.Date}
        End Sub

        ''' <summary>Shows the month of a day and selects it.</summary>
        Public Sub SetDate(day As Date)
            _month.SetDate(day.Date)
        End Sub

        ''' <summary>Lists the selected day's time slots with the events of the calendar starting in each.</summary>
        Public Sub UpdateEventsList()
            Dim d = _month.SelectionStart.Date
            _title.Text = d.ToString("yyyy.MM.dd dddd") & If(_reference.HasValue, String.Format(" (+{0} nap)", (d - _reference.Value).Days), "")
            Dim events = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable("SELECT EventDate, Subject FROM Naptar WHERE EventDate >= @From AND EventDate < @To ORDER BY EventDate", "@From", d, "@To", d.AddDays(1))
            _day.BeginUpdate()
            _day.Items.Clear()
            Dim t = d.AddHours(7)
            While t < d.AddHours(19)
                Dim tEnd = t.AddMinutes(_slot)
                Dim subj = If(events Is Nothing, "", String.Join("; ", events.Rows.Cast(Of DataRow)().
                    Where(Function(r) CDate(r(0)) >= t AndAlso CDate(r(0)) < tEnd).Select(Function(r) If(IsDBNull(r(1)), "", CStr(r(1))))))
                _day.Items.Add(New ListViewItem({t.ToString("HH:mm"), subj}) With {.BackColor = If(subj = "", _day.BackColor, Color.MistyRose)})
                t = tEnd
            End While
            _day.EndUpdate()
        End Sub

        Private Sub Pick(value As String)
            If TargetCtr IsNot Nothing Then TargetCtr.Text = value
            FieldHistoryCtl.ClosePopup(Me)
        End Sub

    End Class

End Namespace
