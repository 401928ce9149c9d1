Imports System.ComponentModel
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    Partial Public Class EESZTService

        Private Shared _UID As Long

        ''' <summary>The connection that logged in last (the one the shared helpers use).</summary>
        Public Shared Property Active As EESZTService

        ''' <summary>EESZT answered the login in business-continuity (BCP) mode: submissions wait.</summary>
        Public Property BCPMode As Boolean

        ''' <summary>The control that started the last send; its results are shown on it.</summary>
        Public Property TaskExecutor As Control

        ''' <summary>The helper functions (the shared <see cref="EESZT.EESZTFunctions"/>).</summary>
        Public ReadOnly Property EESZTFunctions As EESZTFunctions
            Get
                Return EESZT.EESZTFunctions.Instance
            End Get
        End Property

        ''' <summary>The institution the connection works for ("E" + OTH identifier).</summary>
        Public ReadOnly Property Provider As String
            Get
                Return Intezmeny
            End Get
        End Property

        ''' <summary>The eHR access check runs by itself when a card opens (Config EESZTAutoCheckeHR).</summary>
        Public ReadOnly Property AutoCheckeHR As Boolean
            Get
                Return NucleusApplication.NucleusApp.DBConn?.GetConfigTrue("EESZTAutoCheckeHR")
            End Get
        End Property

        ''' <summary>The user (Users ID) the queued tasks are sent for when access lists are in use.</summary>
        Public Shared Sub SetUID(uid As Long)
            _UID = uid
        End Sub

        ''' <summary>Switches the connection to another EESZT unit of the same institution.</summary>
        Public Sub SetNewUnit(unitID As String)
            _UnitID = If(unitID, "")
        End Sub

        ''' <summary>The version of the EESZT library.</summary>
        Public Shared Function GetDLLVersion() As String
            Return GetType(EESZTService).Assembly.GetName().Version.ToString()
        End Function

        ''' <summary>The client of the eDocument (eDokumentum) services for this connection.</summary>
        Public Function GetEDocClient() As eDocClient
            Return New eDocClient(Me)
        End Function

#Region "Task queue upkeep"

        ''' <summary>Queues the task of the record again (all its runs); a given imgid replaces its image.</summary>
        Public Shared Sub ReStartTask(taskType As String, id As Long, Optional imgid As Long = -1)
            SetTaskStatus(taskType, id, imgid, "")
        End Sub

        ''' <summary>Queues the failed runs of the task again; a given imgid replaces their image.</summary>
        Public Shared Sub ReStartFailedTask(taskType As String, id As Long, Optional imgid As Long = -1)
            SetTaskStatus(taskType, id, imgid, " AND Status=-1")
        End Sub

        Private Shared Sub SetTaskStatus(taskType As String, id As Long, imgid As Long, filter As String)
            NucleusApplication.NucleusApp.DBConn.RunParametricSql(
                "UPDATE EESZTTasks SET Status=0, Message=NULL" & If(imgid >= 0, ", ImgID=@Img", "") & " WHERE TaskType=@Type AND RefID=@Ref" & filter,
                "@Type", taskType, "@Ref", id, "@Img", imgid)
        End Sub

        ''' <summary>Keeps the record as sent under the EESZT identifier <paramref name="eid"/> (an entry taken over from EESZT).</summary>
        Public Shared Sub SetTaskSent(taskType As String, id As Long, eid As String)
            NucleusApplication.NucleusApp.DBConn.RunParametricSql("INSERT INTO EESZTTasks (TaskType, RefID, Status, Created, Processed, EID) VALUES (@Type, @Ref, 1, @Now, @Now, @EID)",
                                                                  "@Type", taskType, "@Ref", id, "@Now", Date.Now, "@EID", eid)
        End Sub

        ''' <summary>Removes the tasks of that kind of the record from the queue.</summary>
        Public Shared Sub DeleteTask(taskType As String, id As Long)
            NucleusApplication.NucleusApp.DBConn.RunParametricSql("DELETE FROM EESZTTasks WHERE TaskType=@Type AND RefID=@Ref", "@Type", taskType, "@Ref", id)
        End Sub

        ''' <summary>Deletes the stored submission (the 'EESZTDoc' record) of the record's task.</summary>
        Public Shared Sub DeleteImage(taskType As String, id As Long)
            NucleusApplication.NucleusApp.DBConn.RunParametricSql(
                "DELETE FROM Data WHERE RecordType='EESZTDoc' AND ID IN (SELECT ImgID FROM EESZTTasks WHERE TaskType=@Type AND RefID=@Ref)", "@Type", taskType, "@Ref", id)
        End Sub

        ''' <summary>The EESZT identifier the sent task of the record got; Nothing when it was not sent.</summary>
        Public Shared Function EESZTGetEID(taskType As String, id As Long) As String
            Dim v = NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar(
                "SELECT EID FROM EESZTTasks WHERE TaskType=@Type AND RefID=@Ref AND Status=1 AND EID IS NOT NULL ORDER BY Processed DESC", "@Type", taskType, "@Ref", id)
            Return If(v Is Nothing OrElse IsDBNull(v) OrElse CStr(v) = "", Nothing, CStr(v))
        End Function

        ''' <summary>No task waits in the queue.</summary>
        Public Shared Function AllTasksFinished() As Boolean
            Dim db = NucleusApplication.NucleusApp.DBConn
            Return db Is Nothing OrElse db.DBClient.RunParametricCount("SELECT COUNT(*) FROM EESZTTasks WHERE Status=0") = 0
        End Function

#End Region

        ''' <summary>
        ''' Asks for the override of the patient's self-determination (DÖR) settings: the commands'
        ''' buttons (the override statement) confirm it. True when one was chosen.
        ''' </summary>
        Public Shared Function OverrideDOR(commands As Command(), owner As Object) As Boolean
            Return NucleusApplication.ShowWarrning("DÖR felülbírálás",
                "A beteg önrendelkezési (DÖR) beállításainak felülbírálása csak sürgős esetben, nyilatkozattal lehetséges.<br/>A nyilatkozat kitöltésével a hozzáférés a mostani lekérdezésre megnyílik.",
                commands, owner) = eTaskDialogResult.Yes
        End Function

        ''' <summary>Opens the search of the health-care service contracts (NEAK, social declarations).</summary>
        Public Shared Sub OpenSZNYSearch(eeszt As EESZTService)
            If Not EESZTFunctions.IsEESZTOK(eeszt, False, Nothing, True) Then Return
            Using f As New QueryListForm(eeszt, "Egészségügyi szolgáltatási szerződések", "SZ", "Szolgáltató azonosító / név:")
                f.ShowDialog()
            End Using
        End Sub

#Region "Queries"

        ''' <summary>
        ''' Asks EESZT (EESZTURL + "query") with the ticket: the query <paramref name="type"/> and
        ''' its attributes (name, value pairs; an XElement value goes in as an element). Returns
        ''' the answer; throws with EESZT's message when refused.
        ''' </summary>
        Public Function Query(type As String, ParamArray attrs() As Object) As XElement
            Dim url = BaseURL()
            If url = "" Then Throw New InvalidOperationException("Az EESZT címe (EESZTURL) nincs beállítva.")
            If Not HasValidSAML Then Throw New InvalidOperationException("Nincs érvényes EESZT bejelentkezés.")
            Dim q As New XElement("Query", New XAttribute("Type", type), New XAttribute("Institution", Intezmeny), New XAttribute("Unit", UnitID),
                                  New XAttribute("User", SAMLUserID), New XAttribute("UID", _UID))
            For i = 0 To attrs.Length - 2 Step 2
                If TypeOf attrs(i + 1) Is XElement Then
                    q.Add(attrs(i + 1))
                ElseIf attrs(i + 1) IsNot Nothing Then
                    q.SetAttributeValue(CStr(attrs(i)), attrs(i + 1))
                End If
            Next
            Return XElement.Parse(Post(url & "query", "text/xml; charset=utf-8", q.ToString(), _SAMLTicket))
        End Function

        ''' <summary>
        ''' Runs query <paramref name="taskType"/> (KD catalogue delete, PG eProfile, PS/PX profile
        ''' entry take-over/delete, KC/EC/RC catalogue/eHR/dispensing checks, BG/EG referral and eHR
        ''' document, RR/RK prescription revoke/hand dispensing, BD referral delete …) in the
        ''' background for record <paramref name="id"/> (EESZT id <paramref name="eid"/>). The answer
        ''' goes to <paramref name="target"/> (a WebBrowser gets its HTML, a list item or control
        ''' its message; the eHR document EG opens in a window) and <see cref="ProgressChanged"/>
        ''' reports it. An eDocument send (DS) submits the document's record; each run is kept as
        ''' a task of its kind (EESZTTasks, EETD) with the EESZT identifier or the error.
        ''' </summary>
        Public Sub StartAsyncTask(taskType As String, eid As String, id As Long, target As Object, breakglass As Boolean)
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim root = If(taskType = "PG", db.DBClient.RunParametricScalar("SELECT Root FROM Data WHERE ID=@ID", "@ID", id), Nothing)
            Dim taj = If(root Is Nothing OrElse IsDBNull(root), If({"KC", "EC", "RC"}.Contains(taskType), Person.GetTAJ(id), Nothing), Person.GetTAJ(CLng(root)))
            Dim rec = If(taskType = "DS", TaskRecord(taskType, id, id), Nothing)
            ' BG and EG name their record by the target (id being the version).
            Dim refId = If(TypeOf target Is Long OrElse TypeOf target Is Integer, CLng(target), id)
            Dim w As New BackgroundWorker
            AddHandler w.DoWork, Sub(s, e)
                                     Dim args As New EESZTTaskEventArgs With {.TaskType = taskType, .RefId = refId}
                                     Dim html As String = Nothing, sentEid As String = Nothing
                                     Try
                                         Dim ans = Query(taskType, "EID", eid, "ID", id, "TAJ", taj, "BreakGlass", If(breakglass, "true", Nothing), "Record", rec)
                                         args.Result = 1
                                         args.Answer = ans
                                         sentEid = If(CStr(ans.Element("EID")), eid)
                                         args.Message = If(CStr(ans.Element("Message")), If(sentEid, ""))
                                         html = AnswerHtml(taskType, ans)
                                     Catch ex As Exception
                                         args.Result = -1
                                         args.Message = ex.Message
                                     End Try
                                     db.RunParametricSql("INSERT INTO EESZTTasks (TaskType, RefID, Praxis, Status, Created, Processed, EID, Message) VALUES (@Type, @Ref, @Praxis, @St, @Now, @Now, @EID, @Msg)",
                                                         "@Type", taskType, "@Ref", refId, "@Praxis", Praxis, "@St", args.Result, "@Now", Date.Now, "@EID", sentEid, "@Msg", If(args.Result < 0, args.Message, Nothing))
                                     ' A revoked eRecept is no prescription any more: its Receptek row counts as a spoilt one (Status -1).
                                     If taskType = "RR" AndAlso args.Result = 1 Then db.RunParametricSql("UPDATE Receptek SET Status=-1 WHERE ID=@ID", "@ID", refId)
                                     LogEETD(taskType, refId, 0, args.Result, sentEid, args.Message, SAMLUserID)
                                     e.Result = Tuple.Create(args, html)
                                 End Sub
            AddHandler w.RunWorkerCompleted, Sub(s, e)
                                                 Dim r = DirectCast(e.Result, Tuple(Of EESZTTaskEventArgs, String))
                                                 ShowResult(target, r.Item1, r.Item2)
                                                 RaiseEvent ProgressChanged(Me, r.Item1)
                                                 w.Dispose()
                                             End Sub
            w.RunWorkerAsync()
        End Sub

        Private Sub ShowResult(target As Object, args As EESZTTaskEventArgs, html As String)
            Dim text = If(args.Result < 0, "Hiba: ", "") & args.Message
            ' A deleted eKatalógus entry ("KD") is sent no more: its row loses the mark.
            Dim row = If(args.TaskType = "KD" AndAlso args.Result = 1, TryCast(TryCast(target, Global.telroZo.Common.nedForms.Controls.nedTableView)?.FindRecord(args.RefId), EESZTRec), Nothing)
            If row IsNot Nothing Then row.EESZT = New Global.telroZo.Common.Models.FieldView("") : CType(target, Global.telroZo.Common.nedForms.Controls.nedTableView).RefreshTableRow(row)
            If TypeOf target Is WebBrowser Then
                CType(target, WebBrowser).DocumentText = If(html, "<html><body><p>" & Net.WebUtility.HtmlEncode(text) & "</p></body></html>")
            ElseIf TypeOf target Is ListViewItem Then
                With CType(target, ListViewItem)
                    .ForeColor = If(args.Result < 0, Drawing.Color.Red, Drawing.Color.Green)
                    .ToolTipText = text
                End With
            ElseIf TypeOf target Is Control Then
                NucleusApplication.ShowToast(CType(target, Control), text, If(args.Result < 0, "Red", Nothing))
            ElseIf args.TaskType = "EG" AndAlso html IsNot Nothing Then
                ShowHtml("eHR dokumentum", html, False)
            ElseIf TaskExecutor IsNot Nothing Then
                NucleusApplication.ShowToast(TaskExecutor, text, If(args.Result < 0, "Red", Nothing))
            End If
        End Sub

        ''' <summary>Shows <paramref name="html"/> in a window titled <paramref name="title"/>, with <paramref name="modal"/> as a dialog.</summary>
        Friend Shared Sub ShowHtml(title As String, html As String, modal As Boolean)
            Dim f As New Form With {.Text = title, .Size = New Size(800, 600), .StartPosition = FormStartPosition.CenterParent}
            Dim wb As New WebBrowser With {.Dock = DockStyle.Fill}
            f.Controls.Add(wb)
            wb.DocumentText = html
            If Not modal Then
                f.Show()
                Return
            End If
            f.ShowDialog()
            f.Dispose()
        End Sub

#End Region

    End Class

End Namespace
