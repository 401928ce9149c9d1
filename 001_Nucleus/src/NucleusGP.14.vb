' Maintains a patient's prescriptions and starts new nursing, small-lab and e-ordering entries for
' the partial NucleusGP class. UpdateRecept, OpenRecept and DelRecept read prescription XML from
' the Data table through the Receptek link table and wrap it in nedRecept. They then save it back
' in place, or as a new record when the original was already printed or sent, keeping the
' Gyogyszereles therapy history in step. After any change they refresh the form's drug lists
' through UpdateAllGyogyszerList or UpdateAkutGyogyszerList. The three Uj methods first look for
' today's latest entry of their type and let the user reopen it or launch a new configured form.
' All of them share the NucleusApp state: the DB connection, the logged-in user and the
' configuration.
Imports NucleusApplication = telroZo.Nucleus.NucleusApplication
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusGP


#Region "Gyogyszer feliras"

    ''' <summary>
    ''' Update recept(s) based or latest therapy history
    ''' </summary>
    ''' <param name="nForm">Vizsgalati lap</param>
    Private Sub UpdateRecept(nForm As nedForm, NaploSorszam As String)
        Dim LastVlap As Long
        Dim tRcptXML As String
        ' Counts the prescriptions whose content really changed; the total is reported in the
        ' closing message.
        Dim Icnt As Integer = 0

        ' Only the newest VizsgalatiLap of the patient may refresh prescriptions. For example, if
        ' the patient has sheets 100 and 120 and this form is 100, the user is warned and nothing
        ' changes.
        LastVlap = NucleusApp.DBConn.RunScalarQry($"SELECT MAX(RecordID) FROM Kartonok WHERE Root={nForm.ExtraID} AND Type='VizsgalatiLap'")
        If nForm.RecID <> LastVlap Then
            MsgBox("Ezt a funkciót csak a legutolsó vizsgálati lapról futtathatja!", vbExclamation, "Recept adatok módosítása")
            Return
        End If

        Dim Person As Person = DataModel.Person.GetPerson(nForm.ExtraID, True)
        ' Picks the patient's type 'A' prescriptions with Status 0 and no ToID. Of the columns,
        ' only DID (the Data row ID) and XML are used below.
        Dim dtRcptIDs As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT R.ID RID, D.ID DID, D.XML FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID " &
                                                                              "WHERE R.Root = " & nForm.ExtraID & " AND Type='A' AND Status = 0 AND ToID IS null")

        ' If the query returns Nothing, the loop is skipped, and the closing message still appears
        ' with a count of 0.
        If dtRcptIDs IsNot Nothing Then
            Dim PromptKgyTorles As Boolean = False
            Dim PromptKgyAdas As Boolean = False
            Dim OrvDateErv As Date
            Dim GysID As Long

            ' Decides the KGY mode once for all rows. With no certificate, removal is chosen
            ' without asking. With a parsable, past expiry date, the user is asked about removal.
            ' In every other case, including an expiry date that fails to parse, the user is asked
            ' about adding.
            If Person.KozgyogyIg Is Nothing Then
                PromptKgyTorles = True
            ElseIf Date.TryParse(Person.KozgyogyErv, OrvDateErv) AndAlso OrvDateErv < Today Then
                If MsgBox("A beteg közgyógyigazolványa lejárt. Akarja módosítani a recept jogcímeket, ahol szükséges?", vbYesNo, "Kérdés") = vbYes Then
                    PromptKgyTorles = True
                End If
            Else
                If MsgBox("A betegnek van érvényes közgyógyigazolványa. Akarja módosítani a recept jogcímeket, ahol lehetséges?", vbYesNo, "Kérdés") = vbYes Then
                    PromptKgyAdas = True
                End If
            End If

            Dim nRecept As nedRecept

            For Each RcptRow As DataRow In dtRcptIDs.Rows
                GysID = CLng(RcptRow("DID"))
                ' Rebuilds each prescription from its stored XML with zero IDs, dated today as
                ' yyyyMMdd and tagged with the given NaploSorszam.
                nRecept = New nedRecept(0, 0, 0, Nothing, RcptRow("XML"), Today.ToString("yyyyMMdd"), NaploSorszam, NucleusApp.PuphaDBDate)

                ' Takes a snapshot before SetHeader and the later edits, so the comparison below
                ' also catches a changed patient header.
                tRcptXML = nRecept.CreateXML()
                nRecept.SetHeader(Person, "1")

                ' Removal applies only where KGY is set. Adding applies only to JOGCIM ALT, 002 or
                ' 003, and only when IsKgyIrhato allows it for the TTT.
                If PromptKgyTorles AndAlso nRecept.IsKGYSet Then
                    nRecept.RemoveKGY()
                ElseIf PromptKgyAdas Then
                    If nRecept.JOGCIM = "ALT" OrElse nRecept.JOGCIM = "002" OrElse nRecept.JOGCIM = "003" Then
                        If Gyogyszer.IsKgyIrhato(NucleusApp.DBConn.DBClient, nRecept.TTT) Then
                            nRecept.AddKGY()
                        End If
                    End If
                End If
                ' The name and Latin text are refreshed only for a real drug code; an empty TTT or
                ' the magisztralis code is skipped.
                If nRecept.TTT.Length > 0 AndAlso nRecept.TTT <> nedRecept.MagisztralisTTT Then
                    nRecept.UpdateName(NucleusApp.DBConn.DBClient)
                    nRecept.UpdateLatinStr()
                End If
                ' The final CreateXML must run after the loading and the recalculation, so that
                ' DataXML holds every edit made above.
                nRecept.LoadGyogyszer(NucleusApp.DBConn.DBClient) 'Get latest gyogyszer data
                nRecept.CalcEllatottsag() 'Calculate ellatottsag based on current gyogyszer data
                nRecept.DataXML = nRecept.CreateXML() ' Update Data XML

                ' A row is saved and counted only if it has a drug name and its XML differs from
                ' the snapshot; unchanged rows are left alone.
                If Not String.IsNullOrEmpty(nRecept.GYOGYSZER_NEV) AndAlso nRecept.DataXML <> tRcptXML Then
                    Icnt += 1
                    ' Check printed/sent status
                    If Not Gyogyszereles.HasPrintedOrSent(GysID) Then
                        ' not printed/sent -> update record
                        NucleusApp.DBConn.RunSqlUpdtRecord(GysID, "Recept", 1, nRecept.CreateKey(), nForm.ExtraID, nForm.RecID, nRecept.DataXML)
                        ' Not yet printed or sent: the same Data row is overwritten, and the
                        ' therapy start is reset to this sheet with the new ELLATOTT_NAPOK.
                        Gyogyszereles.SetTherapyStart(GysID, nForm.RecID, nRecept.ELLATOTT_NAPOK)
                    Else
                        ' printed or sent -> update therapy history and create new therapy
                        Dim NewRcptID As Long = NucleusApp.DBConn.RunSqlAddRecord("Recept", 1, nRecept.CreateKey(), nForm.ExtraID, nForm.RecID, nRecept.DataXML)
                        ' Already printed: the old therapy is replaced only if the new record got
                        ' a positive ID. The old prescription is removed from this sheet, the new
                        ' one is registered and the old therapy is ended. If the insert fails, the
                        ' old record stays as it was.
                        If NewRcptID > 0 Then
                            Gyogyszereles.TorolGyogyszFelir(GysID, nForm.ExtraID, nForm.RecID)
                            Gyogyszereles.UjAllGyogyszer(NewRcptID, nForm.ExtraID, nForm.RecID, nRecept.ELLATOTT_NAPOK, Nothing)
                            Gyogyszereles.SetTherapyEnd(GysID, nForm.RecID)
                        End If
                    End If
                End If
            Next
            ' The drug list is refreshed once after the loop, not once per row.
            UpdateAllGyogyszerList(nForm.Content, nForm.RecID)
            dtRcptIDs.Clear()
            dtRcptIDs.Dispose()
        End If
        MsgBox(Icnt & " recept tartalma frissítésre került!", vbInformation, "Recept adatok módosítása")
    End Sub
    ''' <summary>
    ''' When sending, the EESZT check must pass first. Printing proceeds only if PreparePrinter
    ''' succeeds with the configured virtual printer settings.
    ''' </summary>
    Private Sub PrintRecept(sender As Object, send As Boolean, print As Boolean)
        If send AndAlso Not IsEESZTOK(True) Then Exit Sub
        Dim rpq = ReceptPrintQueue.RcptPrintQueue
        If rpq.PreparePrinter(NucleusApp.AppConfig.VPrinter.PrinterName, 2009, NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.BoldRecept,
                          NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY, NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize,
                          NucleusApp.GlobalOptions.PrintKabszCopy, NucleusApp.ReceptHeader, 1) Then
            ' The sender must be a nedFormPanel; any other object makes the cast throw.
            Dim nForm As nedForm = CType(sender, nedFormPanel).FindForm
            ' The print queue is started, and both drug lists refreshed, only when
            ' PrintOrSendRecept reports success.
            If EESZTFunctions.PrintOrSendRecept(nForm, rpq, Nothing, print, send, EESZT) Then
                rpq.StartPrinting()
                UpdateAllGyogyszerList(nForm.Content, nForm.RecID)
                UpdateAkutGyogyszerList(nForm.Content)
            End If
        End If
    End Sub

#Region "OpenRecept"


    ''' <summary>
    ''' Has two entry modes. With a panel as sender, ID is already the Data row ID. With sender
    ''' Nothing, ID is a Receptek ID and is resolved to its RecordID first.
    ''' </summary>
    Private Sub OpenRecept(sender As nedFormPanel, ID As Long, RCPType As String, Masolat As Boolean)
        Dim nForm As nedForm = Nothing
        Dim GrandVId As Long = ID
        If sender Is Nothing Then
            GrandVId = NucleusApp.DBConn.RunScalarQry($"SELECT RecordID FROM Receptek WHERE ID={ID}")
        End If
        ' Returns quietly when no XML exists for the resolved ID.
        Dim rcptXml As String = NucleusApp.DBConn.GetDataXML(GrandVId)
        If rcptXml Is Nothing Then
            Exit Sub
        End If
        Dim NewRecept As Boolean = False

        Dim VLapID As Long
        Dim RcptID As Long
        Dim NapSorsz As String
        Dim PlpDate As DateTime

        If sender IsNot Nothing Then
            nForm = CType(sender, nedFormPanel).FindForm
            ' From a panel, the visit sheet context comes from the open form. NapSorsz is read
            ' from the NAPLOSORSZAM control of the BETEGFORGNAPLO panel.
            NapSorsz = nForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
            VLapID = nForm.ExtraID
            RcptID = nForm.RecID
            If CType(sender, nedFormPanel).Name = "ALL.GYOGYSZEREK" Then NewRecept = False
        Else
            ' Without a form, the context comes from the Receptek row: Root, Parent, and the
            ' parent Data row's RecordKey used as NapSorsz.
            Dim dRow As Object() = NucleusApp.DBConn.RunSqlToRow($"SELECT R.Root, R.Parent,D.RecordKey FROM Receptek R INNER JOIN Data D On R.Parent=D.ID WHERE R.ID={ID}")
            VLapID = dRow(0)
            RcptID = dRow(1)
            NapSorsz = dRow(2)
        End If

        Dim Person As Person = DataModel.Person.GetPerson(VLapID, True)
        ' A copy is always opened as new and dated today. Assigning Nothing to the Long sets its
        ' ID to 0.
        If Masolat Then
            NewRecept = True
            PlpDate = Today
            GrandVId = Nothing
        Else
            ' Otherwise the prescription is treated as new only if it has not been printed or
            ' sent.
            NewRecept = Not Gyogyszereles.HasPrintedOrSent(GrandVId, PlpDate)
        End If
        Dim nRecept As New nedRecept(GrandVId, VLapID, RcptID, Nothing, rcptXml, PlpDate.ToString("yyyyMMdd"), NapSorsz, NucleusApp.PuphaDBDate) With {.RCPT_TYPE = RCPType}
        ' Only a new prescription gets the current patient header.
        If NewRecept Then nRecept.SetHeader(Person, "1")

        Dim RFrm As New nedReceptForm("Gyógyszer felírása", NucleusApp.GUI.DPIScale, NewRecept, nRecept, nForm, True)
        If NewRecept AndAlso nRecept.TTT <> "" AndAlso nRecept.TTT <> nedRecept.MagisztralisTTT Then
            nRecept.UpdateName(NucleusApp.DBConn.DBClient)
        End If


        RFrm.PopulateData()
        ' The doctor code is chosen the same way as elsewhere in this class: for UserLevel 3 the
        ' represented doctor, otherwise the user's own PecsetSzam.
        RFrm.Recept.LoadGyogyszer(Not NewRecept,
                                          Nothing, True,
                                          IIf(NucleusApp.LoggedInUser.UserLevel = 3, NucleusApp.LoggedInUser.RepresentedOrvos,
                                              NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam),
                                          True)
        RFrm.ShowWarnings()

        ' Each handler attached here is removed below after ShowRecept returns and before the form
        ' is disposed.
        AddHandler RFrm.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
        AddHandler RFrm.BNO_F1Pressed, AddressOf BNO_F1
        AddHandler RFrm.BNO_F2Pressed, AddressOf Recept_BNO_F2
        AddHandler RFrm.Save, AddressOf SaveRecept
        RFrm.ShowRecept()
        ' After the editor closes, the drug search window, if open, loses its link to the editor:
        ' the Receptre button is hidden and the target box cleared.
        If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
            CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).B_Receptre.Visible = False
            CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).TargetTB = Nothing
        End If
        RemoveHandler RFrm.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
        RemoveHandler RFrm.BNO_F1Pressed, AddressOf BNO_F1
        RemoveHandler RFrm.BNO_F2Pressed, AddressOf Recept_BNO_F2
        RemoveHandler RFrm.Save, AddressOf SaveRecept
        RFrm.Dispose()

    End Sub
#End Region
    ''' <summary>
    ''' Recept törlése
    ''' </summary>
    ''' <remarks>Törli a receptet, ha tartogatott; Statusa státuszú (azaz még nem küldött ki!)</remarks>
    Private Sub DelRecept(sender As nedFormPanel, ID As Long, RCPType As String)
        Dim nForm As nedForm = CType(sender, nedFormPanel).FindForm
        Dim recID As Long = nForm.RecID
        ' A prescription that has been printed or sent as an eRecept cannot be deleted; the user
        ' gets an error and nothing changes.
        If Gyogyszereles.HasPrintedOrSent(ID, recID) Then
            NucleusApplication.ShowError("Recept törlése",
                                         "A kiválasztott recept már nem törölhető, mert már ki lett nyomtatva vagy be lett küldve eReceptként!", nForm)
            Exit Sub
        End If

        If NucleusApplication.ShowYesNoQuestion("Recept törlése", "Biztos, hogy törölni akarja a kiválasztott receptet?", nForm) Then
            ' The prescription is first detached from this sheet's therapy records.
            Gyogyszereles.TorolGyogyszFelir(ID, nForm.ExtraID, recID)
            ' The rows are deleted only when no other reference remains: the Receptek rows, the
            ' Data row and the RS XmlData entry. A type 'A' prescription that is still referenced
            ' only has its therapy ended at this sheet.
            If Not Gyogyszereles.HasAnyReference(ID) Then
                NucleusApp.DBConn.RunSqlCmd($"DELETE FROM Receptek WHERE RecordID={ID}")
                DataModel.Data.Delete(ID)
                XmlData.Delete(NucleusApp.DBConn.DBClient, "RS", nForm.ExtraID, ID)
            ElseIf RCPType = "A" Then
                Gyogyszereles.SetTherapyEnd(ID, recID)
            End If
            ' Type 'A' refreshes the list of all drugs; any other type refreshes the acute drug
            ' list.
            If RCPType = "A" Then
                UpdateAllGyogyszerList(nForm.Content, recID)
            Else
                UpdateAkutGyogyszerList(nForm.Content)
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Új nővérnapló bejegyzés
    ''' </summary>
    ''' <param name="ID">A bejegyzett regiszterszám</param>
    Friend Sub UjNoverBejegyzes(ID As Long)
        Dim nKartonID As Object
        ' Looks for today's newest Nővérnapló entry of the patient by comparing DateOpen with
        ' today formatted as yyyyMMdd.
        nKartonID = NucleusApp.DBConn.RunScalarQry($"SELECT Max(RecordID) FROM Kartonok WHERE Type='Nővérnapló' AND DateOpen='{Today:yyyyMMdd}' AND ROOT={ID}")
        Dim VizsgalatiLapbaNyitListaSDuplaKlikk As Boolean = False
        ' MAX returns DBNull when there is no entry today, so the question is asked only when one
        ' exists.
        If Not IsDBNull(nKartonID) Then
            Dim rez As MsgBoxResult = MsgBox($"Ennek a betegnek ma már lett nővérnapló bejegyzés nyitva.{vbCrLf}Megnyitja a beteg mai utolsó bejegyzését, vagy újat kezd?{vbCrLf}(Igen: a mai utolsó bejegyzés megnyitása, Nem: új bejegyzés kezdése)", vbYesNoCancel, "Új vizsgálat")
            ' No falls through to create a new entry, Cancel leaves, and Yes opens the existing
            ' entry.
            If rez = MsgBoxResult.No Then
            Else
                If rez = MsgBoxResult.Cancel Then
                    Exit Sub
                Else
                    OpenKarton(CLng(nKartonID))
                    Exit Sub
                End If
            End If
        End If
        '***************************************
        Dim NCfg As New NucleusApplication.ConfigPar("Nővérnapló")
        If NCfg.Version > 0 Then ' Test if ER is defined for this collection
            Dim NForm As nedForm = NucleusApp.LaunchForm(NCfg.Resource, NCfg.Version, ID, Nothing, VizsgalatiLapbaNyitListaSDuplaKlikk)
            If Not NForm Is Nothing Then
                ' The ApolasiLap content is attached before the panel is filled.
                NForm.Content = New ApolasiLap(Nothing, ID)

                Dim FrmPanel As nedFormPanel = NForm.FindPanel("NOVERNAPLO")
                If Not FrmPanel Is Nothing Then
                    ' The register number, personal data and master card validity come from the
                    ' RecordKey values stored for the patient.
                    Dim sRegiszterSzam As String = NucleusApp.DBConn.GetRecordKey(ID)
                    Dim sBetegAdatok As String = NucleusApp.DBConn.GetRecordKey(ID, "SzemAdatok")
                    Dim sTorzsKartErv As String = NucleusApp.DBConn.GetRecordKey(ID, "Torzskart")

                    FrmPanel.SetControlValue("REGISZTERSZAM", sRegiszterSzam)
                    FrmPanel.SetControlValue("_BETEG_ADATAI", sBetegAdatok)
                    FrmPanel.SetControlValue("_TORZSKART_ERV", sTorzsKartErv)
                    NForm.Text = sBetegAdatok
                    ' Initialized is called only after the control values are set, so the form
                    ' starts from the filled-in data.
                    NForm.Initialized()

                    NForm.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Új kislabor vizsgálat bejegyzése
    ''' </summary>
    ''' <param name="ID">Páciens ID-ja</param>
    Friend Sub UjKisLabor(ID As Long)
        Dim nKartonID As Object
        ' Uses the same today check as the nursing entry, with type Kislabor.
        nKartonID = NucleusApp.DBConn.RunScalarQry($"SELECT Max(RecordID) FROM Kartonok WHERE Type='Kislabor' AND DateOpen='{Today:yyyyMMdd}' AND ROOT={ID}")
        Dim VizsgalatiLapbaNyitListaSDuplaKlikk As Boolean = False
        If Not IsDBNull(nKartonID) Then
            Dim rez As MsgBoxResult = MsgBox($"Ennek a betegnek ma készült kislabor vizsgálat.{vbCrLf}Megnyitja a beteg mai utolsó laborját, vagy újat kezd?{vbCrLf}(Igen: a mai utolsó kislabor megnyitása, Nem: új kislabor rögzítése)", vbYesNoCancel, "Új kislabor vizsgálat")
            If rez = MsgBoxResult.No Then
            Else
                If rez = MsgBoxResult.Cancel Then
                    Exit Sub
                Else
                    OpenKarton(CLng(nKartonID))
                    Exit Sub
                End If
            End If
        End If
        '***************************************
        Dim RegElem As Object() = DataModel.Person.GetRegiszter(ID)
        ' Without register data a new small-lab record cannot be made, so the user is warned and
        ' the method stops.
        If RegElem Is Nothing Then
            NucleusApplication.ShowWarrning("Új kislabor", "A beteg adatai nem tölthetők be, az új kislabor rögzítése nem lehetséges!", Nothing)
            Exit Sub
        End If

        Dim newKislabor As New MiniLab(Nothing, ID)

        Dim newForm As Object()
        ' The form resource and version are read straight from the Config row Kislabor; if there
        ' is no row, nothing opens.
        newForm = NucleusApp.DBConn.RunSqlToRow("SELECT ResourceName, Version FROM Config WHERE Configpar='Kislabor'")
        If Not IsNothing(newForm) Then
            Dim NForm As nedForm = NucleusApp.LaunchForm(newForm(0), newForm(1), ID, Nothing, VizsgalatiLapbaNyitListaSDuplaKlikk)
            If Not NForm Is Nothing Then
                NForm.Content = newKislabor
                Dim FrmPanel As nedFormPanel = NForm.FindPanel("LABORNAPLO")
                If Not FrmPanel Is Nothing Then
                    ' RegElem(0) serves as the register number here and again in SetHeader.
                    FrmPanel.SetControlValue("REGISZTERSZAM", RegElem(0))
                    FrmPanel.SetControlValue("ORVKOD", IIf(NucleusApp.LoggedInUser.UserLevel = 3, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam))
                    Dim FrmHdr As nedFormPanel = NForm.FindPanel("MLHDR")
                    ' SetHeader fills the MLHDR panel from register elements 0 and 3 and returns
                    ' the text used as the window title.
                    Dim VizsgalatiAdatok As String = newKislabor.SetHeader(ID, RegElem(0), RegElem(3), FrmHdr)
                    NForm.Text = VizsgalatiAdatok
                    NForm.Initialized()
                    NForm.Refresh()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Új E-rendelés feljegyzés bejegyzése
    ''' </summary>
    ''' <param name="ID">Páciens ID-ja</param>
    Friend Sub UjERendelesFeljegyzes(ID As Long)
        Dim nKartonID As Object
        ' Uses the same today check with type ERendelés.
        nKartonID = NucleusApp.DBConn.RunScalarQry("SELECT Max(RecordID) FROM Kartonok WHERE Type='ERendelés' AND DateOpen='" & Today.ToString("yyyyMMdd") & "' AND ROOT=" & ID)
        Dim VizsgalatiLapbaNyitListaSDuplaKlikk As Boolean = False
        If Not IsDBNull(nKartonID) Then
            Dim rez As MsgBoxResult = MsgBox($"Ennek a betegnek ma már lett E-Rendelés feljegyzés írva.{vbCrLf}Folytatja a beteg mai utolsó feljegyzését, vagy újat kezd?{vbCrLf}(Igen: a mai utolsó feljegyzés megnyitása, Nem: új feljegyzés kezdése)", vbYesNoCancel, "Új E-Rendelés")
            If rez = MsgBoxResult.No Then
            Else
                If rez = MsgBoxResult.Cancel Then
                    Exit Sub
                Else
                    OpenKarton(CLng(nKartonID))
                    Exit Sub
                End If
            End If
        End If
        '***************************************
        Dim NCfg As New NucleusApplication.ConfigPar("ERendelés")
        If NCfg.Version > 0 Then ' Test if ER is defined for this collection
            Dim NForm As nedForm = NucleusApp.LaunchForm(NCfg.Resource, NCfg.Version, ID, Nothing, VizsgalatiLapbaNyitListaSDuplaKlikk)
            If Not NForm Is Nothing Then
                NForm.Content = New ERendeles(Nothing, ID)

                Dim FrmPanel As nedFormPanel = NForm.FindPanel("ERENDELES")
                If Not FrmPanel Is Nothing Then
                    ' Reads the same three RecordKey values as the nursing entry, here through
                    ' direct queries on the Data table.
                    Dim sRegiszterSzam As String = NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE ID={ID}")
                    Dim sBetegAdatok As String = NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={ID} AND RecordType='SzemAdatok'")
                    Dim sTorzsKartErv As String = NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE Root={ID} AND RecordType='Torzskart'")

                    FrmPanel.SetControlValue("REGISZTERSZAM", sRegiszterSzam)
                    FrmPanel.SetControlValue("_BETEG_ADATAI", sBetegAdatok)
                    FrmPanel.SetControlValue("_TORZSKART_ERV", sTorzsKartErv)
                    ' Sets the doctor code using the same UserLevel 3 rule as the other forms.
                    FrmPanel.SetControlValue("ORVKOD", IIf(NucleusApp.LoggedInUser.UserLevel = 3, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam))
                    NForm.Text = sBetegAdatok
                    NForm.Initialized()

                    NForm.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ellenőrzi, hogy az adott felhasználó ill. a program pillanatnyi állapota engedélyezi-e az új törzskarton kezdését, vizsgálati lap kezdését
    ''' </summary>
    Friend Function CheckVLAPPermissions() As Boolean
        ' The checks run in this order, and the first failure shows its warning and returns False.
        ' An assistant above level 2 passes only once a represented doctor is set. Next the
        ' Restricted flag is checked, then the provider registration number against a fixed value.
        ' True is returned only when none of them apply.
        If NucleusApp.LoggedInUser.UserLevel > 2 AndAlso NucleusApp.LoggedInUser.RepresentedOrvos = "" Then
            NucleusApplication.ShowWarrning("Alacsony jogosultság", "Asszisztensi belépéssel nem lehet új vizsgálati lapot kezdeni.<br/>A folytatás előtt ki kell jelölni a közreműködő orvost is.", Nothing)
            Return False
        ElseIf NucleusApp.Restricted Then
            NucleusApplication.ShowWarrning("Korlátozott felhasználás", "A rendszerhez való hozzáférése korlátozásra került! Nem lehet új vizsgálati lapot nyittani!", Nothing)
            Return False
        ElseIf NucleusApp.SzolgaltatoAdatok.NyilvTartSzam = "00000000" Then
            NucleusApplication.ShowWarrning("Korlátozott felhasználás", "Az Ön licenszével nem lehet új vizsgálati lapot nyittani!", Nothing)
            Return False
        End If
        Return True
    End Function


End Class
