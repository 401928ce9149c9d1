' Reflects the progress of background EESZT tasks in open windows. The application-level handler
' sees each event first, and this form only acts when that handler does not claim it.
' Chart-related task types resolve the owning chart record from the database, find its open
' Kartonok form and recolour the matching row's EESZT cell. Prescription results also go to the
' ERCPS view when one exists.
Imports System.Windows.Forms
Imports DevComponents.DotNetBar.Bar
Imports telroZo
Imports telroZo.BarCodeFuncs
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.nedRecept.Gyogyszereles


Partial Public Class NucleusMD

#Region "EESZT Feldolgozás"

    Private Sub EESZTProgressHandler(sender As Object, e As EESZTTaskEventArgs)
        With e
            ' A True return means the event is fully handled, so no window on this form is
            ' touched.
            If NucleusApp.EESZTProgressHandler(sender, .TaskType, .Result, .RefId) Then Exit Sub
            Select Case .TaskType
                Case "R"
                    ' Task type "R" drops this form's EESZT reference.
                    EESZT = Nothing
                Case "DS", "DR", "DC"
                    ' The eDocument window waits disabled for its request: it shows the new state and is enabled again.
                    CType(NucleusApp.AppForms.EDocuments, Common.TreeNaplo)?.ReloadData()
                Case "KS"
                    Dim f As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, .RefId)
                    ' A follow-up "KE" task for the same RefId is queued, and the queue is run at
                    ' once, only on success and only when that chart is not open. An open chart
                    ' gets nothing here.
                    If .Result = 1 AndAlso f Is Nothing Then
                        EESZTService.QueueTask("KE", .RefId, 0)
                        ProcessTasks()
                    End If
                ' Each type first finds the RecordID of the patient's base chart (type Törzs* or
                ' AmbulansBetegKarton) from RefId. It then picks the panel and table control that
                ' list the item. A query returning nothing leaves RecID at 0.
                Case "PA", "PB", "PK", "PO", "PR"
                    Dim RecID As Long
                    Dim RecType As String = ""
                    Dim ControlName As String = ""
                    Select Case .TaskType
                        Case "PA"
                            RecID = If(NucleusApp.DBConn.RunScalarQry($"SELECT TOP(1) K.RecordID FROM XMLSD X INNER JOIN Kartonok K ON K.ROOT=X.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND X.XID={.RefId}"), 0)
                            RecType = "ALLERGIAK"
                            ' Flag 1 routes the result to the drug allergy table; any other flag
                            ' routes it to the general allergy table.
                            If .Flag = 1 Then
                                ControlName = "_GYOGYSZ_ALLERGIAK"
                            Else
                                ControlName = "_ALT_ALLERGIAK"
                            End If

                        Case "PO"
                            ' Vaccinations take the chart id directly from the XMLSD REF column
                            ' instead of joining Kartonok.
                            RecID = If(NucleusApp.DBConn.RunScalarQry($"SELECT REF FROM XMLSD WHERE XID={.RefId}"), 0)
                            RecType = "OLTASOK"
                            ControlName = "OLTASOK"

                        Case "PB", "PK"
                            RecID = If(NucleusApp.DBConn.RunScalarQry($"SELECT TOP(1) K.RecordID FROM DIAG D INNER JOIN Kartonok K ON K.ROOT=D.PID AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND D.DID={.RefId}"), 0)
                            If .TaskType = "PB" Then
                                RecType = "KRON_BETEGSEGEK"
                                ControlName = "_KRONBET"
                            Else
                                RecType = "KOR_BETEGSEGEK"
                                ControlName = "_KORBET"
                            End If

                        Case "PR"
                            RecID = If(NucleusApp.DBConn.RunScalarQry($"SELECT TOP(1) K.RecordID FROM Receptek R INNER JOIN Kartonok K ON K.ROOT=R.Root AND (K.Type Like 'Törzs%' OR K.TYPE='AmbulansBetegKarton') AND R.RecordID={.RefId}"), 0)
                            RecType = "ALL.GYOGYSZEREK"
                            ControlName = "_ALL_GYOGYSZEREK"

                    End Select
                    Dim form As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, RecID)
                    ' If the chart is not open, there is no row to update and the result is not
                    ' shown.
                    If form Is Nothing Then Exit Sub
                    ' DirectCast throws if the control found is not a nedTableView. Every row is
                    ' read as an EESZTRec.
                    Dim gv As nedTableView = DirectCast(form.FindPanel(RecType).GetControl(ControlName, False), nedTableView)
                    For Each ir As EESZTRec In gv.Rows
                        If ir.ID = .RefId Then
                            ' For example, Result -1 gives a red cell with "!" and 1 gives a green
                            ' cell with "X". Any other value keeps the old colour and text, but
                            ' the text still turns white.
                            If .Result = -1 Then
                                ir.EESZT.BackColor = Drawing.Color.Red
                                ir.EESZT.Value = "!"
                            ElseIf .Result = 1 Then
                                ir.EESZT.BackColor = Drawing.Color.Green
                                ir.EESZT.Value = "X"
                            End If
                            ir.EESZT.ForeColor = Drawing.Color.White
                            gv.RefreshTableRow(ir)
                            Exit For
                        End If
                    Next

                Case "RS"
                    Dim RecID As Long
                    Dim pID As Long
                    Dim RootID As Long
                    ' The row is looked up by ID. Parent names the chart form to update, and
                    ' RecordID is the record inside its tables.
                    Dim sqlres As Object() = NucleusApp.DBConn.RunSqlToRow($"SELECT Root, RecordID, Parent, Nap FROM Receptek WHERE ID={ .RefId}")
                    If Not sqlres Is Nothing Then
                        RootID = sqlres(0)
                        RecID = sqlres(1)
                        pID = sqlres(2)

                        Dim pForm As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, pID)
                        If Not pForm Is Nothing Then
                            Dim VLap As VizsgalatiLap = pForm.Content
                            ' The general drug table is searched first, then the acute one. The
                            ' null-conditional lets a chart without the general list fall through
                            ' to the acute list.
                            Dim pgv As nedTableView = VLap.AllGyogyszerek?.Table
                            Dim pr As GyogyszerRec = pgv?.FindRecord(RecID)
                            If pr Is Nothing Then
                                pgv = VLap.AkutGyogyszerek.Table
                                pr = pgv?.FindRecord(RecID)
                            End If
                            If Not pr Is Nothing Then
                                SetFelirValue(pr, pID)
                                ' Here any negative result turns red, not only -1. The cell text
                                ' is set by SetFelirValue rather than here.
                                If .Result < 0 Then
                                    pr.EESZT.BackColor = Drawing.Color.Red
                                ElseIf .Result = 1 Then
                                    pr.EESZT.BackColor = Drawing.Color.Green
                                End If
                                pr.EESZT.ForeColor = Drawing.Color.White
                                pgv.RefreshTableRow(pr)
                            End If
                        End If
                        ' The ERCPS status is set whenever the prescription row exists, even when
                        ' no chart window is open.
                        If Not ERCPS Is Nothing Then ERCPS.SetStatus(.RefId, .Result)
                    End If
            End Select
        End With
    End Sub


#End Region

End Class
