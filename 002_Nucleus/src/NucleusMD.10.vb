' Builds and opens patient care forms on the main NucleusMD class: the examination sheet,
' PATO1/FIZIO1 cases and care records, plus a combined screening summary document and a drug
' export certificate. Each opener follows the same order: check permissions or an existing record,
' launch the form, attach a Kartonok content object, fill the info panel from database lookups,
' then call Initialized and Refresh. SelectDoctor stores RepresentedOrvos, which UjEset later
' reads to pre-fill the countersigning doctor. The doctor code that UjVizsgalatiLap writes into
' ORVKOD is what UjMgrSzures later matches against Orvos records to print the doctor name.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports DevComponents.DotNetBar
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.Common.TestingCode
Imports telroZo.Nucleus.Common.DataModel
Imports System.IO
Imports telroZo.Nucleus.Common.XmlFunctions
Imports telroZo.Nucleus.Common.DataModel.Kartonok

Partial Public Class NucleusMD

    ''' <summary>
    ''' Collects the patient's examination sheets opened in the last 14 days (today included) whose
    ''' XML has _ELL_TIP="5", lets the user tick some of them, and writes one RTF summary with a
    ''' section per ticked sheet.
    ''' </summary>
    Friend Sub UjMgrSzures(root As Long)
        Dim chk As New CheckBoxDlg

        'Subselect group number lists
        Dim dt As DataTable = NucleusApp.DBConn.RunSqlToTable(
            "SELECT D.ID, D.RecordKey, D.XML FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID AND K.Type='VizsgalatiLap' AND K.Root=" & root.ToString & " AND K.DateOpen BETWEEN '" & Today.AddDays(-14).ToString("yyyyMMdd") & "' AND '" & Today.ToString("yyyyMMdd") & "' WHERE D.XML Like '%_ELL_TIP=""5""%' ORDER BY D.ID"
        )

        ' vizslist holds the labels shown in the dialog and rootlist the matching Data IDs, index
        ' for index, so position i in both refers to the same sheet.
        Dim vizslist As New List(Of String)
        Dim rootlist As New List(Of Long)
        Dim nev As String
        Dim selidx As Integer
        ' The dialog result is read as a bit mask. Bit 0 stands for list item 0, bit 1 for item 1,
        ' and so on; groupbit walks through these bits.
        Dim groupbit As Integer = 1

        If Not dt Is Nothing Then
            For Each row As DataRow In dt.Rows
                ' The doctor is found by matching Orvos RecordKeys that start with the sheet's
                ' ORVKOD. Quotes are doubled so the code can sit inside the SQL literal. Substring
                ' from position 6 drops the first five characters of the key.
                nev = NucleusApp.DBConn.RunScalarQry("SELECT Substring(RecordKey,6,100) FROM Data WHERE RecordType='Orvos' AND RecordKey Like '" & GetXMLAttribute(CStr(row(2)), "ORVKOD").Replace("'", "''") & "%'")
                vizslist.Add(row(1) & nev)
                rootlist.Add(CLng(row(0)))
            Next

            ' The value returned here is the combined bit mask of the ticked items, for example 5
            ' (binary 101) for items 0 and 2. When the query returns no table the dialog is not
            ' shown and selidx stays 0, so no exam section is added later.
            selidx = chk.ShowDialog("Komplex szűrés lelet", "Válassza ki a leleten szerepeltetendő vizsgálatokat:", NucleusApp.GUI.DPIScale, False, vizslist.ToArray)
            chk.Dispose()
            dt.Clear()
            dt.Dispose()
        End If
        chk.Dispose()

        If selidx >= 0 Then
            ' The document is checked with Loaded before any property is set. When it did not load
            ' it is disposed and the method ends without output.
            Dim doc As New RTFDocument(NucleusApp.GUI.DPIScale, False, False, AddressOf CallBack)
            Dim okornev As String

            Dim p As DataModel.Person = DataModel.Person.GetPerson(root, True)

            If Not doc.Loaded Then
                doc.Dispose()
                Return
            End If

            doc.DocumentType = "Egyéb dokumentum"
            doc.DocumentTitle = "Szűrőprogrami összefoglaló szakvélemény"
            doc.RootID = root
            ' The document is shown before the template is loaded. The header cells are then
            ' filled from the embedded SIMPLEDOC1.rtf resource and the patient record.
            doc.Show()

            doc.LogoFile = NucleusApp.AppConfig.Logo
            doc.LoadTemplate(New StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.SIMPLEDOC1.rtf")))
            doc.ShowLogo()

            doc.AddCellText(1, 1, 1, "Szűrőprogrami összefoglaló szakvélemény")
            doc.AddCellText(2, 1, 2, p.Nev)
            doc.AddCellText(2, 2, 2, p.SzulIdo)
            doc.AddCellText(2, 3, 2, p.AnyjaNeve)
            doc.AddCellText(3, 1, 2, p.AllLakcim)
            ' TAJ is printed in the format produced by ToTaj11.
            doc.AddCellText(4, 1, 2, DataModel.Base.TAJ.ToTaj11(p.TAJ))

            For i As Integer = 0 To vizslist.Count - 1
                ' A non-zero And result counts as True. With selidx = 5, i = 0 (groupbit 1) and i
                ' = 2 (groupbit 4) are included, and i = 1 (groupbit 2) is skipped.
                If selidx And groupbit Then
                    ' The examination list and the opinion come from the Vizsgalat and Diagnozis
                    ' records whose Root is the sheet's Data ID, not the patient ID.
                    Dim k As String = GetXMLAttribute(NucleusApp.DBConn.GetDataXML("RecordType='Vizsgalat' AND Root = " & rootlist(i).ToString), "VIZSGALATOK")
                    Dim d As String = GetXMLAttribute(NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' AND Root = " & rootlist(i).ToString), "ORVOSIVELEMENY")
                    ' The doctor name is taken from the dialog label by dropping its first 12
                    ' characters.
                    okornev = vizslist(i).Substring(12)
                    Dim d1 As Date
                    ' The section's exam time is the LastUpdated value of the sheet's Data row.
                    d1 = CDate(NucleusApp.DBConn.RunScalarQry("SELECT LastUpdated FROM Data WHERE ID=" & rootlist(i).ToString))

                    doc.AddText(vbCrLf & vbCrLf & "Vizsgálat ideje: " & d1.ToString("yyyy.MM.dd HH:mm") & vbCrLf, RTFDocument.FontStyle.Heading3, True)
                    doc.AddText("Vizsgálatok: " & vbCrLf, RTFDocument.FontStyle.Heading4, True)
                    doc.AddText(k, RTFDocument.FontStyle.Normal, True)
                    doc.AddText(vbCrLf & "Vélemény: " & vbCrLf, RTFDocument.FontStyle.Heading4, True)
                    doc.AddText(d, RTFDocument.FontStyle.Normal, True)
                    doc.AddText(vbCrLf & vbTab & vbTab & vbTab & "Vizsgálatot végezte:" & vbCrLf, RTFDocument.FontStyle.Normal, True)
                    doc.AddText(vbTab & vbTab & vbTab & vbTab & vbTab & okornev & vbCrLf & vbCrLf, RTFDocument.FontStyle.Normal, True)
                End If
                ' groupbit doubles on every item, ticked or not, so it stays aligned with index i.
                groupbit *= 2
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens a new PATO1 or FIZIO1 case form for the patient. Returns the form, or Nothing when an
    ''' open FIZIO1 case is reused, the configured version is 0, or the launch fails.
    ''' </summary>
    Friend Function UjEset(ID As Long, ellType As String, Optional ebeut As String = Nothing) As nedForm
        ' AndAlso binds tighter than OrElse, so this reads as (PATO1 and Szakmakod not "5402") or
        ' (FIZIO1 and Szakmakod not starting with "57"). In testing mode the warning is shown but
        ' the method goes on.
        If ellType = "PATO1" AndAlso NucleusApp.SzolgaltatoAdatok.Szakmakod <> "5402" OrElse ellType = "FIZIO1" AndAlso Not NucleusApp.SzolgaltatoAdatok.Szakmakod.StartsWith("57") Then
            NucleusApplication.ShowWarrning("Ez a szervezeti egység ezt az ellátás típust nem használhatja!", Nothing)
            If Not Testing Then Return Nothing
        End If

        If ellType = "FIZIO1" Then
            ' A FIZIO1 patient with an already open case gets that case opened instead of a new
            ' one.
            Dim c = NucleusApp.GetOpenCase(ID, ellType)
            If c > 0 Then
                OpenKarton(c)
                Return Nothing
            End If
        End If

        Dim sForm As nedForm = Nothing
        Dim cp As New NucleusApplication.ConfigPar(ellType)

        ' The resource and version come from the configuration entry named after ellType. A
        ' version of 0 or less means no form is launched and Nothing is returned.
        If cp.Version > 0 Then
            sForm = NucleusApp.LaunchForm(cp.Resource, cp.Version, ID)
            If Not sForm Is Nothing Then
                If ellType = "PATO1" Then
                    ' Only PATO1 content carries the EBEUID referral ID; other types get Fizio
                    ' content.
                    sForm.Content = New Kartonok.VizsgalatiLap(0, ID) With {.EBEUID = ebeut}
                Else
                    sForm.Content = New Kartonok.Fizio(0, ID)
                End If

                Dim sControl As nedFormPanel
                sControl = sForm.FindPanel("ESETNAPLO")
                If Not sControl Is Nothing Then
                    ' The form content is read back as a VizsgalatiLap so the info panel can be
                    ' attached to it.
                    Dim vlap As VizsgalatiLap = sForm.Content

                    'Kitöltési segítség
                    Dim REGISZTERSZAM As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE ID={ID}"))
                    Dim BETAD As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={ID} AND RecordType='SzemAdatok'"))
                    Dim _RENDELES = $"{NucleusApp.SzolgaltatoAdatok.Azonosito} - {NucleusApp.SzolgaltatoAdatok.Rendeles}"

                    vlap.EllInfoPanel = sControl
                    sControl.SetControlValue("REGISZTERSZAM", REGISZTERSZAM)
                    sControl.SetControlValue("_BETEG_ADATAI", BETAD)
                    sControl.SetControlValue("_RENDELES", _RENDELES)

                    sForm.Text = BETAD
                    sForm.Initialized()
                    sForm.Refresh()
                End If

                ' For level 3 users the form is pre-filled even when no ESETNAPLO panel exists.
                ' PATO1 gets the user's name and the countersigner matching RepresentedOrvos from
                ' the Ellenjegyzők list; other types get the user's ID in TERAP.
                If NucleusApp.LoggedInUser.UserLevel = 3 Then
                    If ellType = "PATO1" Then
                        sForm.SetControlValue("VIZSGADATOK", "CYTOLOG", NucleusApp.LoggedInUser.Nev)
                        sForm.SetControlValue("VIZSGADATOK", "LELETEZO", Sablonok.GetListCodedItem("Ellenjegyzők", NucleusApp.LoggedInUser.RepresentedOrvos))
                    Else
                        sForm.SetControlValue("VIZSGALATOK", "TERAP", NucleusApp.LoggedInUser.Azonosito)
                    End If
                End If
            End If
        End If

        Return sForm
    End Function

    ''' <summary>
    ''' bekuldo must split on "|" into exactly two parts, institution then doctor, for example "A|B"
    ''' gives BEKINT = A and BEKORV = B. With any other count, or without a VIZSGADATOK panel,
    ''' nothing is set.
    ''' </summary>
    Private Sub SetCytoBeutData(form As nedForm, bekuldo As String, keroadat As String)
        Dim Vcontrol = form.FindPanel("VIZSGADATOK")
        Dim bekuld_items = bekuldo.Split("|"c)
        If Not Vcontrol Is Nothing AndAlso bekuld_items.Length = 2 Then
            ' The full request text is kept in the panel's Tag, and the smear number and sampling
            ' data are pulled out of it.
            Vcontrol.Tag = keroadat
            Vcontrol.SetControlValue("BEKINT", bekuld_items(0))
            Vcontrol.SetControlValue("BEKORV", bekuld_items(1))
            Vcontrol.SetControlValue("KENETSZ", NucleusApplication.GetTextDataPart(keroadat, "Kenetszám"))
            Vcontrol.SetControlValue("MINTADAT", NucleusApplication.GetTextDataPart(keroadat, "Mintavétel"))
        End If
    End Sub


    ''' <summary>
    ''' Lets a level 3 user pick the countersigning doctor they work for. Other levels are left
    ''' untouched.
    ''' </summary>
    Friend Sub SelectDoctor()
        If NucleusApp.LoggedInUser.UserLevel = 3 Then
            Using StartUpDlg As New ValasztasDlg
                Dim EllJegyz As String() = NucleusApp.DBConn.RunSqlToList("SELECT Code+' - '+Value FROM Lists WHERE Name='Ellenjegyzők'").ToArray
                ' The dialog returns a 1-based choice, so 1 means EllJegyz(0). A value of 0 or
                ' less clears the choice, and the menu then shows "-".
                Dim szin As Integer = StartUpDlg.ShowDialog("Közreműködő orvos", NucleusApp.GUI.DPIScale, EllJegyz)
                Dim ejegyz As String = "-"
                If szin > 0 Then
                    ejegyz = EllJegyz(szin - 1)
                    ' Entries look like "Code - Value". The first five characters are stored,
                    ' which is the whole code when codes have five characters.
                    NucleusApp.LoggedInUser.RepresentedOrvos = ejegyz.Substring(0, 5)
                Else
                    NucleusApp.LoggedInUser.RepresentedOrvos = ""
                End If
                MainMenu.SetNoverInfo(NucleusApp.LoggedInUser.Nev, ejegyz)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Opens a care record form for the patient with a VizsgalatiLap content. Setup runs only when
    ''' the ELLATASNAPLO panel exists; without it Initialized and Refresh are not called.
    ''' </summary>
    Friend Sub UjEllatas(ID As Long, ellType As String, Optional ebeut As String = Nothing)
        Dim sControl As nedFormPanel
        Dim sForm As nedForm
        Dim cp As New NucleusApplication.ConfigPar(ellType)

        If cp.Version > 0 Then
            sForm = NucleusApp.LaunchForm(cp.Resource, cp.Version, ID)
            If Not sForm Is Nothing Then
                Dim csp As New Kartonok.VizsgalatiLap(0, ID)
                sForm.Content = csp
                csp.EBEUID = ebeut

                sControl = sForm.FindPanel("ELLATASNAPLO")
                If Not sControl Is Nothing Then
                    csp.EllInfoPanel = sControl

                    ' The OEPFIN control is shown only for practices with a non-empty
                    ' OJOTE_<Praxis> setting. OEPFINA is hidden in every case.
                    If Not NucleusApp.DBConn.GetConfig($"OJOTE_{NucleusApp.LoggedInUser.Praxis}").Length = 0 Then
                        sControl.HideControl("OEPFIN", False)
                    End If
                    sForm.HideControl("OEPFINA", True)
                    ' The EESZT box is shown and pre-ticked only when EESZT is enabled and its use
                    ' is not forced.
                    If EESZTFunctions.EESZTEnabled() AndAlso Not EESZTForcedUse Then
                        sControl.SetControlValue("_EESZT", True)
                        sControl.HideControl("_EESZT", False)
                    End If

                    'Kitöltési segítség
                    Dim REGISZTERSZAM As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & ID))
                    Dim BETAD As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID & " AND RecordType='SzemAdatok'"))
                    Dim _TAJ = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT TAJ FROM TAJ WHERE Root={ID}"))
                    Dim _RENDELES = NucleusApp.SzolgaltatoAdatok.Azonosito & " - " & NucleusApp.SzolgaltatoAdatok.Rendeles
                    sControl.SetControlValue("REGISZTERSZAM", REGISZTERSZAM)
                    sControl.SetControlValue("_BETEG_ADATAI", BETAD)
                    sControl.SetControlValue("_RENDELES", _RENDELES)
                    sControl.SetControlValue("_TAJ", _TAJ)
                    If NucleusApp.LoggedInUser.UserLevel = 1 Then
                        sControl.SetControlValue("FELVORV", OrvosAdatok.PecsetSzam & " - " & OrvosAdatok.Nev)
                    End If
                    sForm.Text = BETAD

                    ' The TAJ status is shown on both the medication panel and the OEPFINA panel.
                    TAJCheckConsole.ShowTAJStatus(_TAJ, sForm, "GYOGYSZERELES")
                    TAJCheckConsole.ShowTAJStatus(_TAJ, sForm, "OEPFINA")

                    ' sControl is reused for the following panels, so the info panel must be fully
                    ' filled before this point.
                    sControl = sForm.FindPanel("GYOGYSZERELES")
                    If Not sControl Is Nothing Then
                        Dim aLista = NucleusApp.DBConn.GetDataXML($"Root={ID} AND RecordType='Allergiak'")
                        ' The drug-allergy warning is shown when the first formatted allergy item
                        ' is not empty.
                        If GetXMLListFirstItemFormatted(aLista, "GYOGYSZ_ALLERGIAK", "{0}", {"Gyógyszerallergiák"}) <> "" Then
                            sControl.HideControl("_GYOGYSZALLERG", False)
                        End If
                        csp.LoadAkutGyogyszerLista(sControl.GetControl("_AKT_GYOGYSZ", False))
                    End If
                    sControl = sForm.FindPanel("DOKUMENTUMOK")
                    If Not sControl Is Nothing Then
                        csp.LoadDokumentumok(sControl.GetControl("_DOKUMENTUMOK", False), "A vizs")
                    End If

                    sForm.Initialized()
                    sForm.Refresh()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Level checks run before the restriction check, so at most one warning is shown. Users above
    ''' level 2 are blocked unless Szakmakod is "5304", and restricted access blocks everyone.
    ''' </summary>
    Friend Function CheckVLAPPermissions() As Boolean
        If NucleusApp.LoggedInUser.UserLevel > 2 AndAlso NucleusApp.SzolgaltatoAdatok.Szakmakod <> "5304" Then
            NucleusApplication.ShowWarrning("Alacsony jogosultság", "Az új vizsgálati lap nyitásához orvos jogosultság szükséges!", Nothing)
            Return False
        ElseIf NucleusApp.Restricted Then
            NucleusApplication.ShowWarrning("Korlátozott felhasználás", "A rendszerhez való hozzáférése korlátozásra került! Nem lehet új vizsgálati lapot nyittani!", Nothing)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Opens a new examination sheet after the permission check. It first offers to reuse a sheet
    ''' already opened today for the same patient.
    ''' </summary>
    Friend Sub UjVizsgalatiLap(ID As Long, Optional ebeut As String = Nothing, Optional extazon As String = Nothing)
        If Not CheckVLAPPermissions() Then Return

        Dim sControl As nedFormPanel
        Dim sForm As nedForm

        ' Max returns DBNull when the patient has no sheet dated today. Otherwise Yes opens the
        ' latest one, Cancel aborts, and No continues to a new sheet.
        Dim ExklT = NucleusApp.DBConn.RunScalarQry("SELECT Max(RecordID) FROM Kartonok WHERE Type='Vizsgalatilap' AND DateOpen='" & Today.ToString("yyyyMMdd") & "' AND ROOT=" & ID)
        If Not IsDBNull(ExklT) Then
            Select Case MsgBox("Ennek a betegnek ma már lett vizsgálati lap nyitva." & vbCrLf & "Megnyitja a beteg mai utolsó vizsgálati lapját, vagy új vizsgálati lapot kezd?" & vbCrLf & "(Igen: a mai utolsó karton megnyitása, Nem: új vizsgálati lap kezdése)", MsgBoxStyle.YesNoCancel, "Új vizsgálat")
                Case MsgBoxResult.Yes
                    OpenKarton(CLng(ExklT))
                    Return
                Case MsgBoxResult.Cancel
                    Return
            End Select
        End If

        ' The sheet uses the application's VizsgLapName and VizsgLapVersion instead of a ConfigPar
        ' entry.
        sForm = NucleusApp.LaunchForm(NucleusApp.VizsgLapName, NucleusApp.VizsgLapVersion, ID)
        If Not sForm Is Nothing Then
            Dim csp As New Kartonok.VizsgalatiLap(0, ID)
            ' Pregnancy is read once and used later for both the care type and the diagnosis.
            Dim terhes As Boolean = DataModel.Person.Terhes(ID)
            sForm.Content = csp
            csp.EBEUID = ebeut
            sControl = sForm.FindPanel("BETEGFORGNAPLO")
            If Not sControl Is Nothing Then
                csp.EllInfoPanel = sControl

                Dim REGISZTERSZAM As String = NucleusApp.DBConn.GetRecordKey(ID)
                ' SetHeader fills the VLapHDR panel and returns the patient text used for the
                ' panel field and the window title.
                Dim BETAD As String = csp.SetHeader(ID, REGISZTERSZAM, Nothing, Nothing, sForm.FindPanel("VLapHDR"))
                Dim _RENDELES = NucleusApp.SzolgaltatoAdatok.Azonosito & " - " & NucleusApp.SzolgaltatoAdatok.Rendeles
                If Behivo.Length > 0 Then
                    sForm.HideControl("_PACCALL", False)
                End If

                sControl.SetControlValue("REGISZTERSZAM", REGISZTERSZAM)
                sControl.SetControlValue("_BETEG_ADATAI", BETAD)
                sControl.SetControlValue("_RENDELES", _RENDELES)
                If Not String.IsNullOrEmpty(extazon) Then
                    sControl.SetControlValue("EAZON", extazon)
                End If

                ' The ORVKOD source depends on the user level. For levels other than 1, 2 or 3
                ' ORVKOD stays empty, and UjMgrSzures then cannot match a doctor.
                Select Case NucleusApp.LoggedInUser.UserLevel
                    Case 1
                        sControl.SetControlValue("ORVKOD", OrvosAdatok.PecsetSzam)
                    Case 2
                        sControl.SetControlValue("ORVKOD", NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam)
                    Case 3
                        sControl.SetControlValue("ORVKOD", NucleusApp.LoggedInUser.Azonosito)
                End Select
                If EESZTFunctions.EESZTEnabled() AndAlso Not EESZTForcedUse Then
                    sControl.SetControlValue("_EESZT", True)
                    sControl.HideControl("_EESZT", False)
                End If

                TAJCheckConsole.ShowTAJStatus(csp.PersonalData.TAJ, sForm, "GYOGYSZERELES")

                If NucleusApp.IsFemina Then
                    OpenFemina(sForm, ID, terhes)
                    ' Femina sheets get ELL_TIP F3 when the patient is pregnant and F1 otherwise.
                    ' Pregnant patients also get Z3210 with the week calculated from VARHSZUL.
                    sControl.SetComboValue("ELL_TIP", IIf(terhes, "F3", "F1"))
                    If terhes Then
                        NucleusApplication.AddBNOToDiagList(sForm, "Z3210", $"Grav.s. {NucleusApplication.CalcTerhHet(sForm.GetControlValue("TERHGOND", "VARHSZUL"))}.")
                    End If
                End If

                sForm.Text = BETAD

                Dim allergias = NucleusApp.DBConn.GetDataXML(ID, "Allergiak")
                Dim allergiastxt As String = GetXMLListFirstItemFormatted(allergias, "GYOGYSZ_ALLERGIAK", "{0}", {"Gyógyszerallergiák"})

                sControl = sForm.FindPanel("GYOGYSZERELES")
                If Not sControl Is Nothing Then
                    If allergiastxt.Length > 0 Then
                        sControl.HideControl("_GYOGYSZALLERG", False)
                    End If
                    csp.LoadAllGyogyszerLista(sControl.GetControl("_ALL_GYOGYSZEREK"))
                    csp.LoadAkutGyogyszerLista(sControl.GetControl("_AKT_GYOGYSZ", False))
                End If

                sControl = sForm.FindPanel("DOKUMENTUMOK")
                If Not sControl Is Nothing Then
                    csp.LoadDokumentumok(sControl.GetControl("_DOKUMENTUMOK", False), "A vizs")
                End If

                ' The null-conditional call leaves StatusRtfCtl as Nothing when the VIZSGALATOK
                ' panel is missing.
                csp.StatusRtfCtl = CType(sForm.FindPanel("VIZSGALATOK")?.GetControl("NGYVIZSG"), nedFormattedTextBox)

                sForm.Initialized()
                sForm.Refresh()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reloads both medication lists of the sheet that owns the panel. This assumes that form's
    ''' content is a VizsgalatiLap.
    ''' </summary>
    Private Sub UpdateGyogyszerLists(oPanel As nedFormPanel)
        Dim oForm As nedForm = CType(oPanel.FindForm(), nedForm)
        UpdateAllGyogyszerList(CType(oForm.Content, Kartonok.VizsgalatiLap), oForm.RecID)
        UpdateAkutGyogyszerList(CType(oForm.Content, Kartonok.VizsgalatiLap))
    End Sub

    ''' <summary>
    ''' Prints one export certificate page for each ticked drug of the patient. Nothing is printed
    ''' when the dialog is cancelled or no drug is ticked.
    ''' </summary>
    Private Sub PrintGyKivEng(RootID As Long)
        Dim dt As DataTable = Person.AllGyogyszerList(RootID)
        Dim GyKivIg As String

        If Not dt Is Nothing Then
            Dim igDlg As New PanelDialog("Gyógyszer kiviteli igazolás nyomtatása", "GyKivIg", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
            Dim g As nedListView = igDlg.GetDialogPanel().GetControl("GYLIST")
            For Each aRow As DataRow In dt.Rows
                ' Six columns are filled; the fourth is left empty, and its SubItems(3) later goes
                ' into HATO_MENNY.
                g.Items.Add(New ListViewItem(New String() {CStr(aRow("GYNEV")), CStr(aRow("GYFORMA")), CStr(aRow("ATCNEV")), "", CStr(aRow("ADAG")), CStr(aRow("DDD"))}))
            Next

            igDlg.StartPosition = FormStartPosition.CenterScreen
            If igDlg.ShowDialog() = DialogResult.OK Then
                If g.CheckedItems.Count > 0 Then
                    ' The eleven field names match FormData indexes 0 to 10. Indexes 3 to 8 are
                    ' per-drug columns, and the rest come from the dialog.
                    Dim FormFields As New List(Of String) From {"Form.IGAZOLV", "Form.IDOTART", "Form.ERV", "Form.List.GYSZER", "Form.List.GYFORMA", "Form.List.HATO", "Form.List.HATO_MENNY", "Form.List.DOZIS", "Form.List.HATO_OSSZ", "Form.RENDIDO", "Form.MEGJEGYZES"}
                    Dim FormData As String()


                    Dim igReport = NewReport(RootID, "GyKivIg")
                    ' The blank template RTF is saved before any field is filled, so every extra
                    ' page starts from an unfilled copy.
                    GyKivIg = CType(igReport.GetReportElement("TEXT"), RichTextBox).Rtf

                    ' ReDim with upper bound 10 gives the 11 slots that FormFields needs.
                    ReDim FormData(10)
                    FormData(0) = igDlg.GetDialogPanel().GetControlValue("IGSZAM")
                    FormData(1) = igDlg.GetDialogPanel().GetControlValue("IDOTART")
                    FormData(2) = igDlg.GetDialogPanel().GetControlValue("ERV")
                    FormData(9) = igDlg.GetDialogPanel().GetControlValue("RENDIDO")
                    FormData(10) = igDlg.GetDialogPanel().GetControlValue("MEGJEGYZES")

                    For i As Integer = 0 To g.CheckedItems.Count - 1
                        ' The first drug uses the report's existing page. Each later drug adds a
                        ' page, so three ticked drugs fill pages 0, 1 and 2 through
                        ' PopulateFormFields(i, ...).
                        If i > 0 Then
                            CType(igReport.AddNewEmptyPage(), RichTextBox).Rtf = GyKivIg
                        End If

                        FormData(3) = g.CheckedItems(i).SubItems(0).Text
                        FormData(4) = g.CheckedItems(i).SubItems(1).Text
                        FormData(5) = g.CheckedItems(i).SubItems(2).Text
                        FormData(6) = g.CheckedItems(i).SubItems(3).Text
                        FormData(7) = g.CheckedItems(i).SubItems(4).Text
                        FormData(8) = g.CheckedItems(i).SubItems(5).Text

                        igReport.PopulateFormFields(i, FormFields, FormData)
                    Next

                    FormFields.Clear()
                End If
            End If

            igDlg.Dispose()
            dt.Clear()
            dt.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Opens the dialog for marking wrong prescriptions on the form's record, then reloads both
    ''' medication lists whatever the dialog result was.
    ''' </summary>
    Private Sub MarkWrongRecepts(oPanel As nedFormPanel)
        Dim oForm As nedForm = CType(oPanel.FindForm(), nedForm)
        Dim WrongDlg As New MarkWrong(oForm.RecID, True)

        WrongDlg.ShowDialog()
        WrongDlg.Dispose()
        UpdateAllGyogyszerList(CType(oForm.Content, Kartonok.VizsgalatiLap), oForm.RecID)
        UpdateAkutGyogyszerList(CType(oForm.Content, Kartonok.VizsgalatiLap))
    End Sub

End Class
