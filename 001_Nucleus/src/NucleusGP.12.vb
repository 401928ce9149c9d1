' Opens a stored patient card in its own form, or brings the form forward if it is already open.
' For a positive ID, the card's root, type, status bits and practice are read from Kartonok. A
' configuration is chosen from the type, the form is launched, and then the panels for that card
' type are filled in before Initialized is called. A negative ID is the negated ID of an archived
' document: it is launched from the "_AR" configuration and filled by PopulateArchiveForm. The
' helpers colour the header indicators from packed person flags and fill the list panels of base
' cards, and the Closed handlers unhook, dispose and clear the shared AppForms window references.
Imports System.Runtime.InteropServices
Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.EESZT.IEGyogyintezet
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusGP


    ''' <summary>
    ''' Megnyitja RecID-hez tartozó karton egyik instance-át.
    ''' </summary>
    Friend Function OpenKarton(ByVal RecId As Long) As Boolean
        ' Passed as the last argument of LaunchForm. It is set for a VizsgalatiLap whose status
        ' has bit &H2 and for any card whose status has bit &H8.
        Dim KartonInstWasOpen As Boolean = False
        ' Stays False unless a form is actually launched. It is False for RecId 0, a missing
        ' Kartonok row, a configuration with Version 0, or LaunchForm returning Nothing.
        Dim rVal As Boolean = False
        Dim NewForm As nedForm
        Dim KP As nedFormPanel
        Dim SQLCmd As String
        Dim cData() As Object
        Dim CardType As String
        Dim CardExtraID As Long
        Dim cCTL As Control
        Dim Root As Long


        ' Looks for an already open card form with the same type and record ID. If one is found it
        ' is restored and raised and True is returned, with no reload from the database.
        NewForm = CType(NucleusApp.FormMgr.FindForm(Common.FormManager.FormTypes.Kartonok, RecId), nedForm)
        If NewForm IsNot Nothing Then
            NewForm.WindowState = FormWindowState.Normal
            NewForm.BringToFront()
            Return True
        End If


        ' The sign of RecId chooses the source: positive is a Kartonok record, negative is a
        ' negated Dokumentumok ID, and zero skips both branches and returns False.
        If RecId > 0 Then
            ' Columns are read by position: 0 ROOT, 1 Type, 2 Status, 3 ExtraID, 4 Prx. cData(4)
            ' is read in the Törzskarton branch and cData(3) in the TáppénzesLap branch, so the
            ' column order must not change. The VizsgalatiLap and Kislabor branches overwrite
            ' cData, but the type branches exclude each other, so those later reads still see this
            ' row.
            cData = NucleusApp.DBConn.RunSqlToRow("SELECT ROOT,Type,Status,ExtraID,Prx FROM Kartonok WHERE RecordID=" & RecId.ToString)
            With NucleusApp
                If cData IsNot Nothing Then
                    Root = cData(0)
                    CardType = cData(1).ToString
                    Dim Status As Integer = cData(2)

                    ' Status is a bit field. For example, Status 6 gives 6 And 2 = 2, so the flag
                    ' passed to LaunchForm is set.
                    If (CardType = "VizsgalatiLap") And ((Status And &H2) = &H2) Then
                        'Ev végi kötelező vizsgálat, jelentés NEM küldhető!  
                        KartonInstWasOpen = True
                    End If

                    Dim mInfoEx As NucleusApplication.ConfigPar
                    ' Bit &H8 switches to a configuration with the "_KI" suffix. For example, type
                    ' "Törzskarton_GY" with Status 8 loads ConfigPar("Törzskarton_GY_KI").
                    If (Status And &H8) = &H8 Then
                        'Kiskorú ellátás karton (GY/D100)
                        mInfoEx = New NucleusApplication.ConfigPar(CardType & "_KI")
                        KartonInstWasOpen = True
                    Else
                        mInfoEx = New NucleusApplication.ConfigPar(CardType)
                    End If


                    ' A Version of 0 means no usable configuration. In that case nothing is
                    ' launched, the cursor is left untouched and False is returned.
                    If mInfoEx.Version > 0 Then

                        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                        ' Root and RecId are handed to the form. Content is assigned afterwards,
                        ' per card type.
                        NewForm = .LaunchForm(mInfoEx.Resource, mInfoEx.Version, Root, RecId, KartonInstWasOpen)

                        If NewForm IsNot Nothing Then
                            rVal = True

                            ' Gets the ExtraID of an open sick-leave card (DateClose null) linked
                            ' to this root, either through ROOT or through ExtraID; If(...) turns
                            ' a Nothing result into -1. The value is later compared with
                            ' NewForm.ExtraID to decide the sick-leave label text.
                            CardExtraID = CLng(If(.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE Type like 'TáppénzesLap%' AND DateClose is null AND (ROOT=" & Root.ToString & " OR ExtraID=" & Root.ToString & ")"), -1))
                            ' AmbulansBetegKarton gets the same base-card data object and list
                            ' population as Törzskarton, plus the workplace and status panels, but
                            ' none of the registry handling.
                            If CardType = "AmbulansBetegKarton" Then
                                Dim TorzsKart As New Common.DataModel.Kartonok.Torzskarton(Root, True)
                                NewForm.Content = TorzsKart
                                PopulateTorzskartonListViews(TorzsKart, NewForm, Root, RecId)

                                TorzsKart.SetMunkahely(NewForm.FindPanel("MUNKAHELY"))
                                TorzsKart.SetStatuszLap(NewForm.FindPanel("ALAPSTATUSZ"), , , String.Empty)
                            End If

                            ' Compares only the first 11 characters, so "Törzskarton" and every
                            ' suffixed variant such as "Törzskarton_GY" enter this branch.
                            If Mid(CardType, 1, 11) = "Törzskarton" Then
                                Dim TorzsKart As New Common.DataModel.Kartonok.Torzskarton(Root, True)
                                NewForm.Content = TorzsKart
                                If NewForm.GetControlValue("REGISZTER", "BEJELENT_JC") = "Bejelentkezés" Then
                                    'Ha a kartonon "bejövő" felvitel történt,
                                    '      akkor az adott kartonból nem visszük át a régi háziorvos kódot
                                    NewForm.HideControl("REGIORVOS", True)
                                End If

                                ' FindPanel("REGISZTER") is used without a check, while the
                                ' PASSZIV control is null-checked. The control turns orange only
                                ' when its text is exactly "JNR".
                                cCTL = NewForm.FindPanel("REGISZTER").GetControl("PASSZIV", False)
                                If cCTL IsNot Nothing Then
                                    If cCTL.Text = "JNR" Then cCTL.BackColor = Drawing.Color.Orange
                                End If


                                ' Runs after Content is set. It expects every panel it names to
                                ' exist on the form.
                                PopulateTorzskartonListViews(TorzsKart, NewForm, Root, RecId)


                                ' The sick-leave label is considered only while KIJELENT_JC is
                                ' empty. It is unhidden whenever an open sick-leave card exists,
                                ' but its text is set only when that card's ExtraID equals the
                                ' form's ExtraID.
                                If NewForm.GetControlValue("REGISZTER", "KIJELENT_JC") = "" Then
                                    If CardExtraID > -1 Then
                                        If CardExtraID = NewForm.ExtraID Then NewForm.SetControlValue("GOMBOK2", "_TAPPENZLABEL", "A beteg gondviselője táppénzen van!")
                                        NewForm.HideControl("_TAPPENZLABEL", False)
                                    End If
                                End If

                                ' For the GY variant, a card without bit &H8 whose TAJ starts with
                                ' 8, 7 or 6 gets the _FELNOTTK button relabelled. For example, TAJ
                                ' "712345678" with Status 0 is relabelled, but the same TAJ with
                                ' Status 8 is not.
                                If CardType = "Törzskarton_GY" Then
                                    Dim tajszam As String = NewForm.GetControlValue("SZEMADAT", "TAJSZAM")
                                    If ((Status And &H8) = &H0) AndAlso
                                        (Mid(tajszam, 1, 1) = "8" Or Mid(tajszam, 1, 1) = "7" Or Mid(tajszam, 1, 1) = "6") Then
                                        cCTL = NewForm.FindPanel("GOMBOK3").GetControl("_FELNOTTK")
                                        If cCTL IsNot Nothing Then
                                            cCTL.Text = "Új TAJ rögzítése"
                                        End If
                                    End If

                                Else

                                    ' Base cards other than the GY variant fill the workplace and
                                    ' status panels, as AmbulansBetegKarton does.
                                    TorzsKart.SetMunkahely(NewForm.FindPanel("MUNKAHELY"))
                                    TorzsKart.SetStatuszLap(NewForm.FindPanel("ALAPSTATUSZ"), , , String.Empty)
                                End If

                                KP = NewForm.FindPanel("MEGJELENESEK")
                                If KP IsNot Nothing Then
                                    KP.LockControls(False)
                                End If

                                ' With GroupPrx on, _PRX shows the card's practice from cData(4).
                                ' It is green when the text equals the logged-in user's practice
                                ' and yellow otherwise; this is a string comparison.
                                If .GroupPrx Then
                                    KP = NewForm.FindPanel("REGISZTER")
                                    cCTL = KP.GetControl("_PRX", False)
                                    If cCTL IsNot Nothing Then
                                        cCTL.Text = cData(4).ToString
                                        If cCTL.Text = .LoggedInUser.Praxis Then
                                            cCTL.BackColor = Drawing.Color.LightGreen
                                        Else
                                            cCTL.BackColor = Drawing.Color.Yellow
                                        End If

                                    End If
                                End If
                            End If


                            If CardType = "VizsgalatiLap" Then
                                ' The exam-sheet object is stored as Content. LoadOltasList later
                                ' casts Content back to this type, so the assignment must come
                                ' first.
                                Dim VLapData As New Common.DataModel.Kartonok.VizsgalatiLap(RecId, Root)
                                NewForm.Content = VLapData


                                KP = NewForm.FindPanel("BETEGFORGNAPLO")
                                If KP IsNot Nothing Then
                                    Dim DatFel As Date
                                    ' cData is reused here. Index 0 is the creation time of the
                                    ' Data row for this card, and index 1 is the RecordKey of the
                                    ' root's Torzskart row. The left join can leave index 1 null
                                    ' when the root has no such row.
                                    cData = NucleusApp.DBConn.RunSqlToRow(String.Format("SELECT D1.Created,D2.RecordKey FROM Data D1 INNER JOIN KARTONOK K ON D1.ID=K.RecordID LEFT OUTER JOIN DATA D2 ON K.ROOT=D2.ROOT AND D2.RecordType='Torzskart' WHERE K.RecordID={0}", RecId))
                                    Dim VLapHDR = NewForm.FindPanel("VLapHDR")
                                    ' SetHeader fills the header panel and returns the text that
                                    ' becomes the start of the window title.
                                    Dim CardDateTime As String = VLapData.SetHeader(Root, KP.GetControlValue("REGISZTERSZAM"), cData(1), , VLapHDR)
                                    DatFel = cData(0)
                                    ' The null-conditional operator passes Nothing as the tooltip
                                    ' target when the VLapHDR panel is absent.
                                    NewForm.SetToolTip(VLapHDR?.GetControl("_BETEG_ADATAI", False), VLapData.PersonalData.ContactsCard())

                                    VLapData.EllInfoPanel = KP
                                    KP.HideControl("_BG1")


                                    ' In group mode, the card's own Prx is read again and mapped
                                    ' through GetEuSzolg into the _RENDELES field, which is then
                                    ' shown.
                                    If .GroupPrx Then
                                        SQLCmd = String.Format("SELECT Prx FROM Kartonok WHERE RecordID={0}", RecId)
                                        Dim KarPrx As Integer = CInt(.DBConn.RunScalarQry(SQLCmd))
                                        KP.SetControlValue("_RENDELES", .GetEuSzolg(KarPrx))
                                        KP.HideControl("_RENDELES", False)
                                    End If


                                    'Rootra vonatkozó érvényesség lekérdezése
                                    Dim TAJStatusz As Object = .DBConn.RunScalarQry(String.Format("SELECT VALID FROM TAJ WHERE Root={0}", Root))
                                    ' A TAJ row with a non-null VALID is passed on as an integer
                                    ' result. A missing row or a null value hides the _TAJELL
                                    ' control instead.
                                    If Not TAJStatusz Is Nothing AndAlso Not IsDBNull(TAJStatusz) Then
                                        If Not IsDBNull(TAJStatusz) Then
                                            Common.TAJCheckConsole.SetTAJCheckRes(NewForm, "BETEGFORGNAPLO", CInt(TAJStatusz))
                                        End If
                                    Else
                                        KP.HideControl("_TAJELL", True)
                                    End If

                                    DataModel.Kartonok.VizsgalatiLap.SetEESZTStatus(RecId, KP)

                                    ' Colours the header indicators from the flags stored for the
                                    ' patient's TAJ; see UpdateIndicatorColors.
                                    UpdateIndicatorColors(NewForm, VLapData.PersonalData.TAJ)
                                    KP.HideControl("_BT2")
                                    KP.SetControlValue("_TIME", DatFel.ToString("HH:mm"))

                                    KP = NewForm.FindPanel("GYOGYSZERELES")
                                    ' Assumes the GYOGYSZERELES panel and its BTG2 button group
                                    ' exist; the cast fails if BTG2 is another control type.
                                    CType(KP.GetControl("BTG2"), Controls.nedButtonGroup).EnableButton("PrtERcpIg")


                                    ' Init receives the form before any list is loaded. The drug
                                    ' lists, the vaccination list, the referrals and the documents
                                    ' are all filled after it.
                                    VLapData.Init(NewForm)
                                    VLapData.LoadAllGyogyszerLista(CType(KP.GetControl("_ALL_GYOGYSZEREK", False), nedTableView), RecId)
                                    VLapData.LoadAkutGyogyszerLista(CType(KP.GetControl("_AKT_GYOGYSZ", False), nedTableView))
                                    ' The drug allergy control is shown only when GyAllergiak is a
                                    ' non-empty string.
                                    If VLapData.GyAllergiak <> "" Then
                                        KP.HideControl("_GYOGYSZALLERG", False)
                                    End If
                                    LoadOltasList(CType(NewForm.Content, Common.DataModel.Kartonok.VizsgalatiLap), NewForm.FindPanel("OLTASOK"))

                                    VLapData.LoadTovkuldLista(CType(NewForm.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK", False), nedTableView))

                                    KP = NewForm.FindPanel("DOKUMENTUMOK")
                                    ' Documents are loaded with the "A vizs" argument, and the
                                    ' panel's RecordRoot and RecordParent are tied to this card.
                                    VLapData.LoadDokumentumok(CType(KP.GetControl("_DOKUMENTUMOK", False), nedTableView), "A vizs")
                                    KP.RecordRoot = Root
                                    KP.RecordParent = RecId

                                    ' The title is the header text from SetHeader, then the card
                                    ' creation time, for example "…: 2024.03.05 14:20".
                                    NewForm.Text = CardDateTime.ToString & " : " & DatFel.ToString("yyyy.MM.dd HH:mm")
                                    NewForm.Refresh()

                                    ' Same rule as for base cards, except that the label text is
                                    ' written on the GOMBOK panel.
                                    If CardExtraID > -1 Then
                                        If CardExtraID = NewForm.ExtraID Then NewForm.SetControlValue("GOMBOK", "_TAPPENZLABEL", "A beteg gondviselője táppénzen van!")
                                        NewForm.HideControl("_TAPPENZLABEL", False)
                                    End If
                                End If
                            End If


                            If CardType = "Nővérnapló" Then
                                ' The nurse log uses an ApolasiLap as Content. Its header comes
                                ' from record keys rather than from SetHeader.
                                NewForm.Content = New Common.DataModel.Kartonok.ApolasiLap(RecId, Root)

                                KP = NewForm.FindPanel("NOVERNAPLO")
                                If KP IsNot Nothing Then
                                    Dim DatFel As Date
                                    Dim cCTL2 As Control = KP.GetControl("_BT1", False)
                                    If cCTL2 IsNot Nothing Then cCTL2.Enabled = True

                                    ' Reads the creation time of this card's Data row. The CType
                                    ' to Date fails if the query gives no date.
                                    DatFel = CType(NucleusApp.DBConn.RunScalarQry("SELECT Created FROM Data WHERE ID=" & RecId.ToString), Date)
                                    ' BegDatas is the root's SzemAdatok record key; it also starts
                                    ' the window title.
                                    Dim BegDatas As String = .DBConn.GetRecordKey(Root, "SzemAdatok")
                                    Dim TKDatas As String = .DBConn.GetRecordKey(Root, "Torzskart")
                                    KP.SetControlValue("_BETEG_ADATAI", BegDatas)
                                    KP.SetControlValue("_TORZSKART_ERV", TKDatas)

                                    KP.HideControl("_BT2")
                                    KP.SetControlValue("_TIME", DatFel.ToString("HH:mm"))
                                    NewForm.Text = BegDatas & " : " & DatFel.ToString("yyyy.MM.dd HH:mm")
                                    NewForm.Refresh()
                                End If
                            End If


                            If CardType = "Kislabor" Then
                                Dim KLapData As New Common.DataModel.Kartonok.MiniLab(RecId, Root)
                                NewForm.Content = KLapData

                                KP = NewForm.FindPanel("LABORNAPLO")
                                If KP IsNot Nothing Then
                                    Dim DatFel As Date
                                    ' Same query as the exam sheet: index 0 is the creation time
                                    ' and index 1 is the root's Torzskart RecordKey.
                                    SQLCmd = "SELECT D1.Created, D2.RecordKey FROM Data D1" &
                                             " INNER JOIN KARTONOK K ON D1.ID=K.RecordID" &
                                             " LEFT OUTER JOIN DATA D2 ON K.ROOT = D2.ROOT AND D2.RecordType = 'Torzskart'" &
                                             " WHERE K.RecordID=" & RecId.ToString
                                    cData = NucleusApp.DBConn.RunSqlToRow(SQLCmd)
                                    ' This SetHeader overload takes the MLHDR panel as its fourth
                                    ' argument and returns the title prefix.
                                    Dim CardDateTime As String = KLapData.SetHeader(Root, KP.GetControlValue("REGISZTERSZAM"), cData(1), NewForm.FindPanel("MLHDR"))
                                    DatFel = cData(0)
                                    DataModel.Kartonok.VizsgalatiLap.SetEESZTStatus(RecId, KP)

                                    KP.HideControl("_BT2")
                                    KP.SetControlValue("_TIME", DatFel.ToString("HH:mm"))

                                    ' "00000" is treated as an empty doctor code. An assistant
                                    ' gets the represented doctor's code, and any other user gets
                                    ' their own stamp number.
                                    If KP.GetControlValue("ORVKOD") = "00000" Then
                                        KP.SetControlValue("ORVKOD", IIf(NucleusApp.LoggedInUser.UserLevel = AccessLevels.Assistant, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam))
                                    End If
                                    NewForm.Text = CardDateTime.ToString & " : " & DatFel.ToString("yyyy.MM.dd HH:mm")
                                    NewForm.Refresh()
                                End If
                            End If


                            If CardType = "SZURES1" Then
                                ' Screening cards reuse the exam-sheet data object, which is why
                                ' the document load further down casts Content to VizsgalatiLap.
                                NewForm.Content = New Common.DataModel.Kartonok.VizsgalatiLap(RecId, Root)

                                KP = NewForm.FindPanel("SZURNAPLO")
                                If KP IsNot Nothing Then

                                    ' RegKod is the root's default record key and fills
                                    ' REGISTERSZAM. VizsAdat is the SzemAdatok key, which fills
                                    ' the patient field and starts the title.
                                    Dim RegKod As String = .DBConn.GetRecordKey(Root)
                                    Dim VizsAdat As String = .DBConn.GetRecordKey(Root, "SzemAdatok")
                                    Dim Prxi As String = String.Format("{0} - {1}", .SzolgaltatoAdatok.Azonosito, .SzolgaltatoAdatok.Rendeles)
                                    ' The log sequence number is read before any other change. It
                                    ' becomes the second part of the window title.
                                    Dim SorSzam As String = KP.GetControlValue("NAPLOSORSZAM")

                                    If KP.GetControlValue("ORVKOD") = "00000" Then
                                        KP.SetControlValue("ORVKOD", IIf(NucleusApp.LoggedInUser.UserLevel = AccessLevels.Assistant, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam))
                                    End If

                                    KP.SetControlValue("REGISZTERSZAM", RegKod)
                                    KP.SetControlValue("_BETEG_ADATAI", VizsAdat)
                                    DataModel.Kartonok.VizsgalatiLap.SetEESZTStatus(RecId, KP)

                                    KP = NewForm.FindPanel("CSATOLMANYOK")
                                    CType(NewForm.Content, DataModel.Kartonok.VizsgalatiLap).LoadDokumentumok(CType(KP.GetControl("_DOKUMENTUMOK", False), nedTableView), "A vizs")
                                    KP.RecordRoot = Root
                                    KP.RecordParent = RecId

                                    NewForm.Text = VizsAdat & " : " & SorSzam
                                    NewForm.Refresh()

                                End If

                                ' The audiogram control attached to the AUDADAT list view is
                                ' redrawn from that list's rows. The cast assumes AssignedCtl is
                                ' an Audiogramm.
                                KP = NewForm.FindPanel("AUDIOMETR")
                                If KP IsNot Nothing Then
                                    Dim cLV As nedListView = CType(KP.GetControl("AUDADAT", False), nedListView)
                                    CType(cLV.AssignedCtl, Common.Audiogramm).UpdateGraph(cLV)
                                End If

                            End If

                            If CardType = "ERendelés" Then
                                ' The e-order card follows the nurse-log pattern, plus the same
                                ' "00000" doctor-code replacement.
                                Dim BData As New Common.DataModel.Kartonok.ERendeles(RecId, Root)
                                NewForm.Content = BData

                                KP = NewForm.FindPanel("ERENDELES")
                                If KP IsNot Nothing Then
                                    Dim DatFel As Date
                                    Dim cCTL2 As Control = KP.GetControl("_BT1", False)
                                    If cCTL2 IsNot Nothing Then cCTL2.Enabled = True

                                    DatFel = CType(NucleusApp.DBConn.RunScalarQry("SELECT Created FROM Data WHERE ID=" & RecId.ToString), Date)
                                    Dim BegDatas As String = .DBConn.GetRecordKey(Root, "SzemAdatok")
                                    Dim TKDatas As String = .DBConn.GetRecordKey(Root, "Torzskart")
                                    KP.SetControlValue("_BETEG_ADATAI", BegDatas)
                                    KP.SetControlValue("_TORZSKART_ERV", TKDatas)

                                    KP.HideControl("_BT2")
                                    KP.SetControlValue("_TIME", DatFel.ToString("HH:mm"))

                                    If KP.GetControlValue("ORVKOD") = "00000" Then
                                        KP.SetControlValue("ORVKOD", IIf(NucleusApp.LoggedInUser.UserLevel = AccessLevels.Assistant, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam))
                                    End If
                                    NewForm.Text = BegDatas & " : " & DatFel.ToString("yyyy.MM.dd HH:mm")
                                    NewForm.Refresh()
                                End If
                            End If


                            ' A 12-character prefix match, so every "TáppénzesLap…" type variant
                            ' enters this branch.
                            If Mid(CardType, 1, 12) = "TáppénzesLap" Then
                                NewForm.Content = New Common.DataModel.Kartonok.TappenzLap(RecId, Root)
                                ' TP_Id is this card's own ExtraID. It is passed to CalcTPEv
                                ' together with the root and the start date.
                                Dim TP_Id As Long = CLng(.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE RecordID=" & RecId.ToString))

                                ' The start date is parsed from the TP_DATUM text.
                                ' Convert.ToDateTime throws if that text is empty or not a date.
                                Dim TP_KezdoDate As Date = Convert.ToDateTime(NewForm.FindPanel("TAPPENZNAPLO").GetControl("TP_DATUM").Text)
                                Dim TPNapok As Integer

                                NewForm.HideControl("_TPLEZARAS", False)
                                ' When the start lies more than five days before today, the
                                ' control's LowValue is lowered to the start date. For example, a
                                ' start seven days ago gets LowValue set to that day, while a
                                ' start three days ago leaves LowValue unchanged.
                                If TP_KezdoDate < DateAndTime.Today.AddDays(-5) Then
                                    CType(NewForm.FindPanel("TAPPENZNAPLO").GetControl("TP_DATUM"), Controls.nedTextInput).LowValue = TP_KezdoDate
                                End If

                                ' The closing date's LowValue is always the start date.
                                CType(NewForm.FindPanel("TP_LEZARAS").GetControl("LezarDatum"), Controls.nedTextInput).LowValue = TP_KezdoDate
                                ' Bit &H1 set with &H10 clear locks the panel's controls and
                                ' disables BNO and, if present, ANYJA_NEVE. Only _TPLEZARAS is
                                ' re-enabled. BNO and _TPLEZARAS are used without null checks.
                                If ((Status And &H10) = &H0) AndAlso ((Status And &H1) = &H1) Then
                                    KP = NewForm.FindPanel("TAPPENZNAPLO")
                                    KP.LockControls(True, -1)
                                    cCTL = KP.GetControl("BNO", False)
                                    cCTL.Enabled = False
                                    cCTL = KP.GetControl("ANYJA_NEVE", False)
                                    If cCTL IsNot Nothing Then
                                        cCTL.Enabled = False
                                    End If
                                    cCTL = KP.GetControl("_TPLEZARAS", False)
                                    cCTL.Enabled = True
                                End If
                                ' Bit &H2 shows the closing panel and counts days up to
                                ' LezarDatum. Without it, days are counted up to today. Bits &H4
                                ' set and &H10 clear together hide the _TPLEZARAS control.
                                If (Status And &H2) = &H2 Then
                                    KP = NewForm.FindPanel("TP_LEZARAS")
                                    KP.Visible = True
                                    If ((Status And &H4) = &H4) AndAlso ((Status And &H10) = &H0) Then
                                        NewForm.HideControl("_TPLEZARAS", True)
                                    End If
                                    TPNapok = DateDiff(DateInterval.Day, TP_KezdoDate, Convert.ToDateTime(KP.GetControl("LezarDatum").Text))
                                Else
                                    TPNapok = DateDiff(DateInterval.Day, TP_KezdoDate, DateAndTime.Today)
                                End If

                                KP = NewForm.FindPanel("TAPPENZNAPLO")
                                ' Adding 1 makes the count inclusive. A start and end on the same
                                ' day give DateDiff 0 and show 1; a start two days ago and still
                                ' open shows 3.
                                KP.SetControlValue("_TPNAPOK", TPNapok + 1)
                                ' The yearly total is computed separately by CalcTPEv from the
                                ' root, this card's ExtraID and its start date.
                                KP.SetControlValue("_TPNAPOK_EV", Common.DataModel.Kartonok.TappenzLap.CalcTPEv(Root, TP_Id, TP_KezdoDate))

                                ' With Root 0, personal data is looked up under the card's ExtraID
                                ' (cData(3)) and the title gets the "gondviselője" suffix. SQLCmd
                                ' is reused here to hold the returned XML.
                                If Root = 0 Then
                                    SQLCmd = NucleusApp.DBConn.GetDataXML("Root=" & cData(3) & " AND RecordType='SzemAdatok'")
                                    NewForm.Text = Common.XmlFunctions.GetXMLAttributesFormatted(SQLCmd, "Record", "{0} {1} ({2}) gondviselője", "CSALADI_NEV", "KERESZTNEV", "SZUL_IDO")
                                Else
                                    SQLCmd = NucleusApp.DBConn.GetDataXML("Root=" & Root & " AND RecordType='SzemAdatok'")
                                    KP.SetControlValue("_ANYJA_NEVE", Common.XmlFunctions.GetXMLAttribute(SQLCmd, "ANYJA_NEVE"))
                                    NewForm.Text = Common.XmlFunctions.GetXMLAttributesFormatted(SQLCmd, "Record", "{0} {1} ({2})", "CSALADI_NEV", "KERESZTNEV", "SZUL_IDO")
                                    ' The address is filled only when LAKCIM is empty. It comes
                                    ' from the root's "Állandó lakcím" record: postcode, town and
                                    ' first line, then the second line below them.
                                    If KP.GetControlValue("LAKCIM") = "" Then
                                        Dim LakcimXml As String = NucleusApp.DBConn.GetDataXML("Root=" & Root & " AND RecordType='Lakcim' and RecordKey='Állandó lakcím'")
                                        KP.SetControlValue("LAKCIM", Common.XmlFunctions.GetXMLFormatted(LakcimXml, "{0} {1}, {2}" & vbCrLf & "{3}", "IR_SZAM", "HELYSEG", "CIMSOR1", "CIMSOR2"))
                                    End If
                                End If

                                ' The _JVBTN control is shown only when the person has multiple
                                ' workplaces.
                                If DataModel.Person.HasMultipleWorkplaces(Root) Then
                                    KP.HideControl("_JVBTN", False)
                                End If

                                NewForm.Refresh()
                            End If

                        End If

                        ' Called once, after all type-specific filling, and only on the
                        ' positive-ID path. The archive path below never calls it.
                        If NewForm IsNot Nothing Then NewForm.Initialized()


                        System.Windows.Forms.Cursor.Current = Cursors.Arrow
                    End If
                End If
            End With

        ElseIf RecId < 0 Then
            ' The archived document ID is -RecId, so for example RecId -42 reads document 42. Its
            ' FormDataRecID is used as the root, and the branch continues only when it is
            ' positive.
            Root = CLng(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT FormDataRecID FROM Dokumentumok WHERE ID={0}", (-1 * RecId))))
            If Root > 0 Then
                CardType = CStr(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ReportName FROM Dokumentumok WHERE ID={0}", (-1 * RecId))))
                ' Archive forms use a configuration named after the report, with the "_AR" suffix.
                Dim mInfoEx As New NucleusApplication.ConfigPar(CardType & "_AR")
                If mInfoEx.Version > 0 Then
                    ' The form is launched with the negative RecId and 0 in the slots the card
                    ' path fills with Root and RecId. RecID is then overwritten with the root.
                    NewForm = NucleusApp.LaunchForm(mInfoEx.Resource, mInfoEx.Version, RecId, 0, True)
                    If (NewForm IsNot Nothing) Then
                        NewForm.RecID = Root

                        rVal = True
                        ' The form's fields are filled from the root and the form's TitleRecKey
                        ' rather than from a Kartonok row.
                        PopulateArchiveForm(NewForm, Root, NewForm.TitleRecKey)

                        If Mid(CardType, 1, 11) = "Törzskarton" Then
                            If NewForm.GetControlValue("REGISZTER", "BEJELENT_JC") = "Bejelentkezés" Then
                                'Ha a kartonon "bejövő" felvitel történt,
                                '      akkor az adott kartonból nem visszük át a régi háziorvos kódot
                                NewForm.HideControl("REGIORVOS", True)
                            End If
                        End If

                    End If
                End If
            End If
        End If


        Return rVal
    End Function

    ''' <summary>
    ''' personFlags packs two bits per indicator. The mask starts at 3 (bits 0–1) and is multiplied
    ''' by 4 each step. Both bits set turn the indicator green, a single bit turns it red, and no
    ''' bits leave its colour unchanged. Child practices check IN01–IN09 and others IN01–IN11. For
    ''' example, flags 7: IN01 gives 7 And 3 = 3, so green; IN02 gives 7 And 12 = 4, so red. A flags
    ''' value of zero or less changes nothing.
    ''' </summary>
    Private Sub UpdateIndicatorColors(nForm As nedForm, ByVal taj As String)
        Dim personFlags As Long
        personFlags = DataModel.Person.GetFlags(taj)

        If personFlags > 0 Then
            Dim pnl = nForm.FindPanel("VLapHDR")
            If (pnl IsNot Nothing) Then
                Dim Ertek As Integer = 3
                Dim cCtl As Control
                For idx As Integer = 1 To CInt(IIf(NucleusApp.IsChildPraxis, 9, 11))
                    cCtl = pnl.GetControl($"IN{idx:00}", False)
                    If cCtl IsNot Nothing Then
                        If (personFlags And Ertek) = Ertek Then
                            cCtl.BackColor = Color.Green
                        Else
                            If (personFlags And Ertek) > 0 Then
                                cCtl.BackColor = Color.Red
                            End If
                        End If
                    End If
                    Ertek = Ertek * 4
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fills the list panels of a base card from the root: screenings, care lists, base labs,
    ''' diagnoses, drugs, appearances, vaccinations, documents and allergies. No panel is
    ''' null-checked, so the form layout must contain every panel named here.
    ''' </summary>
    Private Sub PopulateTorzskartonListViews(ByVal TK As Common.DataModel.Kartonok.Torzskarton, nForm As nedForm, ByVal RootID As Long, ByVal RecId As Long)
        Dim KP As nedFormPanel

        KP = nForm.FindPanel("SZURESEK")
        KP.PopulateListview("_SZURESEK", CreateSzuresekList(RootID, RecId))

        KP = nForm.FindPanel("GONDOZASOK")
        KP.PopulateListview("_Gondozások", NucleusApplication.CreateGondozasokList(RootID))

        KP = nForm.FindPanel("ALAP_LABOR")
        KP.PopulateListview("ALAP_LABOR", CreateLaborAlapList(RootID))

        TK.LoadDiags(CType(nForm.FindPanel("KRON_BETEGSEGEK").GetControl("_KRONBET", False), nedTableView), CType(nForm.FindPanel("KOR_BETEGSEGEK").GetControl("_KORBET", False), nedTableView))
        TK.LoadAllGyogyszerLista(CType(nForm.FindPanel("ALL.GYOGYSZEREK").GetControl("_ALL_GYOGYSZEREK", False), nedTableView))

        ' The second argument is False here. OpenKarton also unlocks the MEGJELENESEK panel
        ' afterwards.
        TK.LoadMegjelenesek(CType(nForm.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK", False), nedTableView), False)
        TK.LoadOltasok(CType(nForm.FindPanel("VEDOOLTASOK").GetControl("_OLTASOK", False), nedTableView))

        ' Documents are unlocked and loaded with the "Minden" argument. Only RecordRoot is set,
        ' unlike the exam sheet, which also sets RecordParent.
        KP = nForm.FindPanel("DOKUMENTUMOK")
        KP.LockControls(False)
        TK.LoadDokumentumok(CType(KP.GetControl("_DOKUMENTUMOK", False), nedTableView), "Minden")
        KP.RecordRoot = RootID

        KP = nForm.FindPanel("ALLERGIAK")
        TK.LoadAllergiak(CType(KP.GetControl("_GYOGYSZ_ALLERGIAK", False), nedTableView), CType(nForm.FindPanel("ALLERGIAK").GetControl("_ALT_ALLERGIAK", False), nedTableView))

    End Sub

    ''' <summary>
    ''' The handler is removed before Dispose and the shared AppForms slot is set to Nothing, so the
    ''' slot no longer holds a disposed form.
    ''' </summary>
    Private Sub TPNaploW_Closed(sender As Object, e As EventArgs)
        RemoveHandler NucleusApp.AppForms.TPNaplo.FormClosed, AddressOf TPNaploW_Closed
        NucleusApp.AppForms.TPNaplo.Dispose()
        NucleusApp.AppForms.TPNaplo = Nothing
    End Sub

    Private Sub NaptarW_Closed(sender As Object, e As EventArgs)
        RemoveHandler NucleusApp.AppForms.Naptar.FormClosed, AddressOf NaptarW_Closed
        NucleusApp.AppForms.Naptar.Dispose()
        NucleusApp.AppForms.Naptar = Nothing
    End Sub

#Region "EMedworks kommunikációs ablak"
    ''' <summary>
    ''' Also detaches the SearchForPatient event from NucleusApp.PatientSearch before disposing the
    ''' window and clearing its slot.
    ''' </summary>
    Private Sub EMedworksCommW_Closed(sender As Object, e As EventArgs)
        RemoveHandler NucleusApp.AppForms.EMedworksKomm.FormClosed, AddressOf EMedworksCommW_Closed
        RemoveHandler NucleusApp.AppForms.EMedworksKomm.SearchForPatient, AddressOf NucleusApp.PatientSearch
        NucleusApp.AppForms.EMedworksKomm.Dispose()
        NucleusApp.AppForms.EMedworksKomm = Nothing
    End Sub

    ''' <summary>
    ''' Same order as the other Closed handlers: unhook the handler, dispose the form, then clear
    ''' the shared reference.
    ''' </summary>
    Private Sub NucleusCommW_Closed(sender As Object, e As EventArgs)
        RemoveHandler NucleusApp.AppForms.NucleusKomm.FormClosed, AddressOf NucleusCommW_Closed
        NucleusApp.AppForms.NucleusKomm.Dispose()
        NucleusApp.AppForms.NucleusKomm = Nothing
    End Sub
#End Region


End Class
