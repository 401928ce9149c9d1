' Dispatches framework events raised by forms, form panels, table views and RTF documents to the
' patient-record, prescription, referral and EESZT actions of the partial class. Each branch first
' picks on the event type, then on the sender's name, root panel, clicked column or the Refer code
' in the event args. The sender is cast directly to the type each branch expects, so a sender of
' another type raises InvalidCastException. Toolbar menu items set up on tab switch carry
' two-digit prefixes that match the Refer codes handled under ItemRightClick.
Imports telroZo
Imports telroZo.Nucleus
Imports telroZo.Common
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedForms
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus.Common.DataModel
Imports System.ComponentModel
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusUGY

#Region "CallbackHandler"
    ''' <summary>
    ''' Single entry point for the callbacks; events and names not listed below fall through with no
    ''' action.
    ''' </summary>
    Friend Sub CallBackHandler(sender As Object, e As nedEventArgs)
#If DEBUG Then
        Debug.Print(e.EventType)
#End If
        Select Case e.EventType
            Case EventTypes.SaveData
                SaveForm(DirectCast(sender, nedForm), Nothing, False)
            Case EventTypes.PrintForm
                Dim nedf = DirectCast(sender, nedForm)
                ' Only the BETEGFORGNAPLO root panel is printed here; print requests from other
                ' panels are ignored.
                Select Case nedf.RootPanel
                    Case "BETEGFORGNAPLO"
                        PrintVizsgLap(nedf)
                End Select
            Case EventTypes.SwitchTab
                Dim nfp = DirectCast(sender, nedFormPanel)
                Select Case nfp.Name
                    Case "DOKUMENTUMOK"
                        ' The documents tab is made editable each time it is switched to.
                        nfp.ReadOnly = False
                        ' Document type codes come sorted from the Lists table, and "Minden
                        ' dokumentum" is put at index 0 so it is the first choice in the filter.
                        Dim doktList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='Dok.típusok' ORDER BY CODE")
                        doktList.Insert(0, "Minden dokumentum")
                        Dim dokt = DirectCast(nfp.GetControl("_DOKUMENTUMOK", False), nedTableView)
                        ' A file dropped on the list goes into the archive (AddArchiveFile).
                        dokt.AllowDrop = True
                        DirectCast(dokt, nedTableView).ShowToolBar("eHr dokumentumok", "Dok. típus:", True, "Dok.lista frissítése", doktList.ToArray, Nothing)
                    Case "GYOGYSZERELES"
                        Dim akt_gyogysz = DirectCast(nfp.GetControl("_AKT_GYOGYSZ", False), nedTableView)
                        ' The leading two digits of these items (12, 03, 08) are the same codes
                        ' the ItemRightClick branch dispatches on.
                        akt_gyogysz.ShowToolBar("Korábbi gyógyszerfelírások", Nothing, False, "EESZT", Nothing, New String() {"12eRecept visszavonása", "03Egyéb szolgáltatók által felírt gyógyszerek", "-", "08Státuszok frissítése"})

                    Case "TOVABBKULDESEK"
                        Dim tov_kuld = DirectCast(nfp.GetControl("_TOVABBKULDESEK", False), nedTableView)
                        ' Codes 11 and 09 here match the resend and delete cases under
                        ' ItemRightClick.
                        tov_kuld.ShowToolBar("", Nothing, False, "EESZT", Nothing, New String() {"11eBeutaló (újra)küldése", "09eBeutaló törlése"})

                End Select
            Case EventTypes.EditValue
                ' closed records that a tagged ListViewItem has already opened a card, so
                ' OpenKarton is not tried as well; a Tag that is not numeric makes CLng throw.
                Dim closed As Boolean = False
                If TypeOf sender Is ListViewItem Then
                    If DirectCast(sender, ListViewItem).Tag IsNot Nothing Then
                        OpenTorzsKartonByRoot(CLng(DirectCast(sender, ListViewItem).Tag))
                        closed = True
                    End If
                End If
                If Not closed Then
                    ' When OpenKarton returns False and Refer is "T", the same Id is opened as a
                    ' root card instead.
                    If Not OpenKarton(e.Id) Then
                        If e.Refer = "T" Then
                            OpenTorzsKartonByRoot(e.Id)
                        End If
                    End If
                End If
            Case EventTypes.ItemDblClick
                Select Case e.Refer
                    Case "Felírás"
                        ' Plain double-click passes False; the ItemDblClickM branch below makes
                        ' the same call with True.
                        telroZo.Nucleus.nedRecept.Gyogyszereles.ProcessGyogyszClick(DirectCast(sender, nedTableView), False, DirectCast(e.Content, GyogyszerRec))
                End Select
            Case EventTypes.ItemDblClickM
                Select Case e.Refer
                    Case "Felírás"
                        telroZo.Nucleus.nedRecept.Gyogyszereles.ProcessGyogyszClick(DirectCast(sender, nedTableView), True, DirectCast(e.Content, GyogyszerRec))
                End Select
            Case EventTypes.LVItemSelect
                Dim ned_tbl = DirectCast(sender, nedTableView)
                Select Case ned_tbl.Name
                    Case "OENOList"
                        ' Only the OENOList table is handled; its inner TableControl is passed on
                        ' together with the event args.
                        NucleusApp.ProcessListViewOENO(DirectCast(sender, nedTableView).TableControl, e)
                End Select
            Case EventTypes.NewKeyPress
            Case EventTypes.LVColumnClick
                Dim ned_tbl = DirectCast(sender, nedTableView)
                Select Case ned_tbl.Name
                End Select
            Case EventTypes.ContentChange
                Dim QueueTbl = DirectCast(sender, nedTableView)
                Select Case QueueTbl.Name
                    Case "_AKT_GYOGYSZ"
                        Dim actGyK = DirectCast(e.Content, GyogyszerRec)
                        ' The clicked column decides the action: "Felírás" runs prescribing,
                        ' "EESZT" does nothing, and any other column opens the prescription by ID
                        ' in the parent panel, which must be a nedFormPanel.
                        If QueueTbl.TableControl.GetClickedColumnnName = "Felírás" Then
                            telroZo.Nucleus.nedRecept.Gyogyszereles.ProcessGyogyszClick(DirectCast(sender, nedTableView), False, DirectCast(e.Content, GyogyszerRec))
                        ElseIf QueueTbl.TableControl.GetClickedColumnnName = "EESZT" Then
                            '   Megteljesítettk érvényes eRecept
                        Else
                            OpenRecept(DirectCast(QueueTbl.Parent, nedFormPanel), actGyK.ID, "T", False)
                        End If
                    Case "_TOVABBKULDESEK"
                        ' Opens the report of the selected referral row, passing -1 and the global
                        ' AutoSave setting.
                        NucleusApp.OpenReport(QueueTbl.SelectedID, -1, NucleusApp.GlobalOptions.AutoSave)
                    Case "GYSELIST"
                        ' No popup while focus is in a text input, so typing in the list is not
                        ' interrupted.
                        If Not TypeOf QueueTbl.ActiveControl Is nedTextInput Then
                            Dim gdc = New GyogyszDetailCtl
                            ' The search name is the second column of the first selected row; with
                            ' no selection or an empty name, no detail popup is shown.
                            Dim NevKeres As String = If(QueueTbl.TableControl.SelectedItems.Count > 0, QueueTbl.TableControl.SelectedItems(0).SubItems(1).Text, "")
                            If NevKeres.Length > 0 Then
                                gdc.UpdateContent(NevKeres)
                                NucleusApplication.ShowPopup(gdc, QueueTbl)
                            End If
                        End If
                End Select
            Case EventTypes.ItemRightClick
                Dim DocKartyaView = DirectCast(sender, nedTableView)
                Select Case e.Refer
                    Case "02"
                        EESZTStartCheckGyKiv(DirectCast(sender, nedTableView))
                    Case "07",
                         "03"
                        ' The TAJ is found by joining the card's ExtraID to TAJ.Root for the PID
                        ' of the form's content; "03" opens the viewer in mode 2 and "07" in mode
                        ' 0, while the documents toolbar uses mode 1.
                        Dim TAJ = CStr(NucleusApp.DBConn.RunScalarQry("SELECT T.TAJ FROM KARTONOK K INNER JOIN TAJ T ON K.ExtraID=T.Root AND K.RecordID=" & DirectCast(DocKartyaView.FindForm, nedForm).Content.PID.ToString))
                        If e.Refer = "03" Then
                            OpenEHRDlr(2, TAJ)
                        Else
                            OpenEHRDlr(0, TAJ)
                        End If
                    Case "05"
                        EESZTQueueKatReSend(DirectCast(sender, nedTableView))
                    Case "06"
                        ' AndAlso short-circuits, so the confirmation is asked only when EESZT is
                        ' enabled and a row with a positive ID is selected.
                        If EESZTFunctions.EESZTEnabled(False) AndAlso DocKartyaView.SelectedID > 0 AndAlso NucleusApplication.ShowYesNoQuestion("eKatalógus törlése", "Biztos, hogy törli a katalógusbejegyzést az EESZT-ből?", Nothing) Then
                            EESZTStartKatDelete(DirectCast(sender, nedTableView))
                        End If
                    Case "08"
                        UpdateAkutGyogyszerList(DirectCast(DocKartyaView.FindForm, nedForm).Content)
                    Case "09"
                        ' Same guard as catalogue deletion: EESZT enabled, a positive selected ID,
                        ' then user confirmation.
                        If EESZTFunctions.EESZTEnabled(False) AndAlso DocKartyaView.SelectedID > 0 AndAlso NucleusApplication.ShowYesNoQuestion("eBeutaló törlése", "Biztos, hogy törli az eBeutalót az EESZT-ből?", Nothing) Then
                            EESZTFunctions.StartBeuDelete(EESZT, DocKartyaView)
                        End If
                    Case "11"
                        EESZTQueueBEUReSend(DocKartyaView)
                    Case "12"
                        If EESZTFunctions.EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                            Dim AktKart As nedForm, rrcp As RevokeERcpt
                            AktKart = CType(DocKartyaView.FindForm, nedForm)
                            ' The revoke handler is attached only for the modal dialog's lifetime
                            ' and removed before Dispose, so the dialog keeps no reference to this
                            ' class.
                            rrcp = New RevokeERcpt(AktKart.RecID)
                            AddHandler rrcp.RcptRevoking, AddressOf EEESZTRevokeERecept
                            rrcp.ShowDialog()
                            RemoveHandler rrcp.RcptRevoking, AddressOf EEESZTRevokeERecept
                            rrcp.Dispose()
                            ' The medication list is refreshed after the dialog closes, whatever
                            ' the user did in it.
                            UpdateAkutGyogyszerList(DirectCast(AktKart.Content, Kartonok.VizsgalatiLap))
                        End If
                End Select
            Case EventTypes.ToolbarItemRightClick
                Dim ned_ctrl = DirectCast(sender, nedTableView)
                Dim nfp = DirectCast(ned_ctrl.Parent, nedFormPanel)
                Select Case ned_ctrl.Name
                    Case "_AKT_GYOGYSZ"
                        telroZo.Nucleus.nedRecept.Gyogyszereles.KorabbiGyogyszerek(nfp)
                    Case "_DOKUMENTUMOK"
                        OpenEHRDlr(1, Person.GetTAJ(nfp.RecordRoot))
                End Select
            Case EventTypes.ItemDelete
                Dim DocKartyaView = DirectCast(sender, nedTableView)
                Select Case DocKartyaView.Name
                    Case "_TOVABBKULDESEK"
                        ' The event is cancelled first, so any row removal is done only by this
                        ' handler's own call to DeleteTableRow.
                        e.Cancel = True
                        Dim aktbeu = DirectCast(DocKartyaView.FindForm, nedForm)
                        Dim status As Integer = CInt(NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Kartonok WHERE RecordID=" & aktbeu.RecID.ToString))
                        ' Status bit 2 marks the referral as already reported: status 3 gives 3
                        ' And 2 = 2 and is refused, status 1 gives 0 and goes on. The status is
                        ' read for the form's RecID, while deletion uses the selected row's ID.
                        If (status And 2) = 2 Then
                            NucleusApplication.ShowError("Beutaló törlése", "A beutaló már lejelentésre került, így nem törölhető!", aktbeu)
                        Else
                            Dim aktID As Long = DocKartyaView.SelectedID
                            ' If EESZT is enabled and a "BS" task exists for the row, deletion is
                            ' refused until that task is gone.
                            If EESZTFunctions.EESZTEnabled(True) AndAlso EESZTTaskExits("BS", aktID) Then
                                NucleusApplication.ShowError("eBeutaló törlése", "Az eBeutaló csak az EESZT-ből való visszahívást követően törölhető!", aktbeu)
                            ElseIf NucleusApplication.ShowYesNoQuestion("Beutaló törlése", "Biztos, hogy törölni akarja a beutalót?", aktbeu) Then
                                ' Stored document and data are deleted before the row leaves the
                                ' view, so the view never drops a row whose data deletion was not
                                ' attempted.
                                NucleusApp.DeleteDocAndData(aktID)
                                DocKartyaView.DeleteTableRow(aktID)
                            End If
                        End If
                End Select

            Case EventTypes.PrintQuery
                Dim rtfDoc = DirectCast(sender, RTFDocument)
                ' Documents named AmbLap are queued by their ParentID as documents; every other
                ' document is queued by its own RecordID as a referral.
                If rtfDoc.DocName = "AmbLap" Then
                    EESZTQueueDocSend(rtfDoc.ParentID, e.Id)
                Else
                    EESZTQueueBeutSend(rtfDoc.RecordID, e.Id)
                End If
            Case EventTypes.AddArchiveFile
                Dim nfp = DirectCast(sender, nedTableView)
                ' The dropped file arrives in e.Refer and is archived for the table's parent
                ' panel.
                NucleusApp.AddFileToArchive(DirectCast(nfp.Parent, nedFormPanel), e.Refer)
        End Select
    End Sub
#End Region


End Class
