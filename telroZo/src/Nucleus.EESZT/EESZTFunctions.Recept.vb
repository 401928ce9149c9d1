Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.nedRecept

Namespace telroZo.Nucleus.EESZT

    Partial Public NotInheritable Class EESZTFunctions

        ''' <summary>
        ''' Issues the prescriptions written on the sheet of <paramref name="form"/> that are not
        ''' printed or sent yet (Receptek rows with the sheet as Parent, other than therapy rows, not
        ''' marked spoilt: Status -1; the on-call service writes its acute ones with Status 1):
        ''' each gets the patient header and the prescriber (<paramref name="pecset"/>, else the
        ''' logged-in doctor's stamp), with <paramref name="print"/> is put into
        ''' <paramref name="queue"/> (the caller starts the printing), with <paramref name="send"/>
        ''' is queued as an eRecept (task RS of the Receptek row) and the queue is started. Every
        ''' one is then marked issued today (Status bit 1 printed or recorded, bit 2 sent); with
        ''' neither switch they are only recorded as printed. False when there is none to issue.
        ''' </summary>
        Public Shared Function PrintOrSendRecept(form As nedForm, queue As ReceptPrintQueue, pecset As String, print As Boolean, send As Boolean, eeszt As EESZTService) As Boolean
            Const Title = "Receptek kiadása"
            Dim app = NucleusApplication.NucleusApp
            Dim db = app.DBConn
            If form Is Nothing OrElse db Is Nothing Then Return False
            Dim sheet = form.RecID, root = form.ExtraID
            If sheet <= 0 Then
                NucleusApplication.ShowWarrning(Title, "A receptek kiadása előtt a vizsgálati lapot el kell menteni!", form)
                Return False
            End If
            Dim rows = db.DBClient.RunSqlToTable("SELECT R.ID, R.RecordID, D.XML FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID " &
                                                 "WHERE R.Parent=@P AND (R.Type<>'A' OR R.Status<>0) AND R.Printed IS NULL AND R.Status>=0 ORDER BY R.ID", "@P", sheet)
            If rows Is Nothing OrElse rows.Rows.Count = 0 Then
                NucleusApplication.ShowInfo(Title, "Ezen a lapon nincs kiadásra váró recept.", form)
                Return False
            End If
            Dim user = app.LoggedInUser
            Dim orvos = If(String.IsNullOrEmpty(pecset), If(user.UserLevel = 3, user.RepresentedOrvos, user.OrvosInfo?.PecsetSzam), pecset)
            Dim beteg = Person.GetPerson(root, True)
            Dim naplo = form.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
            If print AndAlso queue Is Nothing Then queue = ReceptPrintQueue.RcptPrintQueue
            Dim most = Date.Now
            Dim status = If(print OrElse Not send, 1, 0) Or If(send, 2, 0)
            For Each row As DataRow In rows.Rows
                Dim rid = CLng(row("ID")), id = CLng(row("RecordID"))
                Dim r As New nedRecept.nedRecept(id, root, sheet, Nothing, If(IsDBNull(row("XML")), "", CStr(row("XML"))), most.ToString("yyyyMMdd"), naplo, app.PuphaDBDate)
                r.SetHeader(beteg, "1")
                If Not String.IsNullOrEmpty(orvos) Then r.ORVOS = orvos
                db.RunParametricSql("UPDATE Data SET XML=@XML WHERE ID=@ID", "@XML", r.CreateXML(), "@ID", id)
                If print Then queue.Enqueue(r)
                If send AndAlso Not EESZTService.QueueTask("RS", rid, user.Praxis) Then EESZTService.ReStartFailedTask("RS", rid)
                db.RunParametricSql("UPDATE Receptek SET Printed=@Now, Status=@St WHERE ID=@ID", "@Now", most, "@St", status, "@ID", rid)
                ' The therapy row of a permanent drug shows the day it was last prescribed.
                db.RunParametricSql("UPDATE Receptek SET Printed=@Now WHERE RecordID=@ID AND Type='A' AND Status=0 AND ToID IS NULL", "@Now", most, "@ID", id)
            Next
            If send Then eeszt?.ProcessTasks()
            Return True
        End Function

    End Class

End Namespace
