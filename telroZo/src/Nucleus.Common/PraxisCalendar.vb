Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The practice calendar (table Naptar): events on a day, either entered by hand or made by the
    ''' program for a record (SrcType 'G' prescription advice, 'J' driving licence, 'K' master
    ''' card, keyed by SrcType and SrcID). An instance shows one doctor's events (and those of
    ''' nobody) or, for Nothing, every event.
    ''' </summary>
    Partial Public Class PraxisCalendar

        ''' <summary>The doctor (stamp number) whose events are shown; Nothing = all.</summary>
        Public ReadOnly Property Orvos As String

        ''' <summary>The calendar of the doctor (stamp number), or of the whole practice for Nothing.</summary>
        Public Sub New(orvos As String)
            Me.Orvos = If(String.IsNullOrEmpty(orvos), Nothing, orvos)
        End Sub

        Private Shared ReadOnly Property Db As DBConn.DBClient
            Get
                Return NucleusApplication.NucleusApp.DBConn.DBClient
            End Get
        End Property

        ''' <summary>
        ''' The events from the first day up to (not including) the last, by time: ID, EventDate,
        ''' Duration, Subject, SrcType, SrcID, Root, Status. Nothing when there is none.
        ''' </summary>
        Public Function GetEvents(fromDay As Date, toDay As Date, Optional root As Long = 0) As DataTable
            Dim sql = "SELECT ID, EventDate, Duration, Subject, SrcType, SrcID, Root, Status FROM Naptar WHERE EventDate>=@From AND EventDate<@To"
            If Orvos IsNot Nothing Then sql &= " AND (Orvos IS NULL OR Orvos=@Orvos)"
            If root > 0 Then sql &= " AND Root=@Root"
            Return Db.RunSqlToTable(sql & " ORDER BY EventDate", "@From", fromDay.Date, "@To", toDay.Date, "@Orvos", If(Orvos, ""), "@Root", root)
        End Function

        ''' <summary>Adds an event entered by hand (of this calendar's doctor); returns its ID.</summary>
        Public Function AddEvent(eventDate As Date, duration As Integer, subject As String, Optional root As Long = 0) As Long
            Return Db.RunSqlCmdID("INSERT INTO Naptar (EventDate, Duration, Subject, SrcType, SrcID, Root, Orvos) VALUES (@D, @Len, @S, NULL, 0, @Root, @Orvos)",
                                  "@D", eventDate, "@Len", duration, "@S", subject, "@Root", root, "@Orvos", If(CObj(Orvos), DBNull.Value))
        End Function

        ''' <summary>Deletes an event.</summary>
        Public Function DeleteEvent(id As Long) As Boolean
            Return Db.RunParametricSql("DELETE FROM Naptar WHERE ID=@ID", "@ID", id)
        End Function

        ''' <summary>
        ''' Puts the event of a record in the calendar: with replace the earlier event of the same
        ''' source (type and record) is moved to the new day and text, else a new one is added.
        ''' </summary>
        ''' <param name="eventDate">The day (and time) of the event.</param>
        ''' <param name="subject">Its text.</param>
        ''' <param name="srcType">The kind of record ('G', 'J', 'K').</param>
        ''' <param name="srcID">The record's ID.</param>
        ''' <param name="root">The patient.</param>
        ''' <param name="duration">Minutes; 0 at 00:00 = a whole-day event.</param>
        ''' <param name="reminder">Remind the user of it when the day comes.</param>
        ''' <param name="replace">Replace the record's earlier event.</param>
        Public Shared Function AddOrUpdateCalendarEvent(eventDate As Date, subject As String, srcType As String, srcID As Long, root As Long, duration As Integer,
                                                        Optional reminder As Boolean = False, Optional replace As Boolean = True) As Boolean
            Dim orv = NucleusApplication.NucleusApp.LoggedInUser?.OrvosInfo?.PecsetSzam
            Dim pars As Object() = {"@D", eventDate, "@Len", duration, "@S", subject, "@T", srcType, "@Src", srcID, "@Root", root,
                                    "@Orvos", If(String.IsNullOrEmpty(orv), CObj(DBNull.Value), orv), "@Rem", If(reminder, 1, 0), "@Stat", If(eventDate.Date < Today, 1, 0)}
            If replace AndAlso Db.RunParametricScalar("SELECT ID FROM Naptar WHERE SrcType=@T AND SrcID=@Src", "@T", srcType, "@Src", srcID) IsNot Nothing Then
                Return Db.RunParametricSql("UPDATE Naptar SET EventDate=@D, Duration=@Len, Subject=@S, Root=@Root, Reminder=@Rem, Status=@Stat WHERE SrcType=@T AND SrcID=@Src", pars)
            End If
            Return Db.RunSqlCmdID("INSERT INTO Naptar (EventDate, Duration, Subject, SrcType, SrcID, Root, Orvos, Reminder, Status) VALUES (@D, @Len, @S, @T, @Src, @Root, @Orvos, @Rem, @Stat)", pars) > 0
        End Function

        ''' <summary>Removes the events of a record.</summary>
        Public Shared Function DelCalendarEventBySrc(srcType As String, srcID As Long) As Boolean
            Return Db.RunParametricSql("DELETE FROM Naptar WHERE SrcType=@T AND SrcID=@Src", "@T", srcType, "@Src", srcID)
        End Function

        ''' <summary>
        ''' Marks the events before today as past (Status 1) and tells the user of today's events
        ''' that ask for a reminder.
        ''' </summary>
        Public Shared Sub ProcessCalendarStatus()
            Db.RunParametricSql("UPDATE Naptar SET Status=1 WHERE Status=0 AND EventDate<@Today", "@Today", Today)
            Dim due = Db.RunSqlToList("SELECT Subject FROM Naptar WHERE Reminder=1 AND EventDate>=@Today AND EventDate<@Tomorrow ORDER BY EventDate",
                                      "@Today", Today, "@Tomorrow", Today.AddDays(1))
            If due.Count > 0 Then NucleusApplication.ShowDesktopAlert("Mai naptári események:" & vbNewLine & String.Join(vbNewLine, due), NucleusApplication.AlertImage.Information)
        End Sub

    End Class

End Namespace
