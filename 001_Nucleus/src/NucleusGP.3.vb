' Routes the UI callback events of the form engine to the practice's handlers. CallBack sends
' nedEventArgs to NucleusApp.CallBackHandler first and calls the local CallBackHandler only when
' that returns False. Every other event is treated as an oEventArgs and routed first by the
' sender's runtime type (form panel, report form, RTF document, list view or form) and then by its
' message string. Most branches find the hosting form with FindForm, cast its Content to the
' karton model in use, and then call helpers that open documents, fill panel controls or query
' NucleusApp.DBConn. Several helpers receive AddressOf Me.CallBack, so events raised by the panels
' and dialogs they open come back into this same method.
Imports System.IO
Imports System.Drawing.Printing
Imports Nucleus.Constants
Imports telroZo
Imports telroZo.Nucleus
Imports telroZo.Common
Imports telroZo.Common.Utility
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.Utility
Imports telroZo.Nucleus.Common.ADOUtils
Imports telroZo.Nucleus.Common.XmlFunctions
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Data
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.FormManager
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.EESZT.EESZTFunctions
Imports telroZo.Nucleus.nedRecept
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus.NucleusApplication

Partial Public Class NucleusGP
    ''' <summary>
    ''' Single entry point for events from panels, reports, documents, lists and forms. The sender's
    ''' runtime type picks the outer branch and Arg.Message picks the case. A message with no
    ''' matching case, or a sender of any other type, is ignored without feedback.
    ''' </summary>
    Friend Sub CallBack(ByVal sender As Object,
                        ByVal e As EventArgs)

        ' nedEventArgs never reach the oEventArgs routing below. The application-wide handler gets
        ' the first chance, the local CallBackHandler runs only when it returns False, and Exit
        ' Sub ends the call either way.
        If TypeOf e Is nedEventArgs Then
            If Not NucleusApp.CallBackHandler(sender, CType(e, nedEventArgs)) Then
                CallBackHandler(sender, CType(e, nedEventArgs))
            End If
            Exit Sub
        End If
        ' Any other EventArgs must be an oEventArgs, or CType throws. Message selects the action.
        ' Source names the raising control or carries a payload such as SQL text or a URL. Target
        ' is the control itself, and Key carries extra data for a few cases.
        Dim Arg As Common.oEventArgs = CType(e, oEventArgs)
        Dim ctl As Control

        If TypeOf sender Is nedFormPanel Then
            ' Target is cast once here because many cases below test ctl.Name or ctl.Text. For
            ' panel events Target must therefore be a Control or Nothing.
            ctl = CType(Arg.Target, Control)
            Dim oPanel As nedFormPanel = CType(sender, nedFormPanel)
            Select Case Arg.Message
                ' GetAnamn and ShowAnam share this code and are told apart by their first letter.
                ' ShowAnam first opens the anamnesis panel on the current tab page. GetAnamn
                ' always rewrites the EPROFIL browser, while ShowAnam writes it only while
                ' DocumentText is still empty, so reopening the panel keeps content that was
                ' already loaded.
                Case "GetAnamn", "ShowAnam"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    Dim Lap As Common.DataModel.Kartonok.VizsgalatiLap = CType(frm.Content, Common.DataModel.Kartonok.VizsgalatiLap)
                    If Arg.Message.StartsWith("S") Then Lap.ShowAnamnPanel(CType(frm.CurrentPage, nedTabPage), "AnamPanel", AddressOf Me.CallBack)
                    ' The null-conditional operator makes ePanel Nothing when no anamnesis panel
                    ' exists, so the rewrite below is skipped instead of throwing.
                    Dim ePanel As WebBrowser = CType(Lap.AnamnPanel?.GetControl("EPROFIL", False), WebBrowser)
                    If ePanel IsNot Nothing AndAlso Not ePanel.IsDisposed AndAlso (Arg.Message.StartsWith("G") OrElse ePanel.DocumentText = "") Then
                        ' OpenNew(True) starts a fresh document before the anamnesis HTML
                        ' generated for Lap.PID is written, so the old page is not appended to.
                        ePanel.Document.OpenNew(True)
                        ePanel.Document.Write(Common.DataModel.Person.CreateAnamnHTML(Lap.PID))
                    End If
                ' Closing the anamnesis panel needs the examination sheet behind the form, because
                ' the panel belongs to the VizsgalatiLap and not to the form panel.
                Case "ClsAnmPnll"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    Dim Lap As Common.DataModel.Kartonok.VizsgalatiLap = CType(frm.Content, Common.DataModel.Kartonok.VizsgalatiLap)
                    Lap.HideAnamnPanel()
                ' The CoVid tracking popup opens on the panel's parent tab page only when
                ' CovidFunctionsEnabled is set. Otherwise an unavailable-feature notice is shown,
                ' anchored to the form.
                Case "CoVidKat"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    If CovidFunctionsEnabled Then
                        Dim Lap As Common.DataModel.Kartonok.VizsgalatiLap = CType(frm.Content, Common.DataModel.Kartonok.VizsgalatiLap)
                        Lap.ShowPopupPanel(CType(oPanel.Parent, nedTabPage), "CoVidRec", Nothing, AddressOf Me.CallBack)
                    Else
                        NucleusApp.ShowInfo("CoVid követés", "Ez a funkció jelenleg nem elérhető.", frm)
                    End If
                ' Creates a new CoVid status entry for the panel's record root; the second
                ' argument is passed as Nothing.
                Case "NewCovStat"
                    NewCoVidStat(oPanel.RecordRoot, Nothing)
                Case "CovOSZIR"
                    ' The OSZIR data is created with type CV for the panel's record root, using
                    ' the DATUM control value exactly as entered.
                    NucleusApp.CreateOSZIRData("CV", oPanel.RecordRoot, oPanel.GetControlValue("DATUM"))
                ' The status sheet opens on the tab page that holds the panel and is given this
                ' CallBack, so its own events return here.
                Case "AddStat"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    Dim lap As Common.DataModel.Kartonok.VizsgalatiLap = CType(frm.Content, Common.DataModel.Kartonok.VizsgalatiLap)
                    lap.ShowStatusLap(CType(oPanel.Parent, nedTabPage), AddressOf Me.CallBack)
                ' SpecialKey reacts to only two source controls, and only on forms whose record is
                ' already saved (RecID > 0). An editable TP_DATUM starts TPChange, and TAJSZAM
                ' starts the TAJ change flow. Hosts that are not a nedForm are ignored.
                Case "SpecialKey"
                    If TypeOf oPanel.FindForm() Is nedForm Then
                        Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                        ' Thanks to AndAlso, ctl is cast to nedTextInput only after Source has
                        ' matched TP_DATUM. Controls with other sources are never cast.
                        If Arg.Source = "TP_DATUM" AndAlso Not CType(ctl, nedTextInput).ReadOnly AndAlso frm.RecID > 0 Then
                            TPChange(frm)
                        ElseIf Arg.Source = "TAJSZAM" AndAlso frm.RecID > 0 Then
                            Common.DataModel.Person.TAJChange(frm, CType(Arg.Target, nedTextInput), AddressOf Me.CallBack)
                        End If
                    End If
                ' The workplace entry is deleted only on a Torzskarton form and only after the
                ' user answers yes. On other content types this message does nothing.
                Case "DelRec"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    If TypeOf frm.Content Is Common.DataModel.Kartonok.Torzskarton Then
                        Dim kar As Common.DataModel.Kartonok.Torzskarton = CType(frm.Content, Common.DataModel.Kartonok.Torzskarton)
                        If ShowYesNoQuestion("Törlés", "Biztos, hogy törli a munkahely/jogviszony adatait?", frm) Then kar.DelMunkahely()
                    End If
                ' Stepping works in two modes. On the MUNKAHELY panel it moves by the JV sequence
                ' number. PrevRec stops at 1, and NextRec stops when the current Munkahely has no
                ' stored record (RecordID <= 0), so it cannot step beyond an unsaved entry. On any
                ' other panel it steps through status sheets ordered by their time key.
                Case "PrevRec", "NextRec"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    If TypeOf frm.Content Is Common.DataModel.Kartonok.Torzskarton Then
                        Dim kar As Common.DataModel.Kartonok.Torzskarton = CType(frm.Content, Common.DataModel.Kartonok.Torzskarton)
                        If oPanel.Name = "MUNKAHELY" Then
                            ' CInt throws if JV is empty or not numeric. Example: with JV = 3,
                            ' PrevRec calls SetMunkahely with 2 and NextRec calls it with 4.
                            Dim jv = CInt(oPanel.GetControlValue("JV"))
                            If Arg.Message = "PrevRec" Then
                                If jv <= 1 Then Exit Sub
                                kar.SetMunkahely(kar.Munkahely, jv - 1)
                            Else
                                If kar.Munkahely.RecordID <= 0 Then Exit Sub
                                kar.SetMunkahely(kar.Munkahely, jv + 1)
                            End If
                        Else
                            Dim filt As String
                            ' The key is placed inside a SQL string literal, so its apostrophes
                            ' are doubled. For a current key K, PrevRec appends a condition [KEY]
                            ' < K sorted descending, so the nearest earlier sheet comes first.
                            ' NextRec uses > and ascending order, so the nearest later sheet comes
                            ' first.
                            Dim ido As String = Replace(kar.StatuszLap.GetControlValue("ALAPSTATUS_IDO"), "'", "''")
                            If Arg.Message = "PrevRec" Then
                                filt = " And [KEY]<'" & ido & "' ORDER BY [KEY] DESC"
                            Else
                                filt = " AND [KEY]>'" & ido & "' ORDER BY [KEY] ASC"
                            End If
                            kar.SetStatuszLap(kar.StatuszLap, Nothing, Nothing, "", filt)
                        End If
                    End If
                Case "SearchIdo"
                    ' Appointment search is offered only when ProgramOptions contains the letter
                    ' I. The dialog starts from the current KGY_KOD. A non-empty NEAK9 result
                    ' replaces that code. When formatted text comes back, it is appended in bold
                    ' to the hosting RTFDocument and the chosen Idopont is stored as its
                    ' RefObject.
                    If NucleusApp.ProgramOptions.Contains("I") Then
                        Dim irat As Common.RTFDocument = CType(oPanel.FindForm(), Common.RTFDocument)
                        ' The Using block disposes the search dialog only after all its results
                        ' have been read.
                        Using idoSearch As New EPUv2IdoSearch(EESZT, irat.RootID, -1)
                            idoSearch.ShowDialog(oPanel.GetControlValue("KGY_KOD"))
                            If idoSearch.NEAK9.Length > 0 Then oPanel.SetControlValue("KGY_KOD", idoSearch.NEAK9)
                            If idoSearch.FormattedText IsNot Nothing Then
                                irat.AddText(idoSearch.FormattedText, RTFDocument.FontStyle.Bold, False)
                                irat.RefObject = idoSearch.Idopont
                            End If
                        End Using
                    Else
                        NucleusApp.ShowInfo("Időpontok keresése", "Ez a funkció jelenleg nem elérhető.", Nothing)
                    End If
                ' Each ticked PK checkbox opens its own new document for the patient (ExtraID).
                ' Several documents can open in one call, in the order the checks appear.
                Case "OpenPKForms"
                    With CType(oPanel.FindForm(), nedForm)
                        If oPanel.CBStat("PK4") Then NewRtfDoc(.ExtraID(), "rtf_deme", 1, True, Nothing)
                        ' The PK12 variant depends on the absolute value returned by GetSexAndAge:
                        ' above 17 opens rtf_beck, otherwise rtf_beck7. Example: 18 or -18 gives
                        ' rtf_beck, and 12 gives rtf_beck7.
                        If oPanel.CBStat("PK12") Then NewRtfDoc(.ExtraID(), CType(IIf(Math.Abs(Common.DataModel.Person.GetSexAndAge(.ExtraID)) > 17, "rtf_beck", "rtf_beck7"), String), 1, True, Nothing)
                        ' FINDRISC2 is opened as a report through NewReport on the hosting form,
                        ' not as an RTF document.
                        If oPanel.CBStat("PK13") Then NewReport(CType(oPanel.FindForm(), nedForm), "FINDRISC2", 1, True, "FINDRISC2")
                        If oPanel.CBStat("PK16") Then NewRtfDoc(.ExtraID(), "rtf_egert", 1, True, Nothing)
                        If oPanel.CBStat("PK17") Then NewRtfDoc(.ExtraID(), "rtf_dohany", 1, True, Nothing)
                        If oPanel.CBStat("PK18") Then NewRtfDoc(.ExtraID(), "rtf_alko", 1, True, Nothing)
                        If oPanel.CBStat("PK20") Then
                            ' PK20 opens a questionnaire only for ages 2 to 17, chosen by age
                            ' band. Ages 11–17 get rtf_sdq3, 5–10 get rtf_sdq2 and 2–4 get
                            ' rtf_sdq1. Example: age 7 opens rtf_sdq2, while age 1 or 18 opens
                            ' nothing.
                            Dim eletkor As Integer = Common.DataModel.Person.CalcEletkor(Common.DataModel.Person.GetDOB(.ExtraID), DateIntervals.Years)
                            If eletkor > 1 AndAlso eletkor < 18 Then
                                NewRtfDoc(.ExtraID(), CType(IIf(eletkor > 10, "rtf_sdq3", IIf(eletkor > 4, "rtf_sdq2", "rtf_sdq1")), String), 1, True, Nothing)
                            End If
                        End If
                        If oPanel.CBStat("PK54") Then NewRtfDoc(.ExtraID(), "rtf_Apnoe", 1, True, Nothing)
                    End With
                ' Quick invoicing is refused in a group-practice setup (GroupPrx). Otherwise Gyik
                ' becomes 1 when the DIAGNOZIS list of ORVOSIVELEMENY contains Z0240 as tested by
                ' ContainsData(2, ...), and 0 otherwise. The invoice is made for the karton's
                ' person, dated with the examination date of this record.
                Case "CreateSzla"
                    With CType(oPanel.FindForm(), nedForm)
                        Dim Gyik As Integer
                        If Not NucleusApp.GroupPrx Then
                            Gyik = 0
                            ' FindPanel and FindListView are not checked for Nothing, so the form
                            ' must contain the ORVOSIVELEMENY panel with a DIAGNOZIS list.
                            Dim LV As nedListView = .FindPanel("ORVOSIVELEMENY").FindListView("DIAGNOZIS")
                            If LV.ContainsData(2, "Z0240") Then Gyik = 1
                            NucleusApp.NewSzla(CType(.Content, Common.DataModel.Kartonok.IKarton).PersonalData, Gyik, Common.DataModel.Kartonok.VizsgalatiLap.GetVizsgDate(.RecID), AddressOf Me.CallBack)
                        Else
                            NucleusApp.ShowInfo("Számlázás", "A gyors számlakészítés funkció csoportpraxis környezetben nem használható.", .FindForm())
                        End If
                    End With
                ' Customer handling for invoices is delegated to SzlaVevok with the panel.
                Case "SzlaVevo"
                    SzlaVevok(oPanel)
                ' The eProfil can only be fetched for a saved karton, where RecID 0 means unsaved.
                ' It also needs a successful silent EESZT session check. A placeholder page in the
                ' panel's own background colour is shown while the fetch started by
                ' EESZTStartGetProfil runs, and the download button is disabled so it cannot be
                ' pressed again in the meantime.
                Case "GeteProfil"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    If frm.RecID = 0 Then
                        ShowWarrning("eProfil", "Az eProfil megtekintése előtt a kartont el kell menteni.", frm)
                    ElseIf IsEESZTOKSilent(True) Then
                        Dim ePanel As WebBrowser = CType(oPanel.GetControl("EPROFIL", False), WebBrowser)
                        Dim clr As Color = oPanel.BackColor
                        ' The background colour is written as #RRGGBB with two upper-case hex
                        ' digits per channel. Example: R=240, G=240, B=240 gives #F0F0F0, so the
                        ' placeholder blends into the panel.
                        ePanel.Document.Write("<!DOCTYPE html><html><body style=""background-color: #" & clr.R.ToString("X2") & clr.G.ToString("X2") & clr.B.ToString("X2") & "; font-family: Segoe UI; height: 100%"">" & "<div style=""height: 100%; width: 100%;"">" & "<p style=""height:100%; display:block; text-align:center; vertical-align:middle"">Az eProfil lekérése folyamatban van.</p>" & "</div></body></html>")
                        ePanel.Refresh()
                        ' The break-glass flag is True only when the BREAKGL control value equals
                        ' Boolean.TrueString, which is "True".
                        EESZTStartGetProfil(frm.RecID, ePanel, (oPanel.GetControlValue("BREAKGL") = Boolean.TrueString))
                        oPanel.GetControl("_DLNDEPROFIL", False).Enabled = False
                    Else
                        ShowWarrning("eProfil", "Az eProfil megtekintéséhez be kell jelentkezni az EESZT rendszerbe.", frm)
                    End If
                Case "SendToEPRO"
                    ' Both checks must pass. AndAlso skips the login check entirely when EESZT is
                    ' disabled.
                    If EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                        EESZTQueueProUpdate(CType(oPanel.FindForm(), nedForm))
                    End If
                ' The eProfil browser encodes actions in the navigation URL, with parts split on
                ' underscores. about:get_<id> fetches an item, about:del_<id>_<n> deletes one, and
                ' about:edt_<id>_<n> opens the record editor. Any other prefix or part count is
                ' ignored. CLng throws if the last part is not numeric.
                Case "WVNavigating"
                    Dim tmp = Arg.Source.Split("_"c)
                    If tmp.Length = 2 AndAlso tmp(0) = "about:get" Then
                        EESZTStartGetProfilAdat(tmp(1), CType(sender, Control))
                    ElseIf tmp.Length = 3 AndAlso tmp(0) = "about:del" Then
                        EESZTStartDelProfilAdat(tmp(1), CLng(tmp(2)), CType(sender, Control))
                    ElseIf tmp.Length = 3 AndAlso tmp(0) = "about:edt" Then
                        Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                        ' With New does not dispose the object by itself, so Dispose is called
                        ' after ShowDialog. The EESZTID is built from the id part and the numeric
                        ' part of the URL.
                        With New eProRecord(EESZT, frm.ExtraID, New EESZTID(tmp(1), CLng(tmp(2))))
                            .ShowDialog()
                            .Dispose()
                        End With
                    End If
                ' These change and validation messages go straight to NucleusApp handlers, which
                ' get the original sender and the full event args.
                Case "GYSETipChanged"
                    NucleusApp.GYSESablon(sender, Arg)
                Case "IGAChanged"
                    NucleusApp.IGAEvents(sender, Arg)
                Case "LOFChanged"
                    NucleusApp.LOFEvents(sender, Arg)
                Case "ValidateLOF"
                    NucleusApp.VENValidation(sender, Arg)
                Case "VENChanged"
                    NucleusApp.VENEvents(sender, Arg)
                Case "ValidateVEN"
                    NucleusApp.VENValidation(sender, Arg)
                ' The panel is saved through NucleusApp with zero for both numeric arguments.
                Case "SavePanel"
                    NucleusApp.SavePanelToDB(oPanel, 0, 0)
                Case "F1Pressed"
                    F1Lists(oPanel, oPanel.FindForm, Arg)
                ' Alt+F1 passes the selected text of the target to ExpandF1Lists under the name of
                ' the target control. For any control on the ISKOLA panel, the list name ISKOLA is
                ' used instead. Nothing happens when no text is selected or the target is not a
                ' text control.
                Case "AltF1Pressed"
                    Dim szotarName As String = ""
                    Dim targetName As String = ctl.Name
                    If TypeOf Arg.Target Is nedTextInput Then
                        szotarName = CType(TryCast(Arg.Target, nedTextInput), TextBoxBase).SelectedText
                    ElseIf TypeOf Arg.Target Is TextBox Then
                        szotarName = TryCast(Arg.Target, TextBox).SelectedText
                    ElseIf TypeOf Arg.Target Is RichTextBox Then
                        szotarName = TryCast(Arg.Target, RichTextBox).SelectedText
                    End If
                    ' On the ISKOLA panel, every control feeds the same ISKOLA list, whatever the
                    ' individual control is called.
                    If oPanel.Name = "ISKOLA" Then targetName = "ISKOLA"
                    If szotarName.Length > 0 Then NucleusApp.ExpandF1Lists(targetName, szotarName)
                Case "F2Pressed"
                    ' F2 on VISSZA_DATUM opens the picker for the return-visit time. F2 on any
                    ' other control falls back to the generic F2 lists.
                    If Arg.Source = "VISSZA_DATUM" Then
                        SelectVisszRendTime(oPanel, CType(Arg.Target, Control))
                    Else
                        F2Lists(oPanel, oPanel.FindForm(), Arg)
                    End If
                Case "F3Pressed"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    ' F3 on one of the nine listed measurement fields opens that field's chart for
                    ' the patient. F3 on any other field shows the history popup of its earlier
                    ' values.
                    Select Case ctl.Name
                        Case "MAGASSAG", "TESTSULY", "BMI", "PULZUS", "VERNYOMAS", "TSULY", "THOSSZ", "VERCUK", "VEROX"
                            ShowChart(frm.ExtraID, oPanel, CType(Arg.Target, Control))
                        Case Else
                            Common.DataModel.Kartonok.VizsgalatiLap.ShowHistoryPopup(frm.ExtraID, oPanel, CType(Arg.Target, Control))
                    End Select
                ' A unit suffix is cut from the field text before parsing: two characters for
                ' TSULY and three for the other fields. Example: "3250 g" in TSULY leaves 3250,
                ' while "102 cm" in MAGASSAG leaves 102.
                Case "CalcPE"
                    Dim nErtek As String = CType(Arg.Target, nedTextInput).Text
                    If ctl.Name = "TSULY" Then
                        nErtek = nErtek.Substring(0, nErtek.Length - 2)
                    Else
                        nErtek = nErtek.Substring(0, nErtek.Length - 3)
                    End If
                    Dim tSzam As Double
                    ' Nothing is set unless both the number and the ALAPSTATUS_IDO date parse. Age
                    ' is computed in months-and-years at that status date. Sex maps Nem = "1" to F
                    ' and any other value to L. The percentile goes to PE_TH for length fields and
                    ' to PE_TS for weight fields.
                    If Double.TryParse(nErtek, tSzam) Then
                        With CType(oPanel.FindForm(), nedForm)
                            Dim oBeteg As Common.DataModel.Person = CType(.Content, Common.DataModel.Kartonok.IKarton).PersonalData
                            Dim tDatum As Date
                            If Date.TryParse(oPanel.GetControlValue("ALAPSTATUS_IDO"), tDatum) Then
                                Dim nEletkor As Integer = Common.DataModel.Person.CalcEletkor(CDate(oBeteg.SzulIdo), tDatum, DateIntervals.MonthsAndYears)
                                Dim cNem As Char = CType(IIf(oBeteg.Nem = "1", "F", "L"), Char)

                                Dim Percentil As String = ""
                                Select Case ctl.Name
                                    Case "MAGASSAG", "THOSSZ"
                                        Percentil = CalcPercentil(nEletkor, cNem, "H"c, tSzam)
                                        oPanel.SetControlValue("PE_TH", Percentil)
                                    Case "TESTSULY"
                                        Percentil = CalcPercentil(nEletkor, cNem, "T"c, tSzam)
                                        oPanel.SetControlValue("PE_TS", Percentil)
                                    Case "TSULY"
                                        ' TSULY is divided by 1000 before the T lookup. Example:
                                        ' 3250 becomes 3.25, the scale TESTSULY is looked up on.
                                        Percentil = CalcPercentil(nEletkor, cNem, "T"c, tSzam / 1000)
                                        oPanel.SetControlValue("PE_TS", Percentil)
                                End Select
                            End If
                        End With
                    End If
                Case "SaveMagiRcpt"
                    CType(oPanel.FindForm(), RTFSablon).SaveMagiRcpt()
                ' The care log is printed for the chosen range only when the dialog result
                ' converts to 0. Any other result skips printing.
                Case "ApolasiNaplo"
                    With CType(oPanel.FindForm, nedForm)
                        Using dlg As New CheckBoxDlg
                            If CInt(dlg.ShowDialog("Ápolási napló", "Válassza ki az időszakot:", NucleusApp.GUI.DPIScale, True, New String() {})) = 0 Then
                                PrintApolasiNaplo(.ExtraID, dlg.DateFrom, dlg.DateTo)
                            End If
                        End Using
                    End With
                ' UjIrat and BeutaloIras open the same template tree and differ only in the two
                ' Boolean flags. The returned tuple holds a template name and a number. GyKivIg
                ' and BiankoRcpt have dedicated print routines, names starting with rtf_ open an
                ' RTF document, and all other names open a report. A Nothing or empty name does
                ' nothing.
                Case "UjIrat", "BeutaloIras"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    Dim Dlg As TreeViewDlg
                    If Arg.Message = "UjIrat" Then
                        Dlg = New TreeViewDlg("Iratminták", "<b>Válasszon az iratminták közül:</b>", New Size(540, 540), "nedReport','RTFDoc", False, True)
                    Else
                        Dlg = New TreeViewDlg("Iratminták", "<b>Válasszon az iratminták közül:</b>", New Size(540, 540), "nedReport','RTFDoc", True, False)
                    End If
                    Dim Riport As Tuple(Of String, Integer) = Dlg.ShowDlg
                    ' The dialog is disposed right after ShowDlg, because only the returned tuple
                    ' is used afterwards.
                    Dlg.Dispose()
                    If Riport IsNot Nothing AndAlso Riport.Item1 <> "" Then
                        If Riport.Item1 = "GyKivIg" Then
                            PrintGyKivEng(frm.ExtraID)
                        ElseIf Riport.Item1 = "BiankoRcpt" Then
                            PrintBiankoRecept(frm.ExtraID)
                        Else
                            If Riport.Item1.StartsWith("rtf_") Then
                                NewRtfDoc(frm, Riport.Item1, Riport.Item2, True, Nothing)
                            Else
                                NewReport(frm, Riport.Item1, Riport.Item2, True, Nothing)
                            End If
                        End If
                    End If
                ' The root id comes from whichever form type hosts the panel. Any host that is not
                ' a nedReportForm is cast to RTFDocument, and that cast throws for any other form
                ' type.
                Case "Apnoe"
                    Dim nRootID As Long
                    Dim frm As Form = CType(oPanel.FindForm(), Form)
                    If TypeOf frm Is nedReportForm Then
                        nRootID = CType(CObj(frm), nedReportForm).RootID
                    Else
                        nRootID = CType(CObj(frm), RTFDocument).RootID
                    End If
                    NewRtfDoc(nRootID, "rtf_Apnoe", 1, False, "Alvási apnoe felmérése")
                Case "PrintRptNyil"
                    With CType(oPanel.FindForm(), nedForm)
                        PrintReceptNyilatkozat(.ExtraID, .RecID)
                    End With
                ' After the certificate dialog closes, selected ids are printed through
                ' eReceptIgDoc with the wait cursor on. If nothing is selected but AnyPrinted is
                ' set, both medication lists of the examination sheet are refreshed instead.
                Case "PrintERcptIg"
                    With CType(oPanel.FindForm(), nedForm)
                        Using oRcptIg As New nedRecept.ERcptIgazolas(.RecID)
                            oRcptIg.ShowDialog()
                            If oRcptIg.IDsToPrint.Length > 0 Then
                                Using rdoc As New nedRecept.eReceptIgDoc(.ExtraID, OrvosAdatok, NucleusApp.AppConfig.IPrinter, oRcptIg.IDsToPrint)
                                    Application.UseWaitCursor = True
                                    rdoc.ShowDialog()
                                End Using
                            ElseIf oRcptIg.AnyPrinted Then
                                UpdateAllGyogyszerList(CType(.Content, Common.DataModel.Kartonok.VizsgalatiLap), .RecID)
                                UpdateAkutGyogyszerList(CType(.Content, Common.DataModel.Kartonok.VizsgalatiLap))
                            End If
                        End Using
                    End With
                ' Re-registration applies only to the first selected row whose column 4 starts
                ' with "KI  - M" (note the two spaces). The user must also confirm. The date is
                ' the 10 characters that follow the 10-character marker "bejeldat.:" in column 5.
                ' Example: a marker at index 20 gives a date read from index 30. A marker at index
                ' 0 counts as not found.
                Case "KKIVissza"
                    Dim LVLista As nedListView = oPanel.FindListView("VALTFELD")
                    If LVLista.SelectedItems.Count > 0 AndAlso LVLista.SelectedItems(0).SubItems(4).Text.StartsWith("KI  - M") Then
                        Dim LVI = LVLista.SelectedItems(0)
                        If MsgBox("Biztos, hogy vissza akarja jelenteni a D+1 napon az átjelentkezett pacienst?", vbYesNo, "Kérdés") = MsgBoxResult.Yes Then
                            Dim nPos As Integer = LVI.SubItems(5).Text.IndexOf("bejeldat.:")
                            If nPos > 0 AndAlso Common.DataModel.Kartonok.Torzskarton.Visszajelentes(Common.DataModel.Person.GetID(LVI.SubItems(0).Text),
                                                                  LVI.SubItems(5).Text.Substring(nPos + 10, 10)) Then
                                ' After a successful call, column 5 text is replaced so the row
                                ' visibly shows it has been handled.
                                LVI.SubItems(5).Text = "Visszajelentve!!!"
                            End If
                        End If
                    End If
                ' The VALTFELD list is printed by building an RTFTable from its data view and
                ' calling CallBack again with a Text-type nedEventArgs. That call goes through the
                ' nedEventArgs branch at the top, to NucleusApp.CallBackHandler or the local
                ' handler. The title and the panel Tag are joined with a pipe.
                Case "PrintTTLista"
                    Dim LVLista As nedListView = oPanel.FindListView("VALTFELD")
                    Dim RTFT As New RTFTable(LVLista.GetData.DefaultView, "Arial", 9, 999)
                    RTFT.SetColumns(New String() {"TAJ", "Név (Szül.idő)", "Státusz"})
                    RTFT.SetColumnsWidths(New Integer() {11, 33, 24})
                    RTFT.TruncateData = False
                    RTFT.PrintRowDividers = True
                    CallBack(oPanel, New nedEventArgs(EventTypes.Text, 0, RTFT, $"NEAK teljes taj lista ellenőrzése|{oPanel.Tag}"))
                ' The same re-entry into CallBack prints the change-report version, with six
                ' columns instead of three.
                Case "PrintValtFeld"
                    Dim LVLista As nedListView = oPanel.FindListView("VALTFELD")
                    Dim RTFT As New RTFTable(LVLista.GetData.DefaultView, "Arial", 9, 999)
                    RTFT.SetColumns(New String() {"TAJ", "Név (Szül.idő)", "Kartonsz.", "Bejelentés", "Feldolgozás eredménye", "Egyéb információ"})
                    RTFT.SetColumnsWidths(New Integer() {11, 33, -9, 10, 35, 44})
                    RTFT.TruncateData = False
                    RTFT.PrintRowDividers = True
                    CallBack(oPanel, New nedEventArgs(EventTypes.Text, 0, RTFT, $"Változásjelentés feldolgozása|{oPanel.Tag}"))
                ' Both return-visit messages share one routine with False. NLapVisszaD passes True
                ' instead.
                Case "MLabVisszaD", "VLapVisszaD"
                    VisszaMenolegesVizsgalat(oPanel, False)
                Case "NLapVisszaD"
                    VisszaMenolegesVizsgalat(oPanel, True)
                Case "ComboBoxPopulate"
                    ' Arg.Source holds the SQL text that fills the combo. The result table is
                    ' named after the target control and registered with Arg.Key. A Nothing result
                    ' leaves the combo unchanged.
                    Dim oTable As DataTable = NucleusApp.DBConn.RunSqlToTable(Arg.Source)
                    If oTable IsNot Nothing Then
                        oTable.TableName = TryCast(Arg.Target, Control).Name
                        oPanel.AddComboSource(CType(Arg.Target, ComboBox), oTable, Arg.Key)
                    End If
                Case "AMB2SAJAT"
                    ' The outpatient is taken on as an own patient only after a yes answer to the
                    ' confirmation.
                    If MsgBox("Biztos, hogy fel kívánja venni ezt az ambuláns beteget saját betegként?", vbYesNo, "Kérdés") = MsgBoxResult.Yes Then
                        AmbulansbolSajat(CType(oPanel.FindForm, nedForm))
                    End If
                Case "TKKijelentkezes"
                    ' Workplacecode "1" marks the main site. Discharge, karton renewal, personal
                    ' data change and sick-pay start are allowed only there, because other sites
                    ' receive karton changes through synchronisation, as the messages state.
                    If NucleusApp.AppConfig.Workplacecode = "1" Then
                        Kijelentkezes(oPanel)
                    Else
                        MsgBox("A kartonok lezárása csak a fő rendelésen lehetséges!" & vbNewLine &
                               "Az alárendelt rendeléseken az törzskartonok változásai a szinkronizáció során töltődnek le.", MsgBoxStyle.Exclamation, "Beteg kijelentése")
                    End If
                Case "TKFelnotre"
                    If NucleusApp.AppConfig.Workplacecode = "1" Then
                        Dim frm As nedForm = CType(oPanel.FindForm, nedForm)
                        ' The button caption decides the action: the exact caption "Új TAJ
                        ' rögzítése" runs UjGyerekTAJ, and any other caption runs GyerekToFelnot.
                        If ctl.Text = "Új TAJ rögzítése" Then
                            UjGyerekTAJ(frm)
                        Else
                            GyerekToFelnot(frm)
                        End If
                    Else
                        MsgBox("A kartonok megújítása, személyi adatok megváltoztatása csak a fő rendelésen lehetséges!" & vbNewLine &
                               "Az alárendelt rendeléseken az törzskartonok változásai a szinkronizáció során töltődnek le.", MsgBoxStyle.Exclamation, "Törzslap megújítás")
                    End If
                Case "EUCardClicked"
                    ShowEUCard(oPanel, CType(Arg.Target, Control))
                Case "PrintReceptHist"
                    nedRecept.Riports.ReceptHist(oPanel)
                ' BMI is recalculated from MAGASSAG and TESTSULY. Body fat follows only when the
                ' panel has a TESTZS control. The result of Person.GetSexAndAge is cached in that
                ' control's Tag on first use, so later recalculations skip the lookup. The cached
                ' value must convert to Integer.
                Case "CalcBMI"
                    Calc.BMI(CType(oPanel.GetControl("BMI", False), Controls.nedTextInput), _
                        oPanel.GetControlValue("MAGASSAG"), _
                        oPanel.GetControlValue("TESTSULY"))
                    Dim testzsCtl As Control = oPanel.GetControl("TESTZS", False)
                    If testzsCtl Is Nothing Then Exit Sub
                    With CType(oPanel.FindForm(), nedForm)
                        If testzsCtl.Tag Is Nothing Then testzsCtl.Tag = Person.GetSexAndAge(.ExtraID)
                        Calc.Testzsir(CType(testzsCtl, Controls.nedTextInput), _
                                    oPanel.GetControlValue("DEREKKORF"), _
                                    oPanel.GetControlValue("TESTSULY"), _
                                    CType(testzsCtl.Tag, Integer))
                    End With
                Case "TAJChkRes"
                    With CType(oPanel.FindForm, nedForm)
                        ' The last TAJ check comment is shown only when the column is not DBNull.
                        ' The form is made FormMgr's active form before the warning appears.
                        Dim tajLastComment As Object = NucleusApp.DBConn.RunScalarQry($"SELECT LastComment From TAJ WHERE Root={ .ExtraID}")
                        If Not IsDBNull(tajLastComment) Then
                            NucleusApp.FormMgr.ActiveForm = CType(oPanel.FindForm, nedForm)
                            ShowWarrning("TAJ ellenőrzés közleménye", $"{tajLastComment}", New Command() {MainMenu.TDBtn3}, .FindForm())
                        End If
                    End With
                Case "EKatSendRes"
                    With CType(oPanel.FindForm, nedForm)
                        ' Only the newest entry is read: TOP(1) ordered by L.DTM descending, over
                        ' EETD rows of type KS that refer to this record's RecID and are joined to
                        ' their EETL log rows. An empty or Nothing result shows no message.
                        Dim eKatAnswer As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT TOP(1) ERR From EETD E INNER JOIN EETL L ON L.EED=E.EED And E.ETY='KS' AND E.REF={ .RecID.ToString} ORDER BY L.DTM DESC"))
                        If Not String.IsNullOrEmpty(eKatAnswer) Then
                            ShowInfo("A beküldés eredménye", eKatAnswer.ToString, .FindForm())
                        End If
                    End With
                ' An 11-character TAJ that starts with 6, 7 or 8 skips all further checks.
                ' Otherwise a failed check-digit test puts focus back on TAJSZAM. A passing number
                ' is then searched on other roots, and a duplicate only triggers a warning and
                ' does not block input.
                Case "TAJVALID"
                    Dim TAJ As String = oPanel.GetControlValue("TAJSZAM")
                    If (TAJ.Length = 11) And ((Mid(TAJ, 1, 1) = "6") Or (Mid(TAJ, 1, 1) = "7") Or (Mid(TAJ, 1, 1) = "8")) Then
                        TAJ = "000 000 000"
                    Else
                        If Not Common.DataModel.Person.TAJCheckCDV(TAJ, True) Then
                            oPanel.SetFocus("TAJSZAM")
                        Else
                            ' The typed TAJ is embedded in a SQL literal with doubled apostrophes.
                            ' ROOT<> excludes the patient's own row, so re-saving an existing
                            ' patient does not raise the warning.
                            Dim ttt As String = CType(NucleusApp.DBConn.RunScalarQry("SELECT '!' FROM TAJ WHERE TAJ='" & Replace(oPanel.GetControlValue("TAJSZAM"), "'", "''") & "' AND ROOT<>" & oPanel.RecordRoot.ToString), String)
                            If ttt = "!" Then
                                MsgBox("A megadott TAJ szám már létezik az adatbázisban!" & vbNewLine &
                                      "Csak akkor folytassa, ha a praxisból régebben kijelentkezett beteget akar visszajelenteni.", MsgBoxStyle.Critical, "TAJ Hiba")
                            End If
                        End If
                    End If
                ' DokDelete, DokOpen and DokSend all act on the row selected in the _DOKUMENTUMOK
                ' table view, identified by SelectedID.
                Case "DokDelete"
                    Dim tv As Controls.nedTableView = CType(oPanel.GetControl("_DOKUMENTUMOK", False), Controls.nedTableView)
                    NucleusApp.DokDelete(tv, tv.SelectedID)
                Case "DokScanIn"
                    NucleusApp.ScanDocument(oPanel)
                Case "DokOpen"
                    With CType(oPanel.FindForm(), nedForm)
                        Dim tv As Controls.nedTableView = CType(oPanel.GetControl("_DOKUMENTUMOK", False), Controls.nedTableView)
                        ' The form's RecID is passed along only when its RootPanel starts with
                        ' BET. Other forms pass 0.
                        OpenDocument(tv, tv.SelectedID, CType(IIf(.RootPanel.StartsWith("BET"), .RecID, 0), Long))
                    End With
                Case "DokSend"
                    ' Sending needs two things: an email address for the patient, and a document
                    ' stored in the own archive (ArchiveFile not null). GetDocument fills templ,
                    ' and templ is mailed only when GetDocument returns True.
                    Dim eMail As String = Common.DataModel.Person.GeteMail(oPanel.RecordRoot)
                    If eMail IsNot Nothing Then
                        Dim tv As Controls.nedTableView = CType(oPanel.GetControl("_DOKUMENTUMOK", False), Controls.nedTableView)
                        If NucleusApp.DBConn.RunSqlToRow($"SELECT Top(1) 1 FROM Dokumentumok WHERE ID={tv.SelectedID} AND ArchiveFile is not null") IsNot Nothing Then
                            Dim templ As String = Nothing
                            If GetDocument(tv.SelectedID, False, templ) Then SendDocument(templ, eMail)
                        Else
                            ShowInfo("Továbbítás eMail-ben", "Csak a saját arhívumban tárolt dokumentumok küldhetők el emailben.", oPanel.FindForm())
                        End If
                    Else
                        ShowInfo("Továbbítás eMail-ben", "A beteg email címe nincs beállítva.", oPanel.FindForm())
                    End If
                Case "UjOltas"
                    UjOltas(oPanel)
                Case "TorlOltas"
                    TorlOltas(oPanel)
                Case "TKMegujitas"
                    ' Renewal follows the same rule as the other karton-changing actions: it is
                    ' allowed only at the main site.
                    If NucleusApp.AppConfig.Workplacecode = "1" Then
                        Dim frm As nedForm = CType(oPanel.FindForm, nedForm)
                        KartonMegujitas(oPanel, frm)
                    Else
                        MsgBox("A kartonok megújítása, személyi adatok megváltoztatása csak a fő rendelésen lehetséges!" & vbNewLine &
                               "Az alárendelt rendeléseken az törzskartonok változásai a szinkronizáció során töltődnek le.", MsgBoxStyle.Exclamation, "Törzslap megújítás")
                    End If
                ' Both macro buttons reuse the F2 list handler, passing the hosting form cast to
                ' nedForm.
                Case "TorzsLapMakrok", "VizsLapMakrok"
                    F2Lists(oPanel, CType(oPanel.FindForm(), nedForm), Arg)
                Case "OpenLaborForm"
                    LaborForm.OpenLaborForm(CType(oPanel.FindForm, nedForm))
                Case "OpenTP"
                    With CType(oPanel.FindForm, nedForm)
                        OpenTPNaplo(.ExtraID)
                    End With
                Case "OpenTorzsk"
                    With CType(oPanel.FindForm, nedForm)
                        OpenTorzsKartonByRoot(.ExtraID)
                    End With
                Case "BetegNaptar"
                    With CType(oPanel.FindForm, nedForm)
                        BetegNaptar(.ExtraID)
                    End With
                ' On an RTF document, the checkbox state rewrites the TEK text field with the
                ' obliged or the not-obliged wording. On other form types it has no effect.
                Case "TEKChanged"
                    If TypeOf oPanel.FindForm() Is Common.RTFDocument Then
                        If CType(Arg.Target, CheckBox).Checked Then
                            CType(oPanel.FindForm(), Common.RTFDocument).SetTextField("TEK", "Területi ellátásra kötelezett")
                        Else
                            CType(oPanel.FindForm(), Common.RTFDocument).SetTextField("TEK", "Területi ellátásra NEM kötelezett")
                        End If
                    End If
                Case "LofAlkCsopChanged"
                    SetLofvErvDate(CType(oPanel.FindForm, nedReportForm), TryCast(Arg.Target, ComboBox).Text)
                Case "BNOChanged"
                    ProcessTextBoxBNO(oPanel, CType(Arg.Target, Controls.nedTextInput), False)
                Case "VerifyBNO"
                    ProcessTextBoxBNO(oPanel, CType(Arg.Target, Controls.nedTextInput), True)
                Case "GyogyAllerg"
                    With CType(oPanel.FindForm(), nedForm)
                        Dim vl As Common.DataModel.Kartonok.VizsgalatiLap = CType(.Content, Common.DataModel.Kartonok.VizsgalatiLap)
                        NucleusApp.ShowWarrning("Figyelmeztetés", $"A beteg a következő készítményekre, hatóanyagokra allergiás:<br/><br/><b>{vl.GyAllergiak}</b>", .FindForm())
                    End With
                Case "IntKodChanged"
                    NucleusApp.ProcessTextBoxINT(oPanel, CType(Arg.Target, Controls.nedTextInput), False)
                Case "VerifyIntKod"
                    NucleusApp.ProcessTextBoxINT(oPanel, CType(Arg.Target, Controls.nedTextInput), True)
                Case "VerifyPecset"
                    ' The doctor's name is looked up by the stamp number typed in the target, with
                    ' apostrophes doubled. The query itself prefixes "Dr. " before the name is
                    ' stored in DOC_NEV.
                    oPanel.SetControlValue("DOC_NEV", NucleusApp.DBConn.RunScalarQry($"SELECT 'Dr. '+EGNEV FROM ORVOS WHERE ALAPSZAM='{Replace(TryCast(Arg.Target, TextBox).Text, "'", "''")}'"))
                Case "ResetInd"
                    Dim rcptID As Integer
                    Integer.TryParse(CType(Arg.Target, Label).Name.Substring(2), rcptID)
                Case "RegJogcimChanged"
                    With CType(oPanel.FindForm(), nedForm)
                        Dim pID As Long = oPanel.RecordID
                        ' REGIORVOS is shown only when BEJELENT_JC equals "Átjelentkezés", and its
                        ' panel is then bound to this panel's RecordID. The first match of a
                        ' recursive Controls.Find is used, so the control must exist.
                        If oPanel.GetControlValue("BEJELENT_JC") = "Átjelentkezés" Then
                            .HideControl("REGIORVOS", False)
                            CType(.Controls.Find("REGIORVOS", True)(0), nedFormPanel).RecordRoot = pID
                        Else
                            .HideControl("REGIORVOS", True)
                        End If
                    End With
                ' The button caption picks a preset. Vr copies from the patient's newest
                ' examination sheet (highest RecordID of type VizsgalatiLap): its _ELL_OK is
                ' copied, ELL_TIP becomes 7 when that value is 3 and 3 otherwise, and its
                ' Diagnozis records repopulate ORVOSIVELEMENY with VISSZA_DATUM cleared. Gy sets
                ' ELL_TIP 7, ELL_OK 3 and two fixed texts.
                Case "EllTipBt"
                    With CType(oPanel.FindForm, nedForm)
                        Select Case CType(Arg.Target, Control).Text
                            Case "Vr"
                                Dim vizsglID As Object = NucleusApp.DBConn.RunScalarQry($"SELECT MAX(RecordID) FROM Kartonok WHERE Root={ .ExtraID} AND Type='VizsgalatiLap'")
                                ' Without an earlier sheet, MAX returns DBNull and nothing is
                                ' copied. Likewise, with no diagnosis XML the combos are set but
                                ' the panel is not repopulated.
                                If vizsglID Is Nothing OrElse IsDBNull(vizsglID) Then Exit Sub
                                Dim LVData As String = NucleusApp.DBConn.GetDataXML($"ID={vizsglID}")
                                Dim ell_ok As String = GetXMLAttribute(LVData, "_ELL_OK")
                                oPanel.SetComboValue("ELL_OK", ell_ok)
                                If ell_ok = "3" Then
                                    oPanel.SetComboValue("ELL_TIP", "7")
                                Else
                                    oPanel.SetComboValue("ELL_TIP", "3")
                                End If
                                LVData = NucleusApp.DBConn.GetDataXML($"Root={vizsglID} AND RecordType='Diagnozis'")
                                If String.IsNullOrEmpty(LVData) Then Exit Sub
                                .FindPanel("ORVOSIVELEMENY").PopulatePanel(LVData)
                                .FindPanel("ORVOSIVELEMENY").SetControlValue("VISSZA_DATUM", "")
                            Case "Gy"
                                oPanel.SetComboValue("ELL_TIP", "7")
                                oPanel.SetComboValue("ELL_OK", "3")
                                .SetControlValue("PANASZOK", "PANASZOK", "Gyógyszerfelírás céljából jelentkezik.")
                                .SetControlValue("VIZSGALATOK", "VIZSGALATOK", "Állapota változatlan.")
                        End Select
                    End With
                ' ELL_OK drives ELL_TIP and several visible controls. The previous ELL_TIP is
                ' saved first, so the final step can compare the old and new types. CInt throws
                ' when ELL_TIP is empty or not numeric.
                Case "EllOkChanged"
                    Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                    frm.GetControlValue("BETEGFORGNAPLO", "REGISZTERSZAM")
                    If frm Is Nothing Then Exit Sub
                    Dim ell_ok As String = oPanel.GetComboValue("ELL_OK")
                    Dim GombPan As nedFormPanel = frm.FindPanel("GOMBOK")
                    Dim oldEllTipus As Integer = CInt(oPanel.GetComboValue("ELL_TIP"))
                    ' String.Contains tests the one-character code against a set of codes. Codes
                    ' 4, 5, 6, D and E hide the _TAPPENZ button. An empty ELL_OK matches every
                    ' set, because every string contains the empty string.
                    If "456DE".Contains(ell_ok) Then
                        GombPan.HideControl("_TAPPENZ", True)
                    Else
                        GombPan.HideControl("_TAPPENZ", False)
                    End If
                    ' Code E adds Z2680 to the diagnosis list. Code 5 shows SZURES_LISTA, sets
                    ' ELL_TIP to 5 and adds Z1390. Code 5 is in none of the later groups, so type
                    ' 5 stays.
                    If ell_ok = "E" Then AddBNOToDiagList(frm, "Z2680", "Fertőző betegség elleni oltás")
                    If ell_ok = "5" Then
                        frm.HideControl("SZURES_LISTA", False)
                        oPanel.SetComboValue("ELL_TIP", "5")
                        AddBNOToDiagList(frm, "Z1390", "Szűrővizsgálat")
                    Else
                        frm.HideControl("SZURES_LISTA", True)
                    End If
                    ' Remaining mapping: 0, 2, 4, 7 and A–E give type 1, 1 gives 3, and 6 gives 6.
                    ' Code 3 gives 7 and, on an initialized form whose diagnosis list is empty,
                    ' also preloads the care diagnoses plus a blank row.
                    If "0247ABCDE".Contains(ell_ok) Then
                        oPanel.SetComboValue("ELL_TIP", "1")
                    ElseIf ell_ok = "1" Then
                        oPanel.SetComboValue("ELL_TIP", "3")
                    ElseIf ell_ok = "6" Then
                        oPanel.SetComboValue("ELL_TIP", "6")
                    ElseIf ell_ok = "3" And frm.IsInitialized Then
                        Dim lv As nedListView = frm.FindPanel("ORVOSIVELEMENY")?.FindListView("DIAGNOZIS")
                        If lv IsNot Nothing AndAlso lv.IsEmpty Then
                            lv.Populate(GetGondozDiagList2(frm.ExtraID), Nothing)
                            lv.AddEmptyRow()
                        End If
                        oPanel.SetComboValue("ELL_TIP", "7")
                    End If
                    ' When the old type was 2, 4 or 8 and the new one is 1, 3 or 7, the new type
                    ' is raised by one. Example: old type 2 with code 1 sets 3, which then becomes
                    ' 4. This lets an even previous type stay even after an odd mapping.
                    oPanel = CType(sender, nedFormPanel)
                    Dim gk2 As Integer = CInt(oPanel.GetComboValue("ELL_TIP"))
                    If ((oldEllTipus = 2) Or (oldEllTipus = 4) Or (oldEllTipus = 8)) And ((gk2 = 1) Or (gk2 = 3) Or (gk2 = 7)) Then
                        oPanel.SetControlValue("ELL_TIP", CStr(gk2 + 1))
                    End If
                ' The eligibility query runs only when the patient's TAJ row shows three things: a
                ' check made today (day difference 0), Valid = 1, and a stored LastTranKod. That
                ' transaction code is sent with OJOTEUser and OJOTEPwd. Reply element 0 = "0"
                ' means the call succeeded, and then element 2 = "0" means not eligible. Otherwise
                ' element 1 holds the error text.
                Case "CheckSorkiv"
                    Dim vizsgtype As Long = 0
                    If TypeOf oPanel.FindForm Is nedReportForm Then
                        vizsgtype = CType(CObj(oPanel.FindForm), nedReportForm).RootID
                    Else
                        vizsgtype = CType(CObj(oPanel.FindForm), RTFDocument).RootID
                    End If
                    Dim tajRes As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT Valid, LastChecked, LastTranKod FROM TAJ WHERE Root = " & vizsgtype.ToString)
                    ' The AndAlso order ensures DBNull in the transaction code column is rejected
                    ' before the date and Valid columns are cast.
                    If tajRes IsNot Nothing AndAlso Not IsDBNull(tajRes(2)) AndAlso DateDiff(DateInterval.Day, CType(tajRes(1), Date), Today()) = 0 AndAlso DirectCast(tajRes(0), Integer) = 1 Then
                        Cursor.Current = Cursors.WaitCursor
                        Try
                            Dim Sorkiv() As String = OEP.TAJInfo.SorkivCheck(New OEP.UsernameToken(OJOTEUser, OJOTEPwd), CType(tajRes(2), String))
                            If Sorkiv(0) = "0" Then
                                If Sorkiv(2) = "0" Then
                                    MsgBox("Válasz a NEAK rendszerétől:" & vbCrLf & "A beteg NEM jogosult a soron kívüli beutalóra.", MsgBoxStyle.Information, "Soron kívüli jogosultság ellenőrzése")
                                Else
                                    MsgBox("Válasz a NEAK rendszerétől:" & vbCrLf & "Az egyéb feltételek teljesülése esetén a beteg JOGOSULT a soron kívüli beutalóra.", MsgBoxStyle.Information, "Soron kívüli jogosultság ellenőrzése")
                                    ' Only an eligible answer enables _S_DOKRA. SurgOkChanged
                                    ' makes the button visible but always leaves it disabled.
                                    oPanel.GetControl("_S_DOKRA", False).Enabled = True
                                End If
                            Else
                                MsgBox("Hibajelzés a NEAK rendszerétől:" & vbCrLf & Sorkiv(1), MsgBoxStyle.Exclamation, "Soron kívüli jogosultság ellenőrzése")
                            End If
                        Catch ex As Exception
                            MsgBox("Az ellenőrzés futtatása nem sikerült!", MsgBoxStyle.Exclamation, "Soron kívüli jogosultság ellenőrzése")
                        End Try
                        ' The cursor is reset after the Try block, so both the reply path and the
                        ' exception path restore it.
                        Cursor.Current = Cursors.Arrow
                    Else
                        MsgBox("A betegnek a mai napon még nem volt érvényes jogviszony (TAJ) ellenőrzése, ezért a soron kívüli beutaló jogosultságának ellenőrzését nem lehet elvégezni.", MsgBoxStyle.Information, "Soron kívüli jogosultság ellenőrzése")
                    End If
                ' Selecting the second entry (index 1) shows _S_DOKRA but leaves it disabled until
                ' CheckSorkiv confirms eligibility. Any other selection hides it.
                Case "SurgOkChanged"
                    Dim cbLL As ComboBox = CType(Arg.Target, ComboBox)
                    oPanel.GetControl("_S_DOKRA", False).Visible = (cbLL.SelectedIndex = 1)
                    oPanel.GetControl("_S_DOKRA", False).Enabled = False
                Case "TovEszkChanged"
                    Dim cbLL As ComboBox = CType(Arg.Target, ComboBox)
                    ' Both transport buttons appear only for the second entry (index 1) of the
                    ' combo.
                    oPanel.GetControl("_BETSZUT", False).Visible = (cbLL.SelectedIndex = 1)
                    oPanel.GetControl("_MENTUT", False).Visible = (cbLL.SelectedIndex = 1)
                ' The reason is added to whichever document type hosts the panel. The pressed
                ' button is then disabled, so the same reason is not added twice.
                Case "AddSorkiv"
                    If TypeOf oPanel.FindForm() Is nedReportForm Then
                        AddSurgOkToDoc(CType(oPanel.FindForm(), nedReportForm))
                    Else
                        AddSurgOkToDoc(CType(oPanel.FindForm(), RTFDocument))
                    End If
                    CType(Arg.Target, Control).Enabled = False
                ' Opens BetegSzallUt2, or MentoUt2 for MentUt, under the host's root. The new
                ' report's ParentID is set to the host's parent, and BNO and KGY_NEV are copied
                ' into its DIAG and HOVA elements.
                Case "BetegszUt", "MentUt"
                    Dim rpl As String = "BetegSzallUt2"
                    If Arg.Message = "MentUt" Then
                        rpl = "MentoUt2"
                    End If
                    Dim rRoot As Long
                    Dim rParent As Long
                    If TypeOf oPanel.FindForm() Is nedReportForm Then
                        rRoot = CType(oPanel.FindForm(), nedReportForm).RootID
                        rParent = CType(oPanel.FindForm(), nedReportForm).ParentID
                    Else
                        rRoot = CType(oPanel.FindForm(), RTFDocument).RootID
                        rParent = CType(oPanel.FindForm(), RTFDocument).ParentID
                    End If
                    Dim rep As nedReportForm = NewReport(rRoot, rpl, 1, False, Nothing)
                    rep.ParentID = rParent
                    rep.GetReportElement("DIAG").Text = oPanel.GetControlValue("BNO")
                    rep.GetReportElement("HOVA").Text = oPanel.GetControlValue("KGY_NEV")
                ' The vital-sign change messages only reformat the target control through the
                ' shared Formatting helpers.
                Case "VercChanged"
                    Common.DataModel.Kartonok.Formatting.VercChanged(CType(Arg.Target, Control))
                Case "PulzChanged"
                    Common.DataModel.Kartonok.Formatting.PulzusChanged(CType(Arg.Target, Control))
                Case "VernyChanged"
                    Common.DataModel.Kartonok.Formatting.VernyomasChanged(CType(Arg.Target, Control))
                Case "LazChanged"
                    Common.DataModel.Kartonok.Formatting.LazChanged(CType(Arg.Target, Control))
                Case "OxszChanged"
                    Common.DataModel.Kartonok.Formatting.OxsChanged(CType(Arg.Target, Control))
                Case "IrszamChanged"
                    With CType(oPanel.FindForm, nedForm)
                        ' The town lookup runs only on an initialized form once exactly four
                        ' postal-code characters have been entered. A Nothing result leaves
                        ' HELYSEG unchanged.
                        If Not .IsInitialized OrElse Len(oPanel.GetControlValue("IR_SZAM")) <> 4 Then Exit Sub
                        Dim tmp As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM=" & "'" & Replace(oPanel.GetControlValue("IR_SZAM"), "'", "''") & "'"))
                        If tmp IsNot Nothing Then
                            oPanel.SetControlValue("HELYSEG", tmp)
                        End If
                    End With
                Case "GondTAJChanged"
                    GondTAJChanged(oPanel, CType(Arg.Target, Control), False)
                Case "ValidateGondTAJ"
                    ' When the check-digit test on the carer TAJ fails, focus returns to the
                    ' field.
                    If Not Person.TAJCheckCDV(CType(Arg.Target, Controls.nedTextInput).Text, True) Then
                        CType(Arg.Target, Controls.nedTextInput).Focus()
                    End If
                Case "BrkglChk"
                    Dim sBrkGL As CheckBox = CType(oPanel.GetControl("BREAKGL", False), CheckBox)
                    ' Only ticking BREAKGL is guarded; unticking needs no approval. The patient id
                    ' is stored in NucleusApp.TempRef before OverrideDOR runs, and the box is
                    ' unticked again when OverrideDOR returns False.
                    If Not sBrkGL.Checked Then Exit Sub
                    With CType(oPanel.FindForm(), nedForm)
                        NucleusApp.TempRef = .ExtraID
                        If Not EESZTService.OverrideDOR(New Command() {MainMenu.TDBtn2}, .FindForm()) Then sBrkGL.Checked = False
                    End With
                Case "KozgyogyChanged"
                    ' Ticking KOZGYOGYELL shows the whole panel. Unticking hides everything except
                    ' that checkbox, so the user can tick it again.
                    If oPanel.GetControlValue("KOZGYOGYELL") = Boolean.TrueString Then
                        oPanel.ShowAll()
                    Else
                        oPanel.HideAll()
                        oPanel.HideControl("KOZGYOGYELL", False)
                    End If
                Case "GondozasbaVetel"
                    GondozasbaVetel(oPanel)
                Case "KronikusFelv"
                    ' Both list entries go through AddDiag and differ only in the type letter, K
                    ' or A.
                    AddDiag(oPanel, "K")
                Case "KorelozmFelv"
                    AddDiag(oPanel, "A")
                Case "TPJogv"
                    TPAddJV(CType(oPanel.FindForm(), nedForm))
                Case "TPLezaras"
                    With CType(oPanel.FindForm, nedForm)
                        .HideControl("TP_LEZARAS", False)
                    End With
                Case "SZULIDOChanged"
                    With CType(oPanel.FindForm, nedForm)
                        ' The expiry is recalculated on the TORZSKARTON panel from
                        ' TORZSKART_KITOLT and the new birth-date text. A form without that panel,
                        ' or a Nothing result, leaves the expiry unchanged.
                        oPanel = .FindPanel("TORZSKARTON")
                        If oPanel Is Nothing Then Exit Sub
                        Dim tk_lejar As String = NucleusApp.CalcTorzskartErv(oPanel.GetControlValue("TORZSKART_KITOLT"), CType(Arg.Target, Control).Text)
                        If tk_lejar IsNot Nothing Then oPanel.SetControlValue("TORZSKART_LEJAR", tk_lejar)
                    End With
                Case "UjAllGyszer"
                    UjGyszer(oPanel, "A")
                Case "ReceptUjra"
                    ' ReceptUjra and FelvAllando act on the karton form found by the panel's
                    ' RecordParent, not on the dialog that hosts the panel. Both need that form
                    ' and at least one selected row.
                    Dim frm As nedForm = CType(NucleusApp.FormMgr.FindForm(FormTypes.Kartonok, oPanel.RecordParent), nedForm)
                    Dim lv As nedListView = CType(oPanel.GetControl("_KOR_GYOGYSZEREK", False), nedListView)
                    If frm IsNot Nothing AndAlso lv IsNot Nothing AndAlso lv.SelectedItems.Count > 0 Then
                        Dim LVI As ListViewItem = lv.SelectedItems(0)
                        OpenRecept(frm.FindPanel("GYOGYSZERELES"), CLng(LVI.SubItems(0).Text), CType(LVI.Tag, String), True)
                    End If
                Case "FelvAllando"
                    Dim frm As nedForm = CType(NucleusApp.FormMgr.FindForm(FormTypes.Kartonok, oPanel.RecordParent), nedForm)
                    Dim lv As nedListView = CType(oPanel.GetControl("_KOR_GYOGYSZEREK", False), nedListView)
                    If frm IsNot Nothing AndAlso lv IsNot Nothing AndAlso lv.SelectedItems.Count > 0 Then
                        ' For each selected earlier prescription, a new record is added from its
                        ' type, key, root and XML together with frm.RecID, and registered as a
                        ' permanent medication with column 5's text. The list is refreshed once
                        ' after the loop.
                        For Each LVI As ListViewItem In lv.SelectedItems
                            Dim dr As Record = DataModel.Data.Get($"ID={LVI.SubItems(0).Text}")
                            Gyogyszereles.UjAllGyogyszer(NucleusApp.DBConn.RunSqlAddRecord(dr.RecordType, 1, dr.RecordKey, dr.Root, frm.RecID, dr.Xml), dr.Root, frm.RecID, 0, LVI.SubItems(5).Text)
                        Next
                        UpdateAllGyogyszerList(CType(frm.Content, Common.DataModel.Kartonok.VizsgalatiLap), frm.RecID)
                    End If
                    ' The dialog closes after the copy attempt, whether or not any rows were
                    ' selected.
                    CType(sender, nedFormPanel).FindForm.Close()
                Case "CopyRecept"
                    With CType(oPanel.FindForm, nedForm)
                        ' A NAPLOSORSZAM that starts with an underscore marks an examination sheet
                        ' that has not been saved. Medication changes are refused until it is
                        ' saved, and GyszerCsere, UpdateRecept and deleting from the full list use
                        ' the same test.
                        If Mid(.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM"), 1, 1) = "_" Then
                            MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
                        Else
                            Dim nView As Controls.nedTableView = CType(oPanel.GetControl("_ALL_GYOGYSZEREK", False), Controls.nedTableView)
                            If nView IsNot Nothing AndAlso nView.SelectedRecord IsNot Nothing Then
                                ' A prescription that was never printed or sent is left to be
                                ' edited in place. Only one that was already printed or sent is
                                ' opened as an editable copy, with type A.
                                If Not Gyogyszereles.HasPrintedOrSent(nView.SelectedRecord.ID) Then
                                    MsgBox("A recept még nem volt nyomtatva, így szabadon módosítható!", MsgBoxStyle.Information, "Recept másolása")
                                Else
                                    MsgBox("A recept másolat egy új recept ablakban fog megnyílni. A másolati példány adatai módosíthatóak. A régi receptet a listából törölni kell, amennyiben a jövőben nem lesz része a beteg állandó terápiájának.", MsgBoxStyle.Information, "Recept másolása")
                                    OpenRecept(oPanel, nView.SelectedRecord.ID, "A", True)
                                End If
                            End If
                        End If
                    End With
                Case "GyszerCsere"
                    Dim frm As nedForm = CType(oPanel.FindForm, nedForm)
                    Dim ervaz As String = frm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
                    If Mid(ervaz, 1, 1) = "_" Then
                        MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
                    Else
                        Dim nView As Controls.nedTableView = CType(oPanel.GetControl("_ALL_GYOGYSZEREK", False), Controls.nedTableView)
                        If nView IsNot Nothing AndAlso nView.SelectedRecord IsNot Nothing Then nedRecept.Gyogyszercsere.GyszCsere(frm, nView.SelectedRecord.ID, ervaz)
                    End If
                Case "WrongRecept"
                    MarkWrongRecepts(oPanel)
                Case "UjAkutGyszer"
                    UjGyszer(oPanel, "T")
                Case "GondDblClicked"
                    GondozasLezarasa(oPanel, CType(Arg.Target, ListView))
                Case "TappenzreVetel"
                    If NucleusApp.AppConfig.Workplacecode = "1" Then
                        Dim frm As nedForm = CType(oPanel.FindForm(), nedForm)
                        ' A button caption containing "gondviselő", compared in lower case,
                        ' selects the carer variant. A positive returned id opens the newly
                        ' created karton.
                        Dim appReg As Long = Common.DataModel.Kartonok.TappenzLap.TappenzreVetel(frm, CType(Arg.Target, Control).Text.ToLower.Contains("gondviselő"), Nothing)
                        If appReg > 0 Then OpenKarton(appReg)
                    Else
                        MsgBox("A paciensek táppénzre vétele csak a fő rendelésen lehetséges!", MsgBoxStyle.Exclamation, "Táppénzre vétel")
                    End If
                Case "TPKezdChanged"
                    With CType(oPanel.FindForm, nedForm)
                        If Not .IsInitialized Then Exit Sub
                        ' TP_DATUM is mapped to the Thursday of its Monday-based week, with Sunday
                        ' counted as 7. Example: a Sunday moves back 3 days and a Monday moves
                        ' forward 3. HET is then built as "year / week" from that Thursday, using
                        ' Monday-first weeks where week 1 is the first week with at least four
                        ' days.
                        Dim nDatum As String = oPanel.GetControlValue("TP_DATUM")
                        Dim nHet As String = oPanel.GetControlValue("HET")
                        With CType(oPanel.FindForm(), nedForm)
                            Dim tDatum As Date
                            Dim nap As Integer
                            If String.IsNullOrEmpty(nDatum) OrElse Not Date.TryParse(nDatum, tDatum) Then Exit Sub
                            nap = tDatum.DayOfWeek
                            If nap = 0 Then nap = 7
                            tDatum = tDatum.AddDays(4 - nap)
                            ' For a saved record, a date whose Thursday falls in a different year
                            ' than HET's prefix is rejected. TP_DATUM is then restored from the
                            ' panel's stored XML, because the message states the change would also
                            ' change the log number.
                            If .RecID > 0 AndAlso Not nHet.StartsWith(CType(DatePart(DateInterval.Year, tDatum), String)) Then
                                MsgBox("Az új dátum másik évre esik! A táppénz ilyen mérvű módosítása nem megengedett, mert ez naplószám változással is járna.", MsgBoxStyle.Exclamation, "Táppénz módosítása")
                                oPanel.SetControlValue("TP_DATUM", GetXMLAttribute(oPanel.DataXML, "TP_DATUM"))
                            Else
                                oPanel.SetControlValue("HET", DatePart(DateInterval.Year, tDatum) & " / " & CStr(DatePart(DateInterval.WeekOfYear, tDatum, FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)))
                            End If
                        End With
                    End With
                Case "TPVegChanged"
                    With CType(oPanel.FindForm, nedForm)
                        If Not .IsInitialized Then Exit Sub
                        CType(oPanel, Control).Visible = True
                        With CType(oPanel.FindForm(), nedForm)
                            Dim Kiindulas As String = .GetControlValue("TAPPENZNAPLO", "TP_DATUM")
                            ' This is a text comparison, so it needs both dates in the same
                            ' fixed-width, year-first format such as yyyy.MM.dd. An end date
                            ' earlier than the start is reset to the start.
                            If Kiindulas > CType(Arg.Target, Controls.nedTextInput).Text Then
                                MsgBox("A táppénz lezárása nem eshet a táppénz kezdete elé!", MsgBoxStyle.Exclamation, "Táppénz lezárása")
                                CType(Arg.Target, Controls.nedTextInput).Text = Kiindulas
                            End If
                        End With
                    End With
                Case "BetegTPNaplok"
                    With CType(oPanel.FindForm, nedForm)
                        OpenTPNaplo(.ExtraID)
                    End With
                Case "BetegEletut"
                    With CType(oPanel.FindForm, nedForm)
                        OpenEletut(.ExtraID)
                    End With
                Case "EESZTSend"
                    If EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                        ' The send starts with a toast, makes the panel the EESZT task executor
                        ' and calls PrintRecept in send mode. BlockButton then holds PrintRcpt for
                        ' 3200, matching the toast's request to wait before printing.
                        ShowToast(CType(oPanel, Control), "<b>EESZT receptbeküldés elindítva...</b><br/>A receptek nyomtatása előtt várja meg amíg a beküldés befejeződik (státusz jelzés).", Nothing)
                        EESZT.TaskExecutor = CType(oPanel, Control)
                        PrintRecept(sender, True, False)
                        CType(oPanel.GetControl("BTG2", False), Controls.nedButtonGroup).BlockButton("PrintRcpt", 3200)
                    End If
                Case "EESZTRevk"
                    If EESZTEnabled(True) AndAlso IsEESZTOK(True) Then
                        With CType(oPanel.FindForm, nedForm)
                            ' The revocation handler is attached only while the dialog is open and
                            ' detached before disposal. Both medication lists are refreshed
                            ' afterwards, whether or not anything was revoked.
                            Using RcptRevoking As New nedRecept.RevokeERcpt(.RecID)
                                AddHandler RcptRevoking.RcptRevoking, AddressOf EEESZTRevokeERecept
                                RcptRevoking.ShowDialog()
                                RemoveHandler RcptRevoking.RcptRevoking, AddressOf EEESZTRevokeERecept
                            End Using
                            UpdateAllGyogyszerList(CType(.Content, Common.DataModel.Kartonok.VizsgalatiLap), .RecID)
                            UpdateAkutGyogyszerList(CType(.Content, Common.DataModel.Kartonok.VizsgalatiLap))
                        End With
                    End If
                ' The three PrintRecept flag pairs are used like this: (False, True) after
                ' PrintRecept, (True, False) for the EESZT send, and (False, False) after the
                ' mark-as-printed confirmation.
                Case "PrintRecept"
                    PrintRecept(sender, False, True)
                Case "UpdateRecept"
                    Dim frm As nedForm = CType(oPanel.FindForm, nedForm)
                    Dim ervaz As String = frm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
                    If Mid(ervaz, 1, 1) = "_" Then
                        MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
                    Else
                        If MsgBox("Ezzel a funkcióval a beteg törzsadataiban bekövetkezett változásokat (lakcím, közgyógy igazolvány, EU kártya) érvényesítheti az állandó terápiához tartozó recepteken." & vbNewLine &
                                  "Az érintett receptekből új példány készül a friss adatokkal és a régi eltávolításra kerül az állandó gyógyszerek közül, de a régebbi vizsgálati lapokon még a korábbi recept verzió fog megjelenni." & vbNewLine & vbNewLine & vbNewLine &
                                  "Folytatja?", vbYesNo, "Kérdés") = vbYes Then
                            ' UpdateRecept runs under a wait cursor only after the user accepts
                            ' the explanatory yes/no question.
                            Cursor.Current = Cursors.WaitCursor
                            UpdateRecept(frm, ervaz)
                            Cursor.Current = Cursors.Arrow
                        End If
                    End If
                Case "PrintRecept2"
                    If MsgBox("Biztos, hogy a kijelölt recepteket tényleges kinyomtatás nélkül nyomtatottnak akarja jelöltni?" & vbNewLine &
                              "Ezt csak akkor használja, ha kézzel kiadott receptet akar dokumentálni!", vbYesNo, "Kérdés") = vbYes Then
                        PrintRecept(sender, False, False)
                    End If
                Case "KorGyogysz"
                    nedRecept.Gyogyszereles.KorabbiGyogyszerek(oPanel)
                Case "OltBead"
                    ' The examination sheet is taken from the panel's Tag. Each selected row with
                    ' a Tag becomes an OltasRec built from column 2's text, gets the table's
                    ' TempID and is added to BeadottOltasok. The table is refreshed and the dialog
                    ' closed even when only the no-selection warning was shown.
                    Dim LV As nedListView = CType(oPanel.GetControl("_OLTASOK", False), nedListView)
                    Dim VizsgLap As Common.DataModel.Kartonok.VizsgalatiLap = CType(oPanel.Tag, Common.DataModel.Kartonok.VizsgalatiLap)
                    Dim rOltas As Common.DataModel.OltasRec
                    Dim Panel As Common.PanelDialog = CType(LV.FindForm, Common.PanelDialog)
                    If LV.SelectedItems.Count > 0 Then
                        For Each LVI As ListViewItem In LV.SelectedItems
                            If LVI.Tag IsNot Nothing Then
                                rOltas = New Common.DataModel.OltasRec(LVI.SubItems(2).Text)
                                rOltas.SetTempID(VizsgLap.BeadottOltasok.Table.TempID)
                                VizsgLap.BeadottOltasok.Records.Add(rOltas)
                            End If
                        Next
                    Else
                        ShowWarrning("Oltás rögzítése", "Nincs kiválasztva oltás!", Panel)
                    End If
                    VizsgLap.BeadottOltasok.Table.RefreshTable()
                    Panel.Close()
                Case "OltFltChanged"
                    Dim VizsgLap As Common.DataModel.Kartonok.VizsgalatiLap = CType(oPanel.Tag, Common.DataModel.Kartonok.VizsgalatiLap)
                    ' _OLTASOK is rebuilt for the patient, filtered by the _BEADNDO checkbox.
                    ' KorGyShow below rebuilds _KOR_GYOGYSZEREK the same way, using the _ALL,
                    ' _ANTIB and _DET filters.
                    oPanel.PopulateListview("_OLTASOK", NucleusApp.CreateOltasiLap(VizsgLap.PersonalData, oPanel.CBStat("_BEADNDO")))
                Case "KorGyShow"
                    oPanel.PopulateListview("_KOR_GYOGYSZEREK", NucleusApp.CreateKorGyogyszerList(oPanel.RecordRoot, oPanel.RecordParent, oPanel.CBStat("_ALL"), oPanel.CBStat("_ANTIB"), oPanel.CBStat("_DET")))
                Case "DelRecept"
                    Dim arecid As String = ""
                    With CType(oPanel.FindForm, nedForm)
                        Dim TV12 As Controls.nedTableView = Nothing
                        ' _DEL_ALL_RCPT deletes from the full list with type A, but only on a
                        ' saved sheet. Any other source deletes from _AKT_GYOGYSZ with type T.
                        ' TV12 stays Nothing on an unsaved sheet, which skips the delete.
                        If Arg.Source = "_DEL_ALL_RCPT" Then
                            Dim ervaz As String = .GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
                            If Mid(ervaz, 1, 1) = "_" Then
                                MsgBox("A gyógyszerelés módosítása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
                            Else
                                TV12 = CType(oPanel.GetControl("_ALL_GYOGYSZEREK", False), Controls.nedTableView)
                                arecid = "A"
                            End If
                        Else
                            TV12 = CType(oPanel.GetControl("_AKT_GYOGYSZ", False), Controls.nedTableView)
                            arecid = "T"
                        End If
                        If TV12 IsNot Nothing Then
                            Dim gRec As Common.DataModel.GyogyszerRec = CType(TV12.SelectedRecord, Common.DataModel.GyogyszerRec)
                            If gRec IsNot Nothing Then DelRecept(CType(sender, nedFormPanel), gRec.ID, arecid)
                        End If
                    End With
                Case "PrintHaziorvIg"
                    NewReport(oPanel, "HaziorvIg", 0, False, Nothing)
                Case "UjVizsgalat"
                    With CType(oPanel.FindForm, nedForm)
                        UjVizsgalatiLap(.ExtraID)
                    End With
                Case "UjNoverBejegyz"
                    With CType(oPanel.FindForm, nedForm)
                        UjNoverBejegyzes(.ExtraID)
                    End With
                Case "PrintGyogyszUt"
                    NewReport(oPanel, "Gyogyszereles", 1, False, Nothing)
                Case "PrintOltErt"
                    PrintOltErt(CType(oPanel, nedFormPanel))
                Case "KBSZ_CHG"
                    ' ERT_KOD is edited by character position, and only when the target has text.
                    ' For BETU, index 5 is replaced with the typed text. The newest KABSZREND
                    ' report of the same root whose ERT_KOD starts with the first six characters
                    ' is then looked up, and six fields are copied from it.
                    If CType(Arg.Target, Controls.nedTextInput).Text.Length > 0 Then
                        With CType(oPanel.FindForm(), nedReportForm)
                            Dim rkod As TextBox = CType(.GetReportElement("ERT_KOD"), TextBox)
                            If Arg.Source = "BETU" Then
                                rkod.Text = rkod.Text.Substring(0, 5) & CType(Arg.Target, Controls.nedTextInput).Text & rkod.Text.Substring(6)
                                ' Apostrophes in the code prefix are doubled, and ORDER BY D1.ID
                                ' Desc makes the scalar query return the newest matching
                                ' document's XML.
                                Dim row As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT D2.XML FROM Dokumentumok D1 INNER JOIN Data D2 ON D1.ReportRecordID = D2.ID " &
                                                                                                                                    "WHERE D1.ReportName='KABSZREND' AND D1.Root = " & .RootID.ToString &
                                                                                                                                    " AND D2.XML LIKE '%ERT_KOD=""" & Replace(rkod.Text.Substring(0, 6), "'", "''") & "%' ORDER BY D1.ID Desc"))
                                If row IsNot Nothing Then
                                    .GetReportElement("VENY_KIALL_DAT").Text = GetXMLAttribute(row, "VENY_KIALL_DAT")
                                    .GetReportElement("KABSZER").Text = GetXMLAttribute(row, "KABSZER")
                                    .GetReportElement("ADAGOLAS").Text = GetXMLAttribute(row, "ADAGOLAS")
                                    .GetReportElement("GYAKORISAG").Text = GetXMLAttribute(row, "GYAKORISAG")
                                    .GetReportElement("ALK_MENNY").Text = GetXMLAttribute(row, "ALK_MENNY")
                                    .GetReportElement("GYOGYSZERTAR").Text = GetXMLAttribute(row, "GYOGYSZERTAR")
                                End If
                            Else
                                ' For any other source, everything from index 10 on is replaced by
                                ' the typed number plus one, padded to two digits. Example: 7
                                ' gives 08 and 12 gives 13. Convert.ToInt16 throws on non-numeric
                                ' text.
                                rkod.Text = rkod.Text.Substring(0, 10) & Right("0" & System.Convert.ToString(System.Convert.ToInt16(CType(Arg.Target, Controls.nedTextInput).Text) + 1), 2)
                            End If
                        End With
                    End If
                Case Else
            End Select
        ElseIf TypeOf sender Is Common.nedReports.nedReportForm Then
            ctl = CType(Arg.Target, Control)
            Select Case Arg.Message
                Case "ReportOptionChanged"
                    ' EUCSOP and ALKCSOP update validity dates from the combo text. ALKVEL
                    ' rewrites the _SZOV1 notice and adds the appeal sentence only when
                    ' ALKALMATLAN is chosen. A report without _SZOV1 is left unchanged.
                    If Arg.Source = "EUCSOP" Then
                        SetJogsiErvDate(CType(sender, Common.nedReports.nedReportForm), TryCast(ctl, ComboBox).Text)
                    End If
                    If Arg.Source = "ALKCSOP" Then
                        SetLofvErvDate(CType(sender, Common.nedReports.nedReportForm), TryCast(ctl, ComboBox).Text)
                    End If
                    If Arg.Source = "ALKVEL" Then
                        Dim sSzov1 As String = "Ezt a véleményt - ha a véleményt nem a vizsgált személy válaszott háziorvosa állította ki - a vizsgálat" & vbNewLine &
                                               "elvégzését követő 15 napon belül megküldi a vizsgált személy háziorvosának."
                        Select Case ctl.Text
                            Case "ALKALMATLAN"
                                sSzov1 = sSzov1 & vbNewLine & "Az elsőfokú orvosi megállapítás felülvéleményezése a vélemény kézhezvételétől számított 15 napon belül" & vbNewLine &
                                         "az első fokon eljárt szervnél írásban kérhető."
                        End Select
                        Dim ctrl As Control = CType(sender, Common.nedReports.nedReportForm).GetReportElement("_SZOV1")
                        If ctrl Is Nothing Then Exit Sub
                        ctrl.Text = sSzov1
                    End If
                Case "ReportOptionClicked"
                    ' Option clicks are processed only on the FINDRISC2 report. Other reports
                    ' ignore them.
                    If CType(sender, Common.nedReports.nedReportForm).ReportName = "FINDRISC2" Then
                        ProcessFindRiscClick(CType(sender, Common.nedReports.nedReportForm), ctl)
                    End If
                Case "ReportButtonClicked"
                    ' Only the _LaborSablon button has a handler; it receives the clicked Button.
                    Select Case Arg.Source
                        Case "_LaborSablon"
                            LaborSablonok(CType(ctl, Button))
                    End Select
                Case "SaveReport"
                    SaveReport(CType(sender, Common.nedReports.nedReportForm))
                Case "SaveReportCopy"
                    SaveReportCopy(sender)
                Case "F1Pressed"
                    F1Lists(ctl, sender, Arg)
                Case "F2Pressed"
                    ReportF2(CType(ctl, RichTextBox))
                Case Else
            End Select
        ElseIf TypeOf sender Is Common.RTFDocument Then
            Select Case Arg.Message
                Case "SaveReportToDB"
                    With CType(sender, Common.RTFDocument)
                        ' The new-record flag must be captured before SaveDoc, because the test
                        ' afterwards needs the state from before the save. A newly saved
                        ' rtf_CoVStat also logs a CV/S event dated today. With EESZT enabled, a
                        ' structured document is queued only when it has changed, and only for
                        ' rtf_LBeut or rtf_CoVStat, after which StructuredDocCreated is called.
                        ' Unstructured documents get a PDF instead.
                        Dim CreateNew As Boolean = (.RecordID = 0)
                        If Not SaveDoc(CType(sender, Common.RTFDocument)) Then Exit Sub
                        If CreateNew AndAlso .DocName = "rtf_CoVStat" AndAlso .RecordID > 0 Then
                            Common.DataModel.EllEvent.SaveNewEvent(NucleusApp.DBConn.DBClient, .RootID, "CV", "S", Date.Today, .RecordID, Date.Today.ToString("yyyy.MM.dd"), "", NucleusApp.LoggedInUser.Praxis)
                        End If
                        If EESZTEnabled(False) Then
                            If .IsStructured Then
                                If Not .HasChanged Then Exit Sub
                                Dim bMakeStruct As Boolean = True
                                Select Case .DocName
                                    Case "rtf_LBeut"
                                        EESZTQueueBeutSend(.RecordID, StructuredDocs.CreateAltLabBeu(NucleusApp, .RecordID, EESZT?.UnitID), False)
                                    Case "rtf_CoVStat"
                                        EESZTQueueStructDocSend(.DocName, .RecordID, StructuredDocs.CreateCoVidStatXml(NucleusApp, EESZT?.UnitID, .RecordID, NucleusApp.GetCoVidDiag(.ParentID)))
                                    Case Else
                                        bMakeStruct = False
                                End Select
                                If bMakeStruct Then .StructuredDocCreated()
                            Else
                                .CreatePDF(True)
                            End If
                        End If
                    End With
                Case "SaveReportCopyToDB"
                    SaveReportCopy(sender)
                Case "F1Pressed"
                    With CType(sender, Common.RTFDocument)
                        Dim SablonItems As List(Of String) = Nothing
                        Dim IsSinglePopup As Boolean = True
                        ' F1 shows a template context menu chosen by document name. rtf_Beut*
                        ' documents use the BEUT_SABLON values. Names ending in LAB use
                        ' LaborSablon2, with a save entry and a separator inserted at the top.
                        ' rtf_5EvesStat uses the document's own items. The last two are not single
                        ' popups, and any other name passes Nothing.
                        If .DocName Is Nothing Then Exit Sub
                        If .DocName.StartsWith("rtf_Beut") Then
                            SablonItems = Sablonok.GetValues("BEUT_SABLON", False)
                        ElseIf .DocName.EndsWith("LAB") Then
                            SablonItems = Sablonok.GetList("LaborSablon2", False)
                            SablonItems.Insert(0, "Kiválasztások mentése")
                            SablonItems.Insert(1, "--")
                            IsSinglePopup = False
                        ElseIf .DocName = "rtf_5EvesStat" Then
                            SablonItems = .GetSablonContextMenuItems
                            IsSinglePopup = False
                        End If
                        .ShowContextMenu(SablonItems, Not IsSinglePopup)
                    End With
                Case "RtfDocMenuItemClick"
                    RtfDocMenuItemClick(CType(sender, Common.RTFDocument), Arg.Source)
                Case "SaveReport", "SaveReportCopy"
                    With CType(sender, Common.RTFDocument)
                        Dim template As New List(Of String) From {"Egyéb dokumentum"}
                        ' SaveReport replaces the archived entry by deleting the old one only
                        ' after the new one is archived, while SaveReportCopy always adds a new entry.
                        Dim oldID As Long = .RecordID
                        ' The document properties are set before archiving, so the archived entry
                        ' carries the "Egyéb dokumentum" type and the title.
                        .SetDocProperties(template, "Egyéb dokumentum", .Title)
                        ' Arg.Source is the path of the file to archive. It is deleted only after
                        ' a positive archive id comes back. On failure RecordID is set to 0 and
                        ' the file stays.
                        .RecordID = NucleusApp.AddFileToArchive(.RootID, .ParentID, Arg.Source, .DocumentType, .DocumentTitle, Today.ToString("yyyy.MM.dd"), 0)
                        If .RecordID > 0 Then
                            If Arg.Message = "SaveReport" AndAlso oldID > 0 Then NucleusApp.DokDelete(Nothing, oldID)
                            File.Delete(Arg.Source)
                            ShowInfo("A dokumentum elmentésre került.", CType(sender, Form))
                        Else
                            .RecordID = 0
                        End If
                    End With
            End Select
        ElseIf TypeOf sender Is nedListView Then
            Select Case Arg.Message
                Case "GondLezarChanged"
                    With CType(sender, nedListView)
                        Dim nedtxt As Common.nedForms.Controls.nedTextInput = .EditBox
                        ' The lookup runs only for the GOND_VEGE_OKA cell when characters 2–4 are
                        ' not " - ", that is, when the cell does not yet read "code - text". The
                        ' typed code is then replaced by its "code - value" text from LISTS, or
                        ' cleared with a warning when the query returns Nothing.
                        If nedtxt.Name = "GOND_VEGE_OKA" And Mid(nedtxt.Text, 2, 3) <> " - " Then
                            Dim tmp As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='GOND_VEGE_OKA' AND Code='" & Replace(nedtxt.Text, "'", "''") & "'"))
                            If tmp IsNot Nothing Then
                                .SetColumnText("GOND_VEGE_OKA", tmp)
                            Else
                                MsgBox("A beírt gondozás lezáró okozati kód nem létezik!", MsgBoxStyle.Exclamation, "Gondozás vége kód hiba")
                                .SetColumnText("GOND_VEGE_OKA", "")
                            End If
                        End If
                    End With
                Case "BNOListChanged"
                    ' The BNO list is processed with an empty NoEvent nedEventArgs, because only
                    ' the list itself carries the data.
                    NucleusApp.ProcessListViewBNO(CType(sender, nedListView), New nedEventArgs(EventTypes.NoEvent))
                Case "GondDelete"
                    DeleteGondozas(CType(sender, nedListView))
                Case "AUDListChanged"
                    With CType(sender, nedListView)
                        ' The audiogram control assigned to the list redraws its graph from the
                        ' list's current rows.
                        CType(.AssignedCtl, Common.Audiogramm).UpdateGraph(CType(sender, nedListView))
                    End With
            End Select
        ElseIf TypeOf sender Is nedForm Then
            Dim frm As nedForm = CType(sender, nedForm)
            Select Case Arg.Message
                Case "UjReport"
                    ' UjReport from a form: sources starting with rtf open an RTF document with 1
                    ' as the number argument. Other sources open a report, with Arg.Key converted
                    ' by CInt.
                    If Arg.Source.StartsWith("rtf") Then
                        NewRtfDoc(frm, Arg.Source, 1, True, Nothing)
                    Else
                        NewReport(frm, Arg.Source, CInt(Arg.Key), True, Nothing)
                    End If
            End Select
        End If

    End Sub


End Class
