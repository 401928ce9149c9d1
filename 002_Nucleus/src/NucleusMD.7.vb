' Opens the form for a card record, or brings forward one already open, and fills it from the
' database according to the card's type. OpenKarton looks the record up in Kartonok and picks the
' form resource and version from Config. It launches the form through NucleusApp.LaunchForm,
' attaches a content object (Torzskarton, VizsgalatiLap, Fizio or ApolasiLap), then fills header
' fields, medicine lists, document lists and status controls, finding each panel by name. A
' negative ID opens an archived document form from Dokumentumok instead. OpenFemina runs only from
' the VizsgalatiLap branch when NucleusApp.IsFemina is set; it fills screening and cytology panels
' and shows header alerts by date rules.
Imports telroZo
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls

Partial Public Class NucleusMD

    ''' <summary>
    ''' Returns True when a form is shown or an open one is reused, and also when CheckACL refuses a
    ''' VizsgalatiLap, so callers treat that case as handled. Returns False when the Kartonok row,
    ''' the Config row or the launched form is missing, and for RecID 0 when no open form matches. A
    ''' positive RecID is a Kartonok record; a negative RecID is a Dokumentumok ID with its sign
    ''' flipped.
    ''' </summary>
    Friend Function OpenKarton(ByVal RecID As Long) As Boolean
        Dim fKarton As nedForm
        Dim nForm As nedForm
        Dim ftd As Object()
        Dim dokTitle As String
        Dim Status As Integer
        Dim RootID As Long
        Dim dPanel As nedFormPanel
        ' Starts False and is passed to CheckACL and LaunchForm; the status bit tests below set it
        ' True.
        Dim Registered As Boolean = False

        OpenKarton = False
        ' If a form for this record is already open, the final Else branch only restores it, so
        ' this method never opens a second window for the same record.
        fKarton = NucleusApp.FormMgr.FindForm(0, RecID)
        If fKarton Is Nothing Then
            If RecID > 0 Then
                ' Columns are read by position: 0 is ROOT (the patient root), 1 is Type and 2 is
                ' Status.
                Dim kRow As Object = NucleusApp.DBConn.RunSqlToRow(String.Format("SELECT ROOT,Type,Status,ExtraID FROM Kartonok WHERE RecordID={0}", RecID))
                If kRow IsNot Nothing Then
                    RootID = kRow(0)
                    ' The card type string picks both the Config entry and which of the setup
                    ' branches below run.
                    dokTitle = kRow(1)
                    Status = kRow(2)
                    ' For VizsgalatiLap the access check comes first; if it fails, the method
                    ' returns True without launching anything.
                    If dokTitle = "VizsgalatiLap" AndAlso Not NucleusApp.CheckACL(RecID, 0, 0, Registered) Then
                        OpenKarton = True
                        Exit Function
                    End If
                    ' Status bit &H2 marks VizsgalatiLap and CTMR cards as registered. For
                    ' example, Status 3 has the bit set and Status 4 does not.
                    If ((dokTitle = "VizsgalatiLap" Or dokTitle = "CTMR") And (Status And &H2) = &H2) Then
                        Registered = True
                    End If
                    ' Status bit &H8 switches the lookup to the Config entry with a _KI suffix and
                    ' marks the form registered for any type. For example, type PATO1 with Status
                    ' 8 reads Configpar PATO1_KI.
                    If (Status And &H8) = &H8 Then
                        ' Single quotes in the type are doubled so the name stays inside the SQL
                        ' string literal.
                        ftd = NucleusApp.DBConn.RunSqlToRow(String.Format("SELECT ResourceName,Version FROM Config WHERE Configpar='{0}_KI'", Replace(dokTitle, "'", "''")))
                        Registered = True
                    Else
                        ftd = NucleusApp.DBConn.RunSqlToRow(String.Format("SELECT ResourceName,Version FROM Config WHERE Configpar='{0}'", Replace(dokTitle, "'", "''")))
                    End If
                    ' With no Config row nothing is launched, and the result stays False.
                    If ftd IsNot Nothing Then
                        Dim Versio As Integer
                        ' VizsgalatiLap takes its form version from the record's ACL object; every
                        ' other type uses the Version column from Config.
                        If dokTitle = "VizsgalatiLap" Then
                            Versio = NucleusApp.GetACLObjVer(RecID)
                        Else
                            Versio = ftd(1)
                        End If
                        ' The arrow cursor comes back after the branches below, and that reset
                        ' also runs when LaunchForm returns Nothing.
                        Cursor.Current = Cursors.WaitCursor
                        nForm = NucleusApp.LaunchForm(ftd(0), Versio, RootID, RecID, Registered)
                        If nForm IsNot Nothing Then
                            OpenKarton = True
                            ' Every type whose first 11 characters are Törzskarton takes this
                            ' branch, so variants of that name share one setup.
                            If Mid(dokTitle, 1, 11) = "Törzskarton" Then
                                Dim TK As New DataModel.Kartonok.Torzskarton(RootID, False)
                                nForm.Content = TK
                                nForm.ExtraID = RootID
                                ' Content and ExtraID are set before the list views are filled and
                                ' the status page is bound.
                                PopulateTorzskartonListViews(nForm.Content, nForm, RootID, RecID)
                                TK.SetStatuszLap(nForm.FindPanel("ALAPSTATUSZ"))
                                dPanel = nForm.FindPanel("ALERT")
                                If dPanel IsNot Nothing Then
                                    Dim cAlert As Control = dPanel.GetControl("ALERT")
                                    ' The ALERT placeholder is replaced by a PostitCtl for this
                                    ' patient root. The new control is built from the placeholder
                                    ' before the placeholder is removed from the panel and
                                    ' disposed.
                                    Dim n As New PostitCtl(RootID, cAlert, 3.5D)
                                    dPanel.Controls.Remove(cAlert)
                                    dPanel.Controls.Add(n)
                                    cAlert.Dispose()
                                End If
                            End If

                            ' The content object is created first because the panel setup below
                            ' reads and writes through it: EllInfoPanel, medicine lists, the
                            ' status RTF and documents.
                            If dokTitle = "VizsgalatiLap" Then
                                Dim vLap As New VizsgalatiLap(RecID, RootID)
                                nForm.Content = vLap
                                nForm.ExtraID = RootID
                                dPanel = nForm.FindPanel("BETEGFORGNAPLO")
                                vLap.EllInfoPanel = dPanel
                                If dPanel IsNot Nothing Then
                                    ' SetHeader builds the patient header from the register number
                                    ' on the panel. The same text fills _BETEG_ADATAI and starts
                                    ' the window caption.
                                    Dim FFejlec As String = vLap.SetHeader(RootID, dPanel.GetControlValue("REGISZTERSZAM"), , , nForm.FindPanel("VLapHDR"))
                                    Dim cpb As Control = dPanel.GetControl("_BT1")
                                    Dim ExtraID = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE RecordID={0}", RecID))
                                    If cpb IsNot Nothing Then
                                        cpb.Enabled = True
                                    End If
                                    ' The record's creation time fills _TIME and the caption; a
                                    ' record created at 14:05 shows 14:05 in _TIME.
                                    Dim dt As DateTime = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Created FROM Data WHERE ID={0}", RecID))
                                    dPanel.SetControlValue("_BETEG_ADATAI", FFejlec)
                                    dPanel.SetControlValue("_RENDELES", NucleusApp.GetRendeles(ExtraID))
                                    ' _PACCALL is made visible (HideControl with False) only when
                                    ' Behivo is non-empty; _BT2 is always hidden.
                                    If Behivo.Length > 0 Then
                                        nForm.HideControl("_PACCALL", False)
                                    End If
                                    dPanel.HideControl("_BT2")
                                    dPanel.SetControlValue("_TIME", dt.ToString("HH:mm"))
                                    ' _EKAT is shown only when EESZTForcedUse is set;
                                    ' SetEESZTStatus then sets this record's EESZT state on the
                                    ' panel.
                                    If EESZTForcedUse Then
                                        dPanel.HideControl("_EKAT", False)
                                    End If
                                    VizsgalatiLap.SetEESZTStatus(RecID, dPanel)
                                    ' TAJ status for the GYOGYSZERELES panel uses the TAJ from the
                                    ' loaded personal data, not a separate query.
                                    TAJCheckConsole.ShowTAJStatus(vLap.PersonalData.TAJ, nForm, "GYOGYSZERELES")

                                    With CType(nForm.Content, VizsgalatiLap)
                                        dPanel = nForm.FindPanel("GYOGYSZERELES")
                                        If dPanel IsNot Nothing Then
                                            ' Load the list of all medicines
                                            .LoadAllGyogyszerLista(dPanel.GetControl("_ALL_GYOGYSZEREK"), RecID)
                                            .LoadAkutGyogyszerLista(dPanel.GetControl("_AKT_GYOGYSZ"))
                                            ' The allergy warning in this panel is shown only when
                                            ' GyAllergiak is non-empty.
                                            If .GyAllergiak <> "" Then
                                                dPanel.HideControl("_GYOGYSZALLERG", False)
                                            End If
                                        End If
                                        ' Now update the status RTF
                                        .StatusRtfCtl = nForm.FindPanel("VIZSGALATOK")?.GetControl("NGYVIZSG", False)
                                        ' Both lookups use ?., so a form without VIZSGALATOK or
                                        ' NGYVIZSG skips the prefix without error. The prefix text
                                        ' comes from the person's status for this root and record.
                                        .StatusRtfCtl?.AddPrefixContent(VizsgalatiLap.GetStatuszText(DataModel.Person.GetStatus(RootID, RecID), False, NucleusApp.ProgramOptions, True))
                                        ' Load the document list
                                        dPanel = nForm.FindPanel("DOKUMENTUMOK")
                                        If dPanel IsNot Nothing Then
                                            ' After loading, the panel's RecordRoot is set to the
                                            ' patient root and its RecordParent to this record.
                                            .LoadDokumentumok(CType(dPanel.GetControl("_DOKUMENTUMOK"), nedTableView), "A vizs")
                                            dPanel.RecordRoot = RootID
                                            dPanel.RecordParent = RecID
                                        End If
                                    End With

                                    ' The Femina panels are filled only when IsFemina is set, and
                                    ' they receive the Person.Terhes result for this root.
                                    If NucleusApp.IsFemina Then
                                        OpenFemina(nForm, RootID, DataModel.Person.Terhes(RootID))
                                    End If

                                    nForm.Text = FFejlec & " : " & dt.ToString("yyyy.MM.dd HH:mm")
                                    nForm.Refresh()
                                End If
                                ' The audiogram is redrawn from the AUDADAT list, and the cast
                                ' requires that list's AssignedCtl to be an Audiogramm. This block
                                ' and the allergy check below run even when BETEGFORGNAPLO is
                                ' missing.
                                dPanel = nForm.FindPanel("AUDIOMETR")
                                If dPanel IsNot Nothing Then
                                    Dim audLista As nedListView = CType(dPanel.GetControl("AUDADAT"), nedListView)
                                    CType(audLista.AssignedCtl, Audiogramm).UpdateGraph(audLista)
                                End If
                                ' A second allergy check reads the Allergiak XML of the patient
                                ' root. A non-empty first GYOGYSZ_ALLERGIAK item shows
                                ' _GYOGYSZALLERG through the form, not only through GYOGYSZERELES.
                                If XmlFunctions.GetXMLListFirstItemFormatted(NucleusApp.DBConn.GetDataXML(RootID, "Allergiak"), "GYOGYSZ_ALLERGIAK", "{0}", New String() {"Gyógyszerallergiák"}) <> "" Then
                                    nForm.HideControl("_GYOGYSZALLERG", False)
                                End If
                            End If
                            ' ELLATAS1 and CTMR share one setup. It reads patient data with
                            ' separate queries instead of SetHeader and builds the caption from
                            ' NAPLOSORSZAM.
                            If (dokTitle = "ELLATAS1") Or (dokTitle = "CTMR") Then
                                Dim vLap As New VizsgalatiLap(RecID, RootID)
                                nForm.Content = vLap
                                dPanel = nForm.FindPanel("ELLATASNAPLO")
                                vLap.EllInfoPanel = dPanel
                                If dPanel IsNot Nothing Then
                                    Dim ExtraID As Integer = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE RecordID={0}", RecID))
                                    Dim fVersion As String
                                    Dim vLap2 As VizsgalatiLap
                                    Dim pPanel As nedFormPanel

                                    ' The panel Tag holds the ExtraID read from Kartonok.
                                    dPanel.Tag = ExtraID
                                    ' OEPFINA starts hidden. It comes back only when config
                                    ' OJOTE_<ExtraID> is non-empty and OEPFIN reads the string
                                    ' True; for example, ExtraID 12 checks key OJOTE_12.
                                    nForm.HideControl("OEPFINA")
                                    If NucleusApp.DBConn.GetConfig($"OJOTE_{ExtraID}") <> "" Then
                                        dPanel.HideControl("OEPFIN", False)
                                        If DoTAJCheck Then
                                            nForm.FindPanel("OEPFINA")?.HideControl("_TAJELL", False)
                                        End If
                                        If dPanel.GetControlValue("OEPFIN") = "True" Then
                                            nForm.HideControl("OEPFINA", False)
                                        End If
                                    End If
                                    ' Header values come from the root record's key, the key of
                                    ' its SzemAdatok child, and the TAJ table row for the root.
                                    Dim regID As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey FROM Data WHERE ID={0}", RootID))
                                    Dim patName As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey FROM Data WHERE Root={0} AND RecordType='SzemAdatok'", RootID))
                                    Dim tajNo As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT TAJ FROM TAJ WHERE Root={0}", RootID))
                                    Dim TAJValid = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT VALID FROM TAJ WHERE Root={0}", RootID))
                                    ' No TAJ row gives Nothing and hides _TAJELL. A row with a NULL
                                    ' VALID (never checked) shows the label as not checked, so that
                                    ' its click starts the check. Any other value is passed to
                                    ' SetTAJCheckRes.
                                    If TAJValid IsNot Nothing Then
                                        TAJCheckConsole.SetTAJCheckRes(nForm, "OEPFINA", If(IsDBNull(TAJValid), -1, TAJValid))
                                    Else
                                        pPanel = nForm.FindPanel("OEPFINA")
                                        If pPanel IsNot Nothing Then
                                            pPanel.HideControl("_TAJELL")
                                        End If
                                    End If
                                    TAJCheckConsole.ShowTAJStatus(tajNo, nForm, "GYOGYSZERELES")
                                    ' NAPLOSORSZAM is read before the panel fields are written,
                                    ' and it later forms the caption.
                                    fVersion = dPanel.GetControlValue("NAPLOSORSZAM")
                                    dPanel.SetControlValue("REGISZTERSZAM", regID)
                                    dPanel.SetControlValue("_BETEG_ADATAI", patName)
                                    dPanel.SetControlValue("_RENDELES", NucleusApp.GetRendeles(ExtraID))
                                    dPanel.SetControlValue("_TAJ", tajNo)
                                    If EESZTForcedUse Then
                                        dPanel.HideControl("_EKAT", False)
                                    End If
                                    VizsgalatiLap.SetEESZTStatus(RecID, dPanel)
                                    ' Reads back, as VizsgalatiLap, the content set at the start
                                    ' of this branch.
                                    vLap2 = nForm.Content
                                    pPanel = nForm.FindPanel("GYOGYSZERELES")
                                    If pPanel IsNot Nothing Then
                                        ' Load the list of all medicines
                                        vLap2.LoadAllGyogyszerLista(pPanel.GetControl("_ALL_GYOGYSZEREK"), RecID)
                                        vLap2.LoadAkutGyogyszerLista(pPanel.GetControl("_AKT_GYOGYSZ"))
                                        If vLap2.GyAllergiak <> "" Then
                                            pPanel.HideControl("_GYOGYSZALLERG", False)
                                        End If
                                    End If
                                    dPanel = nForm.FindPanel("DOKUMENTUMOK")
                                    If dPanel IsNot Nothing Then
                                        vLap2.LoadDokumentumok(CType(dPanel.GetControl("_DOKUMENTUMOK"), nedTableView), "A vizs")
                                        dPanel.RecordRoot = RootID
                                        dPanel.RecordParent = RecID
                                    End If

                                    ' The caption is the patient name, then " : ", then the
                                    ' NAPLOSORSZAM value.
                                    nForm.Text = String.Format("{0} : {1}", patName, fVersion)
                                    nForm.Refresh()
                                End If
                                ' OENOLIST is refreshed whether or not ELLATASNAPLO was found.
                                dPanel = nForm.FindPanel("VIZSGADATOK")
                                If dPanel IsNot Nothing Then
                                    UpdateOenoPontok(dPanel.GetControl("OENOLIST"))
                                End If
                            End If
                            ' PATO1 gets a VizsgalatiLap, and its LELET TXControl is rooted at
                            ' this record. FIZIO1 gets a Fizio, which the shared With block below
                            ' casts to VizsgalatiLap.
                            If (dokTitle = "PATO1") Or (dokTitle = "FIZIO1") Then
                                dPanel = nForm.FindPanel("ESETNAPLO")
                                If dPanel IsNot Nothing Then
                                    If dokTitle = "PATO1" Then
                                        nForm.Content = New VizsgalatiLap(RecID, RootID)
                                        CType(nForm.FindPanel("CYTLELET").GetControl("LELET"), TXControl).Root = RecID
                                    Else
                                        nForm.Content = New Fizio(RecID, RootID)
                                    End If
                                    With CType(nForm.Content, VizsgalatiLap)
                                        Dim ExtraID As Integer = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ExtraID FROM Kartonok WHERE RecordID={0}", RecID))
                                        Dim regID As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey FROM Data WHERE ID={0}", RootID))
                                        Dim patName As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey FROM Data WHERE Root={0} AND RecordType='SzemAdatok'", RootID))
                                        Dim tajNo As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT TAJ FROM TAJ WHERE Root={0}", RootID))
                                        Dim fVersion As String
                                        fVersion = dPanel.GetControlValue("NAPLOSORSZAM")
                                        .EllInfoPanel = dPanel
                                        dPanel.SetControlValue("REGISZTERSZAM", regID)
                                        dPanel.SetControlValue("_BETEG_ADATAI", patName)
                                        dPanel.SetControlValue("_RENDELES", NucleusApp.GetRendeles(ExtraID))
                                        dPanel.SetControlValue("_TAJ", tajNo)
                                        If EESZTForcedUse Then
                                            dPanel.HideControl("_EKAT", False)
                                        End If
                                        VizsgalatiLap.SetEESZTStatus(RecID, dPanel)
                                        ' CSATOLMANYOK is used with no Nothing check, so these
                                        ' form types need that panel.
                                        dPanel = nForm.FindPanel("CSATOLMANYOK")
                                        .LoadDokumentumok(CType(dPanel.GetControl("_DOKUMENTUMOK"), nedTableView), "A vizs")
                                        dPanel.RecordRoot = RootID
                                        dPanel.RecordParent = RecID

                                        nForm.Text = String.Format("{0} : {1}", patName, fVersion)
                                        nForm.Refresh()
                                    End With
                                End If
                            End If
                        End If
                        ' SZURES1 and Nővérnapló sit outside the nForm IsNot Nothing block, so
                        ' each one tests nForm itself.
                        If (dokTitle = "SZURES1") AndAlso nForm IsNot Nothing Then
                            nForm.Content = New VizsgalatiLap(RecID, RootID)
                            dPanel = nForm.FindPanel("SZURNAPLO")
                            If dPanel IsNot Nothing Then
                                Dim regID As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & RootID)
                                Dim patName As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & RootID & " AND RecordType='SzemAdatok'")
                                Dim Szolgaltato As String = NucleusApp.SzolgaltatoAdatok.Azonosito & " - " & NucleusApp.SzolgaltatoAdatok.Rendeles
                                Dim fVersion As String

                                ' The screening caption uses SZURESSORSZAM where the other
                                ' branches use NAPLOSORSZAM.
                                fVersion = dPanel.GetControlValue("SZURESSORSZAM")
                                dPanel.SetControlValue("REGISZTERSZAM", regID)
                                dPanel.SetControlValue("_BETEG_ADATAI", patName)
                                dPanel = nForm.FindPanel("DOKUMENTUMOK")
                                CType(nForm.Content, VizsgalatiLap).LoadDokumentumok(CType(dPanel.GetControl("_DOKUMENTUMOK"), nedTableView), "A vizs")
                                dPanel.RecordRoot = RootID
                                dPanel.RecordParent = RecID

                                nForm.Text = patName & " : " & fVersion
                                nForm.Refresh()
                            End If
                            dPanel = nForm.FindPanel("AUDIOMETR")
                            If dPanel IsNot Nothing Then
                                Dim audLista As nedListView = CType(dPanel.GetControl("AUDADAT"), nedListView)
                                CType(audLista.AssignedCtl, Audiogramm).UpdateGraph(audLista)
                            End If
                        End If

                        ' Nővérnapló uses ApolasiLap content. Like VizsgalatiLap, it enables _BT1,
                        ' hides _BT2 and fills _TIME and the caption from the creation time.
                        If dokTitle = "Nővérnapló" AndAlso nForm IsNot Nothing Then
                            nForm.Content = New ApolasiLap(RecID, RootID)
                            nForm.ExtraID = RootID
                            dPanel = nForm.FindPanel("NOVERNAPLO")
                            If dPanel IsNot Nothing Then
                                Dim cPanasz As Control
                                Dim dt As DateTime

                                cPanasz = dPanel.GetControl("_BT1")
                                If cPanasz IsNot Nothing Then
                                    cPanasz.Enabled = True
                                End If
                                dt = CDate(NucleusApp.DBConn.RunScalarQry("SELECT Created FROM Data WHERE ID=" & RecID))
                                Dim patName As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & RootID & " AND RecordType='SzemAdatok'")
                                dPanel.SetControlValue("_BETEG_ADATAI", patName)
                                dPanel.HideControl("_BT2")
                                dPanel.SetControlValue("_TIME", dt.ToString("HH:mm"))
                                nForm.Text = patName & " : " & dt.ToString("yyyy.MM.dd HH:mm")

                                nForm.Refresh()
                            End If
                        End If

                        ' Initialized is called only on a launched form, after every branch has
                        ' filled it.
                        nForm?.Initialized()
                        Cursor.Current = Cursors.Arrow
                    End If
                End If
            ElseIf RecID < 0 Then
                ' A negative ID addresses Dokumentumok by its absolute value, so RecID -42 reads
                ' row 42. FormDataRecID becomes RootID, and ReportName selects the Config entry
                ' with an _AR suffix.
                RootID = NucleusApp.DBConn.RunScalarQry("SELECT FormDataRecID FROM Dokumentumok WHERE ID = " & -1 * RecID)
                dokTitle = NucleusApp.DBConn.RunScalarQry("SELECT ReportName FROM Dokumentumok WHERE ID = " & -1 * RecID)
                ftd = NucleusApp.DBConn.RunSqlToRow("SELECT ResourceName, Version FROM Config WHERE Configpar='" & Replace(dokTitle, "'", "''") & "_AR'")
                If ftd IsNot Nothing Then
                    ' The archive form is launched with zero root and record and marked
                    ' registered. PopulateArchiveForm then fills it from the stored form data
                    ' record.
                    nForm = NucleusApp.LaunchForm(ftd(0), ftd(1), 0, 0, True)
                    If nForm IsNot Nothing Then
                        OpenKarton = True
                        PopulateArchiveForm(nForm, RootID, nForm.TitleRecKey)
                    End If
                End If
            End If
        Else
            ' Restoring the window state also brings back a minimised form before it is raised.
            fKarton.WindowState = FormWindowState.Normal
            fKarton.BringToFront()
            OpenKarton = True
        End If
    End Function

    ''' <summary>
    ''' Fills the screening list, the cytology list and NGYINFO for patient root id. It shows _A2 in
    ''' VLapHDR when the cytology date is over 12 months old and _A1 when the IUD date is over 55
    ''' months old. Each panel is optional; ?. and Nothing checks skip any that are missing.
    ''' </summary>
    Private Sub OpenFemina(ByVal nForm As nedForm, ByVal id As Long, ByVal terhes As Boolean)
        Dim p1 As nedFormPanel
        Dim p2 As nedFormPanel
        Dim dt As DateTime
        ' Nullable because LV?.IsEmpty gives Nothing when the ONKOCYT list is missing.
        Dim datum As Nullable(Of Boolean)

        p1 = nForm.FindPanel("VLapHDR")
        p2 = nForm.FindPanel("ONKOCYT")

        Dim cMIds As Control = p2?.GetControl("MINTA")
        Dim LV As nedListView = p2?.FindListView("_ONKOCYT")

        nForm.FindPanel("SZURESEK")?.PopulateListview("_SZURV", NucleusApplication.CreateNGySzurList(id), "[Dátum] Desc")
        LV?.Populate(NucleusApplication.CreateOnkocytList(id), "[Dátum] Desc")
        ' A MINTA text of exactly 10 characters locks MINTA, UTMENS, ESZKOZ and _BT1 against
        ' further entry.
        If cMIds IsNot Nothing AndAlso cMIds.Text.Length = 10 Then
            p2.GetControl("MINTA").Enabled = False
            p2.GetControl("UTMENS").Enabled = False
            p2.GetControl("ESZKOZ").Enabled = False
            p2.GetControl("_BT1").Enabled = False
        End If

        ' When the list is empty, AndAlso stops before Items(0) and gives False. When the list is
        ' missing, the ?. chain passes Nothing to TryParse, which fails, so the result is also
        ' False. Otherwise the second column of the first row is parsed, which is the top row
        ' after sorting by [Dátum] descending.
        datum = (Not LV?.IsEmpty) AndAlso DateTime.TryParse(LV?.Items(0).SubItems(1).Text, dt)
        ' For example, an entry 13 months old falls before Today minus 12 months and shows _A2;
        ' one 11 months old does not.
        If datum AndAlso dt < Today.AddMonths(-12) Then
            p1?.HideControl("_A2", False)
        End If

        p2 = nForm.FindPanel("NGYINFO")
        If p2 IsNot Nothing Then
            Dim SI As Object()
            Dim nts As DateTime
            ' When RecordKey of the NgyStat row parses as a date, it fills UTMENS. The XML then
            ' fills the panel, and TERHS is set afterwards so the terhes argument overrides any
            ' stored value.
            SI = NucleusApp.DBConn.RunSqlToRow($"SELECT RecordKey,[XML] FROM Data WHERE Root={id} AND RecordType='NgyStat'")
            If SI IsNot Nothing Then
                If DateTime.TryParse(SI(0), nts) Then
                    p2.SetControlValue("UTMENS", nts.ToString("yyyy.MM.dd"))
                End If
                p2.PopulatePanel(SI(1))
                DirectCast(p2.GetControl("TERHS"), CheckBox).Checked = terhes
            End If
            ' For example, an IUDDatum 56 months ago falls before Today minus 55 months and shows
            ' _A1. Unparsable dates show nothing.
            If p2.GetControlValue("ANTCP") = "IUD" Then
                If DateTime.TryParse(p2.GetControlValue("IUDDatum"), dt) Then
                    If dt < Today.AddMonths(-55) Then
                        p1?.HideControl("_A1", False)
                    End If
                End If
            End If
        End If
    End Sub

End Class
