' Shows one patient's calendar events in a dialog and lets the user add or delete them through a
' PraxisCalendar built for the given doctor. The constructor builds the list and the bottom bar,
' titles the window, and then calls LoadEvents. AddEvent and DeleteEvent each change the calendar
' and then call LoadEvents again, so the list is always rebuilt from the calendar rather than
' edited in place. Each list item's Tag holds the event ID that DeleteEvent passes back.
Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A patient's events in the practice calendar (from today on, and the past ones below), with
    ''' a new event for the patient and deletion.
    ''' </summary>
    Partial Public Class BetegCalendar
        Inherits Form

        Private ReadOnly _root As Long
        Private ReadOnly _cal As PraxisCalendar
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        Private ReadOnly _date As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy.MM.dd HH:mm", .Width = 140}
        Private ReadOnly _subject As New TextBox With {.Width = 300}

        ''' <summary>The events of the patient (root) in the calendar of the doctor (stamp number; Nothing = all).</summary>
        Public Sub New(root As Long, orvos As String)
            _root = root
            _cal = New PraxisCalendar(orvos)
            ' The title suffix is the RecordKey of the patient's SzemAdatok record; with no such
            ' row or a DBNull value the title stays plain "Beteg naptára".
            Dim name = NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar("SELECT RecordKey FROM Data WHERE Root=@Root AND RecordType='SzemAdatok'", "@Root", root)
            Text = "Beteg naptára" & If(name Is Nothing OrElse IsDBNull(name), "", " - " & CStr(name))
            Size = New Size(640, 420)
            StartPosition = FormStartPosition.CenterParent
            _list.Columns.Add("Időpont", 120) : _list.Columns.Add("Esemény", 460)
            Dim add As New Button With {.Text = "Új esemény", .AutoSize = True}
            Dim del As New Button With {.Text = "Törlés", .AutoSize = True}
            ' Closing needs no handler, because the OK DialogResult and AcceptButton close the
            ' form on a click or on Enter.
            Dim ok As New Button With {.Text = "Bezár", .AutoSize = True, .DialogResult = DialogResult.OK}
            AddHandler add.Click, AddressOf AddEvent
            AddHandler del.Click, AddressOf DeleteEvent
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34}
            bar.Controls.AddRange(New Control() {_date, _subject, add, del, ok})
            Controls.Add(_list) : Controls.Add(bar)
            AcceptButton = ok
            LoadEvents()
        End Sub

        Private Sub LoadEvents()
            _list.Items.Clear()
            ' The 1900–9999 range asks for every event of the patient; a Nothing result leaves the
            ' list empty, since it was cleared first.
            Dim t = _cal.GetEvents(New Date(1900, 1, 1), New Date(9999, 1, 1), _root)
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                ' Rows with Status 1 are drawn in grey, all others in normal window text.
                Dim past = CInt(r("Status")) = 1
                _list.Items.Add(New ListViewItem({CDate(r("EventDate")).ToString("yyyy.MM.dd HH:mm"), CStr(If(IsDBNull(r("Subject")), "", r("Subject")))}) With {
                                .Tag = CLng(r("ID")), .ForeColor = If(past, SystemColors.GrayText, SystemColors.WindowText)})
            Next
        End Sub

        Private Sub AddEvent(sender As Object, e As EventArgs)
            ' A blank subject is ignored without a message; otherwise the trimmed subject is saved
            ' at the picker's date, the box is cleared and the list reloaded.
            If _subject.Text.Trim() = "" Then Return
            _cal.AddEvent(_date.Value, 0, _subject.Text.Trim(), _root)
            _subject.Clear()
            LoadEvents()
        End Sub

        Private Sub DeleteEvent(sender As Object, e As EventArgs)
            If _list.SelectedItems.Count = 0 Then Return
            If Not NucleusApplication.ShowYesNoQuestion("Naptár", "Törli a kijelölt eseményt?", Me) Then Return
            ' Deletes by the event ID stored in the item's Tag, only after the user answers yes.
            _cal.DeleteEvent(CLng(_list.SelectedItems(0).Tag))
            LoadEvents()
        End Sub

    End Class

End Namespace
