Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' GP "Gyorstesztek" (AppForms.Indikatorok): the rapid antigen tests the practice recorded
    ''' (Data 'RAT' records that JarvCheck writes: DATUM, EREDMENY, TAJ, PRAXIS; Root the patient's
    ''' TAJ row root: GP's patient, whose personal data lie under it, or on call the sheet's personal data)
    ''' with their EESZT state, read from the task queue (EESZTTasks 'RT' of the record): not
    ''' queued, waiting, sent (with the EESZT ID) or failed (with the message). Newest first; the
    ''' failed sends of the selected tests can be queued again (EESZTService.ReStartFailedTask),
    ''' the EESZT worker sends them on its next run.
    ''' </summary>
    Public Class Indikatorok
        Inherits Form

        Private ReadOnly _List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .GridLines = True, .HideSelection = False}

        ''' <summary>The rapid test list.</summary>
        Public Sub New()
            Text = "CoVid'19 gyorstesztek"
            Size = New Size(900, 500)
            StartPosition = FormStartPosition.CenterScreen
            For Each c In {("Dátum", 90), ("Név", 200), ("TAJ", 100), ("Eredmény", 80), ("EESZT állapot", 130), ("EESZT azonosító / üzenet", 260)}
                _List.Columns.Add(c.Item1, c.Item2)
            Next
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            Dim bRefresh As New Button With {.Text = "Frissítés", .AutoSize = True}
            Dim bResend As New Button With {.Text = "Hibás beküldések újraküldése", .AutoSize = True}
            bar.Controls.AddRange({bRefresh, bResend})
            Controls.Add(_List)
            Controls.Add(bar)
            AddHandler bRefresh.Click, Sub() FillList()
            AddHandler bResend.Click, Sub() Resend()
            FillList()
        End Sub

        ''' <summary>Reads the tests and their EESZT state into the list.</summary>
        Private Sub FillList()
            Dim rows = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT D.ID, D.XML, P.XML, T.Status, T.EID, T.Message FROM Data D LEFT JOIN Data P ON (P.Root=D.Root OR P.ID=D.Root) AND P.RecordType='SzemAdatok' " &
                "LEFT JOIN EESZTTasks T ON T.RefID=D.ID AND T.TaskType='RT' WHERE D.RecordType='RAT' ORDER BY D.RecordKey DESC, D.ID DESC")
            _List.BeginUpdate()
            _List.Items.Clear()
            If rows IsNot Nothing Then
                For Each r As DataRow In rows.Rows
                    Dim status = If(IsDBNull(r(3)), Nothing, CType(Convert.ToInt32(r(3)), Integer?))
                    Dim allapot = If(status Is Nothing, "Nincs beküldve", If(status = 1, "Beküldve", If(status = -1, "Hiba", "Beküldésre vár")))
                    Dim info = If(status = 1, r(4), If(status = -1, r(5), ""))
                    Dim it As New ListViewItem({GetXMLAttribute(r(1), "DATUM"), $"{GetXMLAttribute(r(2), "CSALADI_NEV")} {GetXMLAttribute(r(2), "KERESZTNEV")}".Trim(),
                                                GetXMLAttribute(r(1), "TAJ"), GetXMLAttribute(r(1), "EREDMENY"), allapot, If(IsDBNull(info), "", CStr(info))}) With {.Tag = Convert.ToInt64(r(0))}
                    If status = -1 Then it.ForeColor = Color.Red
                    _List.Items.Add(it)
                Next
            End If
            _List.EndUpdate()
        End Sub

        ''' <summary>Queues the failed sends of the selected tests (all failed ones when none is selected) again.</summary>
        Private Sub Resend()
            Dim items = If(_List.SelectedItems.Count > 0, _List.SelectedItems.Cast(Of ListViewItem)(), _List.Items.Cast(Of ListViewItem)())
            For Each it In items.Where(Function(i) i.SubItems(4).Text = "Hiba").ToList()
                EESZTService.ReStartFailedTask("RT", CLng(it.Tag))
            Next
            FillList()
        End Sub

    End Class

End Namespace
