Imports telroZo.Common
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The infectious disease reports (OSZIR) of the practice: the XMLSD rows of type 'SZ' (made
    ''' here for a patient picked in the patient finder, or prepared from a CoVid case by
    ''' NucleusApplication.CreateOSZIRData) with the patient, the diagnosis (BNO) and the day.
    ''' Sending one builds its EESZT structured document (Data record 'EESZTDoc', RecordKey
    ''' "FertozoJelentes", Parent = the XMLSD ID, the layout of <see cref="StructuredDocs"/>) and
    ''' raises <see cref="JelentesSent"/> with Id = the XMLSD ID and Refer = the document's ID,
    ''' for the program to queue the EESZT task "SZ"; when nobody handles the event the window
    ''' queues the task itself and starts the queue. The state shown is that of the task.
    ''' </summary>
    Public Class FertozoJelentesForm
        Inherits Form

        Private Const RowType As String = "SZ"
        Private ReadOnly _orvos As String
        Private ReadOnly _testing As Boolean
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        Private ReadOnly _bno As New TextBox With {.Width = 80, .CharacterCasing = CharacterCasing.Upper}
        Private ReadOnly _bnoNev As New Label With {.AutoSize = True}
        Private ReadOnly _datum As New DateTimePicker With {.Width = 110, .Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy.MM.dd"}

        ''' <summary>Raised when a report's document is ready to send: Id = the report (XMLSD ID), Refer = the document (Data ID).</summary>
        Public Event JelentesSent(sender As Object, e As nedEventArgs)

        ''' <summary>The report window of the doctor <paramref name="orvos"/> (stamp number); <paramref name="testing"/> marks the documents as test submissions.</summary>
        Public Sub New(orvos As String, testing As Boolean)
            _orvos = If(orvos, "")
            _testing = testing
            Text = "Fertőző betegség bejelentése" & If(testing, " (TESZT)", "")
            Size = New Size(760, 460)
            StartPosition = FormStartPosition.CenterParent
            For Each c In {("Dátum", 80), ("Név", 200), ("TAJ", 100), ("BNO", 60), ("Bejelentő", 70), ("Állapot", 120)}
                _list.Columns.Add(c.Item1, c.Item2)
            Next
            Dim edit As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 32, .WrapContents = False}
            edit.Controls.AddRange({New Label With {.Text = "BNO:", .AutoSize = True}, _bno, _bnoNev, New Label With {.Text = "Dátum:", .AutoSize = True}, _datum})
            Dim btns As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .WrapContents = False}
            For Each b In {("Új bejelentés", CType(AddressOf UjJelentes, EventHandler)), ("Beküldés", AddressOf Bekuldes), ("Törlés", AddressOf Torles), ("Bezárás", Sub() Close())}
                Dim btn As New Button With {.Text = b.Item1, .AutoSize = True}
                AddHandler btn.Click, b.Item2
                btns.Controls.Add(btn)
            Next
            Controls.Add(_list)
            Controls.Add(edit)
            Controls.Add(btns)
            AddHandler _list.SelectedIndexChanged, AddressOf ShowSelected
            AddHandler _bno.TextChanged, Sub() _bnoNev.Text = BnoNev(_bno.Text)
            AddHandler _bno.KeyDown, Sub(s, e) If e.KeyCode = Keys.F2 Then NucleusApplication.ShowPopup(New BNOKeresoCtl(_bno), _bno)
            LoadList()
        End Sub

        Private Shared ReadOnly Property DB As Common.DBConnection.NucleusDBConn
            Get
                Return NucleusApplication.NucleusApp.DBConn
            End Get
        End Property

        Private Shared Function BnoNev(bno As String) As String
            Dim n = If(bno.Trim() = "", Nothing, DB?.DBClient.RunParametricScalar("SELECT NEV FROM BNO WHERE BNO=@B", "@B", bno.Trim()))
            Return If(n Is Nothing OrElse IsDBNull(n), "", CStr(n))
        End Function

        ''' <summary>The state of the report's EESZT task (latest one).</summary>
        Private Shared Function Allapot(xid As Long) As Integer?
            Dim s = DB.DBClient.RunParametricScalar("SELECT TOP(1) Status FROM EESZTTasks WHERE TaskType=@T AND RefID=@X ORDER BY ID DESC", "@T", RowType, "@X", xid)
            Return If(s Is Nothing OrElse IsDBNull(s), CType(Nothing, Integer?), Convert.ToInt32(s))
        End Function

        ''' <summary>Lists the reports, the newest first; <paramref name="selectXid"/> is selected.</summary>
        Private Sub LoadList(Optional selectXid As Long = 0)
            _list.BeginUpdate()
            _list.Items.Clear()
            Dim dt = If(DB IsNot Nothing AndAlso DB.IsTableExists("XMLSD"), DB.DBClient.RunSqlToTable("SELECT XID, [XML] FROM XMLSD WHERE XTY=@T ORDER BY RCR DESC, XID DESC", "@T", RowType), Nothing)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    Dim x = CStr(r(1)), xid = CLng(r(0))
                    Dim a = Function(n As String) XmlFunctions.GetXMLAttribute(x, n)
                    Dim st = Allapot(xid)
                    Dim it As New ListViewItem({a("DATUM"), a("NEV"), a("TAJSZAM"), a("BNO"), a("ORVOS"),
                                                If(Not st.HasValue, "Beküldetlen", If(st.Value = 1, "Beküldve", If(st.Value < 0, "Hiba", "Beküldésre vár")))}) With {.Tag = xid}
                    _list.Items.Add(it)
                    If xid = selectXid Then it.Selected = True
                Next
            End If
            _list.EndUpdate()
        End Sub

        Private Function SelectedXid() As Long
            Return If(_list.SelectedItems.Count = 0, 0L, CLng(_list.SelectedItems(0).Tag))
        End Function

        Private Sub ShowSelected(sender As Object, e As EventArgs)
            If _list.SelectedItems.Count = 0 Then Return
            _bno.Text = _list.SelectedItems(0).SubItems(3).Text
            Dim d As Date
            _datum.Value = If(Date.TryParse(_list.SelectedItems(0).Text, d), d, Date.Today)
        End Sub

        ''' <summary>A new report of a patient picked in the patient finder, with the diagnosis and day typed.</summary>
        Private Sub UjJelentes(sender As Object, e As EventArgs)
            If DB Is Nothing OrElse Not DB.IsTableExists("XMLSD") Then
                NucleusApplication.ShowWarrning(Text, "Az adatbázis nem tartalmazza a jelentések tábláját (XMLSD)!", Me)
                Return
            End If
            Dim kereso = NucleusApplication.NucleusApp.AppForms.BetegKereso
            Dim root = If(kereso Is Nothing, 0L, CLng(kereso.ShowDlg(False)))
            If root <= 0 Then Return
            ' The personal data hang under the patient's root (the on-call search gives the record itself).
            Dim p = DB.GetDataXML(DataModel.Data.GetRoot(root), "SzemAdatok")
            Dim a = Function(n As String) XmlFunctions.GetXMLAttribute(p, n)
            Dim x As New XElement("Record", New XAttribute("CSOPORT", ""), New XAttribute("DATUM", _datum.Value.ToString("yyyy.MM.dd")),
                New XAttribute("TAJSZAM", a("TAJSZAM")), New XAttribute("NEV", $"{a("CSALADI_NEV")} {a("KERESZTNEV")}".Trim()),
                New XAttribute("SZUL_IDO", a("SZUL_IDO")), New XAttribute("NEM", a("NEM")), New XAttribute("BNO", _bno.Text.Trim()),
                New XAttribute("SZOLG", If(NucleusApplication.NucleusApp.SzolgaltatoAdatok?.Azonosito, "")), New XAttribute("ORVOS", _orvos))
            Dim xid = DB.DBClient.RunSqlCmdID("INSERT INTO XMLSD (PID,XTY,REF,[KEY],[XML],RCR,RCH) VALUES (@PID,@T,0,'',@XML,@Now,@Now)",
                                              "@PID", root, "@T", RowType, "@XML", x.ToString(SaveOptions.DisableFormatting), "@Now", Date.Now)
            LoadList(xid)
        End Sub

        ''' <summary>Stores the diagnosis and day typed into the selected report, builds its structured document and hands it over for sending.</summary>
        Private Sub Bekuldes(sender As Object, e As EventArgs)
            Dim xid = SelectedXid()
            If xid <= 0 Then Return
            If Allapot(xid).GetValueOrDefault(-2) = 1 Then
                NucleusApplication.ShowInfo(Text, "Ez a jelentés már be lett küldve.", Me)
                Return
            End If
            Dim bno = _bno.Text.Trim()
            If BnoNev(bno) = "" Then
                NucleusApplication.ShowWarrning(Text, "Adja meg a fertőző betegség érvényes BNO kódját!", Me)
                Return
            End If
            Dim row = DB.DBClient.RunSqlToRow("SELECT PID, [XML] FROM XMLSD WHERE XID=@X", "@X", xid)
            If row Is Nothing Then Return
            Dim root = CLng(row(0))
            Dim data = XElement.Parse(CStr(row(1)))
            data.SetAttributeValue("BNO", bno)
            data.SetAttributeValue("BNO_NEV", BnoNev(bno))
            data.SetAttributeValue("DATUM", _datum.Value.ToString("yyyy.MM.dd"))
            data.SetAttributeValue("ORVOS", _orvos)
            DB.DBClient.RunParametricSql("UPDATE XMLSD SET [XML]=@XML, RCH=@Now WHERE XID=@X", "@XML", data.ToString(SaveOptions.DisableFormatting), "@Now", Date.Now, "@X", xid)
            Dim app = NucleusApplication.NucleusApp
            Dim doc As New XElement("StrukturaltDokumentum", New XAttribute("Tipus", "FertozoJelentes"), New XAttribute("ID", xid),
                New XElement("Intezmeny", "E" & If(app.SzolgaltatoAdatok?.OTHAzon, "")),
                New XElement("Egyseg", DB.GetConfig("EESZTUnitID")),
                New XElement("Keszult", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")),
                New XElement("Beteg", New XAttribute("TAJ", If(data.@TAJSZAM, "")), New XAttribute("Nev", If(data.@NEV, "")), New XAttribute("SzulIdo", If(data.@SZUL_IDO, ""))),
                New XElement("Bejelento", _orvos),
                If(_testing, New XElement("Teszt", "true"), Nothing),
                New XElement("Adatok", data))
            Dim docId = DB.RunSqlAddRecord("EESZTDoc", 1, "FertozoJelentes", root, xid, doc.ToString(SaveOptions.DisableFormatting))
            If docId <= 0 Then
                NucleusApplication.ShowError(Text, "A jelentés dokumentumát nem sikerült elkészíteni!", Me)
                Return
            End If
            If JelentesSentEvent IsNot Nothing Then
                RaiseEvent JelentesSent(Me, New nedEventArgs(EventTypes.onEESZTSend, xid) With {.Refer = docId.ToString()})
            Else
                If Not EESZTService.QueueTask(RowType, xid, docId, app.LoggedInUser.Praxis) Then EESZTService.ReStartFailedTask(RowType, xid, docId)
                EESZTService.Active?.ProcessTasks()
            End If
            LoadList(xid)
        End Sub

        ''' <summary>Deletes the selected report when it has not been sent.</summary>
        Private Sub Torles(sender As Object, e As EventArgs)
            Dim xid = SelectedXid()
            If xid <= 0 Then Return
            If Allapot(xid).GetValueOrDefault(-2) = 1 Then
                NucleusApplication.ShowInfo(Text, "Beküldött jelentés nem törölhető.", Me)
                Return
            End If
            If Not NucleusApplication.ShowYesNoQuestion(Text, "Törli a kijelölt jelentést?", Me) Then Return
            DB.DBClient.RunParametricSql("DELETE FROM XMLSD WHERE XID=@X AND XTY=@T", "@X", xid, "@T", RowType)
            LoadList()
        End Sub

    End Class

End Namespace
