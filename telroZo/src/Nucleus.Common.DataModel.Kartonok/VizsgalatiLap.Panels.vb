Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>The anamnesis panel shown on the sheet (<see cref="ShowAnamnPanel"/>); Nothing while it is not shown.</summary>
        Public ReadOnly Property AnamnPanel As nedFormPanel

        ''' <summary>The basic status panel of the sheet (<see cref="ShowStatusLap"/>), saved by <see cref="SaveAll"/>; Nothing while not shown.</summary>
        Public ReadOnly Property StatusLap As nedFormPanel

        ''' <summary>
        ''' A panel of the definition <paramref name="definition"/> (Resources 'nedPanel', its
        ''' newest version) named <paramref name="name"/>, for the patient's records: the
        ''' front-end may prepare it ("PanelCreated"), else it is built from the definition.
        ''' </summary>
        Private Function NewPanel(name As String, definition As String, callback As EventHandler) As nedFormPanel
            Dim app = NucleusApplication.NucleusApp
            Dim v = KartonData.Db.RunParametricScalar("SELECT MAX(Version) FROM Resources WHERE ResourceType='nedPanel' AND ResourceName=@N", "@N", definition)
            Dim version = If(v Is Nothing OrElse IsDBNull(v), 1, CInt(v))
            Dim p As New nedFormPanel With {.Name = name, .PanelXMLName = definition, .PanelXMLVersion = version, .RecordRoot = Root}
            callback?.Invoke(p, New oEventArgs("PanelCreated", p, name))
            If Not p.IsInitialized Then
                If Not app.ResMgr.GetPanel(definition, version, p.Descriptor) Then
                    Dim xml = KartonData.Db.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType='nedPanel' AND ResourceName=@N AND Version=@V", "@N", definition, "@V", version)
                    p.Descriptor = app.ResMgr.AddPanel(definition, version, KartonData.Txt(xml), app.GUI.Colors)
                End If
                p.Initialize(callback)
            End If
            Return p
        End Function

        ''' <summary>Shows the panel on the page (added under its panels when new) and scrolls to it.</summary>
        Private Shared Sub PutOnPage(page As nedTabPage, panel As nedFormPanel)
            If page Is Nothing Then Return
            If panel.Parent IsNot page Then page.AddPanel(panel)
            panel.Visible = True
            page.ScrollControlIntoView(panel)
        End Sub

        ''' <summary>
        ''' Shows the anamnesis panel (definition <paramref name="panelName"/>) on the page, or
        ''' the one already shown; the front-end writes the anamnesis into it.
        ''' </summary>
        Public Sub ShowAnamnPanel(page As nedTabPage, panelName As String, callback As EventHandler)
            If _AnamnPanel Is Nothing OrElse _AnamnPanel.IsDisposed Then _AnamnPanel = NewPanel(panelName, panelName, callback)
            PutOnPage(page, _AnamnPanel)
        End Sub

        ''' <summary>Takes the anamnesis panel off the sheet.</summary>
        Public Sub HideAnamnPanel()
            If _AnamnPanel Is Nothing Then Return
            _AnamnPanel.Parent?.Controls.Remove(_AnamnPanel)
            _AnamnPanel.Dispose()
            _AnamnPanel = Nothing
        End Sub

        ''' <summary>
        ''' Shows a further panel of the sheet on the page: the sheet window's panel of that name,
        ''' else a new one of the definition <paramref name="panelName"/>, which joins the window's
        ''' panels so that it is saved with the sheet. <paramref name="xml"/> (a record), when
        ''' given, fills it as a change to be saved.
        ''' </summary>
        Public Sub ShowPopupPanel(page As nedTabPage, panelName As String, xml As String, callback As EventHandler)
            Dim frm = If(TryCast(page?.FindForm(), nedForm), Form)
            Dim p = frm?.FindPanel(panelName)
            If p Is Nothing Then
                p = NewPanel(panelName, panelName, callback)
                frm?.Panels.Add(p)
            End If
            If Not String.IsNullOrEmpty(xml) Then
                p.PopulatePanel(xml)
                p.HasChanged = True
            End If
            PutOnPage(page, p)
        End Sub

        ''' <summary>
        ''' Shows the basic status panel (ALAPSTATUSZ, definition 'Alapstatusz') on the page:
        ''' the status recorded for the sheet, else the patient's latest one as a new status of
        ''' now (ALAPSTATUS_IDO). <see cref="SaveAll"/> writes it as the sheet's 'ST' row.
        ''' </summary>
        Public Sub ShowStatusLap(page As nedTabPage, callback As EventHandler)
            If _StatusLap Is Nothing OrElse _StatusLap.IsDisposed Then
                _StatusLap = NewPanel("ALAPSTATUSZ", "Alapstatusz", callback)
                Dim row = If(ID > 0, KartonData.Db.RunSqlToRow("SELECT XID, [XML] FROM XMLSD WHERE PID=@PID AND XTY='ST' AND [REF]=@REF ORDER BY XID DESC", "@PID", Root, "@REF", ID), Nothing)
                If row IsNot Nothing Then
                    _StatusLap.PopulatePanel(KartonData.Txt(row(1)))
                    _StatusLap.RecordID = CLng(row(0))
                    _StatusLap.HasChanged = False
                Else
                    _StatusLap.PopulatePanel(Person.GetLastStatus(Root))
                    _StatusLap.SetControlValue("ALAPSTATUS_IDO", Date.Now.ToString("yyyy.MM.dd HH:mm"))
                    _StatusLap.HasChanged = True
                End If
            End If
            PutOnPage(page, _StatusLap)
        End Sub

        ''' <summary>Writes the basic status panel, when changed, as the sheet's XMLSD row 'ST' (REF the sheet, KEY its time).</summary>
        Private Sub SaveStatusLap()
            Dim p = _StatusLap
            If p Is Nothing OrElse p.IsDisposed OrElse Not p.HasChanged Then Return
            Dim xml = p.CreateXML()
            Dim key = p.GetControlValue("ALAPSTATUS_IDO")
            If p.RecordID > 0 Then
                KartonData.Db.RunParametricSql("UPDATE XMLSD SET [KEY]=@KEY, [XML]=@XML, RCH=@Now WHERE XID=@XID", "@KEY", key, "@XML", xml, "@Now", Date.Now, "@XID", p.RecordID)
            Else
                p.RecordID = KartonData.Db.RunSqlCmdID("INSERT INTO XMLSD (PID, XTY, [REF], [KEY], [XML], RCR, RCH) VALUES (@PID, 'ST', @REF, @KEY, @XML, @Now, @Now)",
                                                       "@PID", Root, "@REF", ID, "@KEY", key, "@XML", xml, "@Now", Date.Now)
            End If
            p.HasChanged = False
        End Sub

        ''' <summary>
        ''' Writes the CoVid panel (CoVidRec, "CoVid (gyanú)"), when changed, as the patient's CoVid case: the panel
        ''' as the case's data sheet (XMLSD row 'CV'), its 'A' event and the case, a 'B' event of the sheet (KEY),
        ''' beginning on its DATUM, its diagnosis (CMT) the panel's BNO; a changed saved panel updates the data sheet.
        ''' </summary>
        Private Sub SaveCoVidRec()
            Dim p = Form?.FindPanel("CoVidRec")
            If p Is Nothing OrElse p.IsDisposed OrElse Not p.HasChanged Then Return
            Dim xml = p.CreateXML()
            If p.RecordID > 0 Then
                KartonData.Db.RunParametricSql("UPDATE XMLSD SET [XML]=@XML, RCH=@Now WHERE XID=@XID", "@XML", xml, "@Now", Date.Now, "@XID", p.RecordID)
            Else
                Dim day As Date
                If Not Date.TryParse(p.GetControlValue("DATUM"), day) Then day = Date.Today
                Dim prx = NucleusApplication.NucleusApp.LoggedInUser.Praxis
                p.RecordID = KartonData.Db.RunSqlCmdID("INSERT INTO XMLSD (PID, XTY, [REF], [KEY], [XML], RCR, RCH) VALUES (@PID, 'CV', @REF, @KEY, @XML, @Now, @Now)",
                                                       "@PID", Root, "@REF", ID, "@KEY", day.ToString("yyyy.MM.dd"), "@XML", xml, "@Now", Date.Now)
                Dim sheet = EllEvent.SaveNewEvent(KartonData.Db, Root, "CV", "A", day, p.RecordID, ID.ToString(), "", prx)
                EllEvent.SaveNewEvent(KartonData.Db, Root, "CV", "B", day, sheet, ID.ToString(), p.GetComboValue("BNO"), prx)
            End If
            p.HasChanged = False
        End Sub

    End Class

End Namespace
