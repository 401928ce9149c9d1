' Opens stored cards (Kartonok records) in forms and fills their panels, and also loads licence
' and user data, handles search windows, shows field history popups and builds the referral list.
' OpenKarton is the hub. It reuses an already open form, or it looks up the card's type and
' status, picks a Config row that names the form resource, launches the form and then fills panels
' according to the card type through the helper builders further down. Double clicks in the search
' windows lead back into OpenKarton or related openers. The closed handlers detach those events,
' dispose the window and empty its slot in NucleusApp.AppForms. LoadAndSetLicence fills
' OrvosAdatok and UserList, which this partial class shares with the rest of NucleusCO.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.Common.XmlFunctions

Partial Public Class NucleusCO

    ''' <summary>
    ''' A positive RecID is a Kartonok RecordID. A negative RecID is the negated ID of a
    ''' Dokumentumok row coming from a search list. Zero opens nothing and returns False.
    ''' </summary>
    Friend Function OpenKarton(ByVal RecID As Int64) As Boolean
        Dim Form As nedForm
        Dim fPanel As nedFormPanel
        Dim KartonType As String = Nothing
        Dim KartonState As Integer = 0
        Dim dtKartonInfo As DataTable = Nothing
        Dim KartonRoot As Long

        Dim CurrEditFlag As Boolean = False

        ' The result stays False unless an existing form is shown or a new form is actually
        ' launched.
        OpenKarton = False

        ' Van-e aktív megjelenítés
        Form = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Legacyform, RecID)

        ' A form already registered for this RecID is restored and brought forward instead of
        ' being launched a second time.
        If Form IsNot Nothing Then
            Form.WindowState = FormWindowState.Normal
            Form.BringToFront()
            OpenKarton = True
        Else
            If RecID > 0 Then
                ' Választásra kiírt kartonból keresés, van-e már megnyitva
                KartonRoot = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ROOT FROM Kartonok WHERE RecordID={0}", RecID))
                ' Type and status are read only when the card has a positive ROOT. Otherwise
                ' KartonType stays Nothing, no Config row is looked up and nothing is launched.
                If KartonRoot > 0 Then
                    KartonType = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Type FROM Kartonok WHERE RecordID={0}", RecID))
                    KartonState = CInt(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Status FROM Kartonok WHERE RecordID={0}", RecID)))
                End If
                If KartonType IsNot Nothing Then
                    ' Status is tested as bit values. For the two examination types, the bit value
                    ' 2 opens the form editable. For example, status 10 (8+2) on a VizsgalatiLap
                    ' sets the flag both here and below.
                    If (KartonType = "VizsgalatiLap" Or KartonType = "Alkalmassagi") And ((KartonState And 2) = 2) Then
                        CurrEditFlag = True
                    End If
                    ' When the bit value 8 is set, the Config row with the "_KI" suffix is used
                    ' and the form always opens editable. For example, type "Alkalmassagi" with
                    ' status 8 looks up Configpar 'Alkalmassagi_KI'.
                    If (KartonState And 8) = 8 Then
                        ' Single quotes in the type are doubled so the value stays inside the SQL
                        ' string literal.
                        dtKartonInfo = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Config WHERE Configpar='" & Replace(KartonType, "'", "''") & "_KI'")
                        CurrEditFlag = True
                    Else
                        dtKartonInfo = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Config WHERE Configpar='" & Replace(KartonType, "'", "''") & "'")
                    End If
                End If
                If dtKartonInfo IsNot Nothing Then
                    Cursor.Current = Cursors.WaitCursor
                    ' Only the first Config row is used. Its ResourceName and Version choose the
                    ' form, and KartonRoot and RecID give the record identity.
                    Form = NucleusApp.LaunchForm(dtKartonInfo.Rows(0)("ResourceName"), CInt(dtKartonInfo.Rows(0)("Version")), KartonRoot, RecID, CurrEditFlag)
                    If Form IsNot Nothing Then
                        OpenKarton = True

                        ' The type blocks below each test KartonType on their own, so a card gets
                        ' every block whose condition matches.
                        If KartonType = "Munkáltató" Then

                            ' Munkakörök feltöltése
                            Form.HideControl("MUNKAKOR_INFO", True)
                            fPanel = Form.FindPanel("MUNKAKOROK")
                            fPanel.PopulateListview("_MUNKAKOROK", CreateMunkakorList(KartonRoot), Nothing)

                            ' Munkahelyek feltöltése
                            Form.HideControl("MUNKAHELY_INFO", True)
                            fPanel = Form.FindPanel("MUNKAHELYEK")
                            fPanel.PopulateListview("_MUNKAHELYEK", CreateUzemegysList(KartonRoot), Nothing)

                            fPanel = Form.FindPanel("DOKUMENTUMOK")
                            ' The employer model becomes Form.Content and loads the document
                            ' table. RecordRoot then ties the documents panel to the employer's
                            ' root record.
                            Dim MunkaltatoData As DataModel.Kartonok.Munkaltato = New DataModel.Kartonok.Munkaltato(KartonRoot)
                            Form.Content = MunkaltatoData
                            MunkaltatoData.LoadDokumentumok(DirectCast(fPanel.GetControl("_DOKUMENTUMOK", False), telroZo.Common.nedForms.Controls.nedTableView))
                            fPanel.RecordRoot = KartonRoot

                            ' Status is read from the root card row, not the RecID row. Only the
                            ' value 1 writes the inactive label.
                            If NucleusApp.DBConn.RunScalarQry("SELECT STATUS FROM Kartonok WHERE RecordID=" & KartonRoot.ToString) = 1 Then
                                fPanel = Form.FindPanel("GOMBOK")
                                fPanel.SetControlValue("STATUSZ", "Inaktív munkáltató")
                            End If

                        End If

                        ' Mid is 1-based, so any type that starts with the 11 characters
                        ' "Törzskarton" matches this block.
                        If Mid(KartonType, 1, 11) = "Törzskarton" Then

                            ' Törzskarton további listáinak feltöltése
                            Form.Content = New DataModel.Kartonok.Torzskarton(KartonRoot, False)
                            ' ExtraID keeps the root; ShowGyallergPopup builds its allergy query
                            ' from ExtraID.
                            Form.ExtraID = KartonRoot
                            PopulateTorzskartonListViews(CType(Form.Content, DataModel.Kartonok.Torzskarton), Form, KartonRoot, RecID)
                            fPanel = Form.FindPanel("MEGJELENESEK")
                            ' The appearances panel is optional on these forms; when it is
                            ' present, its controls are unlocked.
                            If fPanel IsNot Nothing Then fPanel.LockControls(False, -1)

                        End If

                        If KartonType = "VizsgalatiLap" Or KartonType = "Alkalmassagi" Then

                            ' The patient flow log panel is optional. The queries and the control
                            ' settings inside this block run only when it exists.
                            fPanel = Form.FindPanel("BETEGFORGNAPLO")
                            If fPanel IsNot Nothing Then
                                Dim oBTCtl As Control = fPanel.GetControl("_BT1", False)
                                If oBTCtl IsNot Nothing Then oBTCtl.Enabled = True

                                ' The creation time of the Data row with ID RecID feeds both the
                                ' _TIME field and the window title.
                                Dim RecCr As Date = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Created FROM Data WHERE ID={0}", RecID))
                                Dim BetegAdat As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey FROM Data WHERE Root={0} AND RecordType='SzemAdatok'", KartonRoot))
                                Dim TAJ As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT TAJ FROM TAJ WHERE Root={0}", KartonRoot))
                                Dim Torzs As String = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT RecordKey FROM Data WHERE Root={0} AND RecordType='Torzskart'", KartonRoot))

                                fPanel.SetControlValue("_BETEG_ADATAI", BetegAdat)
                                fPanel.SetControlValue("_TORZSKART_ERV", Torzs)
                                fPanel.HideControl("_BT2", True)
                                fPanel.SetControlValue("_TIME", RecCr.ToString("HH:mm"))

                                ' The EESZT control is revealed only when forced use is on;
                                ' otherwise it keeps whatever visibility the form defines.
                                If EESZTForcedUse Then
                                    fPanel.HideControl("_EKAT", False)
                                End If
                                DataModel.Kartonok.VizsgalatiLap.SetEESZTStatus(RecID, fPanel)

                                TAJCheckConsole.ShowTAJStatus(TAJ, Form, "GYOGYSZERELES")

                                ' fPanel is reused for the medication panel, which is assumed to
                                ' exist because its controls are read without a Nothing check.
                                fPanel = Form.FindPanel("GYOGYSZERELES")

                                ' Both branches set Form.Content to a record model built from
                                ' RecID and the root, and both load the full medication list. Only
                                ' VizsgalatiLap also loads the acute medication list and may
                                ' reveal the allergy control.
                                If KartonType = "Alkalmassagi" Then
                                    Dim Alk As DataModel.Kartonok.Alkalmassagi = New DataModel.Kartonok.Alkalmassagi(RecID, KartonRoot)
                                    Form.Content = Alk
                                    Alk.LoadAllGyogyszerLista(DirectCast(fPanel.GetControl("_ALL_GYOGYSZEREK", False), Controls.nedTableView), RecID)

                                    fPanel = Form.FindPanel("DOKUMENTUMOK")
                                    If fPanel IsNot Nothing Then
                                        ' The documents panel gets RecordRoot and RecordParent, so
                                        ' it is linked to both the patient root and this
                                        ' examination record.
                                        Alk.LoadDokumentumok(DirectCast(fPanel.GetControl("_DOKUMENTUMOK", False), Controls.nedTableView), "A vizs")
                                        fPanel.RecordRoot = KartonRoot
                                        fPanel.RecordParent = RecID
                                    End If

                                Else
                                    Dim vl As DataModel.Kartonok.VizsgalatiLap = New DataModel.Kartonok.VizsgalatiLap(RecID, KartonRoot)
                                    Form.Content = vl
                                    vl.LoadAllGyogyszerLista(DirectCast(fPanel.GetControl("_ALL_GYOGYSZEREK", False), Controls.nedTableView), RecID)
                                    vl.LoadAkutGyogyszerLista(DirectCast(fPanel.GetControl("_AKT_GYOGYSZ", False), Controls.nedTableView))
                                    If vl.GyAllergiak <> "" Then
                                        fPanel.HideControl("_GYOGYSZALLERG", False)
                                    End If

                                    fPanel = Form.FindPanel("DOKUMENTUMOK")
                                    If fPanel IsNot Nothing Then
                                        vl.LoadDokumentumok(DirectCast(fPanel.GetControl("_DOKUMENTUMOK", False), Controls.nedTableView), "A vizs")
                                        fPanel.RecordRoot = KartonRoot
                                        fPanel.RecordParent = RecID
                                    End If
                                End If

                                fPanel = Form.FindPanel("TOVABBKULDESEK")
                                fPanel.PopulateListview("_TOVABBKULDESEK", CreateTovKuldList(RecID), Nothing)

                                ' The title is the patient RecordKey, a colon and the creation
                                ' time in yyyy.MM.dd HH:mm format.
                                Form.Text = BetegAdat & " : " & RecCr.ToString("yyyy.MM.dd HH:mm")
                                Form.Refresh()
                            End If

                            ' Audiometriai Form inicializálása
                            fPanel = Form.FindPanel("AUDIOMETR")
                            ' The audiometry panel exists only on some forms. The control assigned
                            ' to its list is cast to Audiogramm and redrawn from the list's data.
                            If fPanel IsNot Nothing Then
                                Dim AudLV As nedListView = DirectCast(fPanel.GetControl("AUDADAT", False), nedListView)
                                DirectCast(AudLV.AssignedCtl, Audiogramm).UpdateGraph(AudLV)
                            End If

                            ' Koreloz panel  - csak az alkalmassagin
                            If KartonType = "Alkalmassagi" Then
                                ' Previous history is loaded only for Alkalmassagi cards, and the
                                ' panel is filled only when both the panel and the stored XML
                                ' exist.
                                Dim KorelozmStr As String = NucleusApp.DBConn.GetDataXML(String.Format("Root={0} AND RecordType='Korelozm'", KartonRoot))
                                fPanel = Form.FindPanel("KORELOZMENYEK")
                                If fPanel IsNot Nothing AndAlso KorelozmStr IsNot Nothing Then
                                    fPanel.PopulatePanel(KorelozmStr)
                                End If
                            End If

                            ' Allergia check
                            Dim Allerg As String = NucleusApp.DBConn.GetDataXML(String.Format("Root={0} AND RecordType='Allergiak'", KartonRoot))
                            ' The warning control is revealed when the first formatted entry of
                            ' the drug allergy list is non-empty. This check runs for both
                            ' examination types.
                            If GetXMLListFirstItemFormatted(Allerg, "GYOGYSZ_ALLERGIAK", "{0}", New String() {"Gyógyszerallergiák"}) <> "" Then
                                Form.HideControl("_GYOGYSZALLERG", False)
                            End If

                        End If

                    End If
                    ' Initialized is called only after all type-specific filling has finished.
                    If Form IsNot Nothing Then
                        Form.Initialized()
                    End If

                    Cursor.Current = Cursors.Arrow

                    ' The Config table is released after the launch attempt, whether or not a form
                    ' appeared.
                    dtKartonInfo.Clear()
                    dtKartonInfo.Dispose()
                End If
            ElseIf RecID < 0 Then
                ' Megnyitás keresőlistából
                KartonRoot = NucleusApp.DBConn.RunScalarQry("SELECT FormDataRecID FROM Dokumentumok WHERE ID = " & CStr(-1 * RecID))
                KartonType = NucleusApp.DBConn.RunScalarQry("SELECT ReportName FROM Dokumentumok WHERE ID = " & CStr(-1 * RecID))

                dtKartonInfo = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Config WHERE Configpar='" & Replace(KartonType, "'", "''") & "_AR'")
                If dtKartonInfo IsNot Nothing Then
                    ' The archive form is launched with zero root and record IDs and as editable.
                    ' PopulateArchiveForm then fills it using the form's own TitleRecKey.
                    Form = NucleusApp.LaunchForm(dtKartonInfo.Rows(0)("ResourceName"), CInt(dtKartonInfo.Rows(0)("Version")), 0, 0, True)
                    If Form IsNot Nothing Then
                        OpenKarton = True
                        PopulateArchiveForm(Form, KartonRoot, Form.TitleRecKey)
                    End If
                    dtKartonInfo.Clear()
                    dtKartonInfo.Dispose()
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Fills the master card's lists: vaccinations newest first, care records, appearances, and
    ''' documents loaded with the "Minden" filter. Every panel named here is assumed to exist on the
    ''' form.
    ''' </summary>
    Private Sub PopulateTorzskartonListViews(ByVal TK As DataModel.Kartonok.Torzskarton, ByVal nForm As nedForm, ByVal RootID As Int64, ByVal RecId As Int64)
        Dim fPanel As nedFormPanel

        fPanel = nForm.FindPanel("VEDOOLTASOK")
        fPanel.PopulateListview("_OLTASOK", NucleusApplication.CreateOltasokList(RootID), "[Dátum] Desc")

        TK.LoadGondozasok(nForm.FindPanel("GONDOZASOK").GetControl("Gondozasok", False))

        TK.LoadMegjelenesek(nForm.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK", False), False)

        fPanel = nForm.FindPanel("DOKUMENTUMOK")
        ' The documents panel is unlocked before loading, and RecordRoot then links it to the
        ' patient root.
        fPanel.LockControls(False, -1)
        TK.LoadDokumentumok(fPanel.GetControl("_DOKUMENTUMOK", False), "Minden")
        fPanel.RecordRoot = RootID
    End Sub

    ''' <summary>
    ''' With a licence key, this loads provider record 1, the Version 1 doctor and that doctor's
    ''' specialty codes, which it finds through the stamp number. The provider identifier then
    ''' decides demo mode. Without a key only the user list is rebuilt.
    ''' </summary>
    Private Sub LoadAndSetLicence()
        Dim dtOrvos As DataTable
        Dim drOrvos As DataRow
        Dim oUser As Object

        If NucleusApp.AppConfig.LicKey <> "" Then
            ' Szolgáltató adatok és orvos adatok beállítása
            NucleusApp.SzolgaltatoAdatok = New Szolgaltato(1, NucleusApp.DBConn.GetSzolgXml(1))

            OrvosAdatok = New Orvos(NucleusApp.DBConn.GetDataXML("RecordType='Orvos' And Version=1"))

            dtOrvos = NucleusApp.DBConn.RunSqlToTable("SELECT KOD FROM SZAKVKODOK WHERE ID in (SELECT SZAKV_ID FROM ORVOSOK WHERE PECSETKOD='" & Replace(OrvosAdatok.PecsetSzam, "'", "''") & "')")
            If Not dtOrvos Is Nothing Then
                Dim i As Integer

                For i = 0 To dtOrvos.Rows.Count - 1
                    ' Each specialty code is converted with CShort, so stored codes must fit in a
                    ' 16-bit integer.
                    OrvosAdatok.SzakvKodok.Add(CShort(dtOrvos.Rows(i)(0)))
                Next
                dtOrvos.Clear()
                dtOrvos.Dispose()
            End If

            ' Both conditions must hold: the identifier has to be non-empty and also different
            ' from the fixed value before demo mode is switched off. Otherwise DemoMode is left
            ' unchanged.
            If NucleusApp.SzolgaltatoAdatok.Azonosito <> "" And NucleusApp.SzolgaltatoAdatok.Azonosito <> "123456789" Then
                NucleusApp.DemoMode = False
            End If
        End If


        ' The list is cleared first, so calling this method again does not duplicate entries.
        UserList.Clear()

        ' Komplett orvos/nővér lista feltöltése
        dtOrvos = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE (RecordType='Orvos' And Version=2) OR RecordType='Nover'")
        If Not dtOrvos Is Nothing Then
            For Each drOrvos In dtOrvos.Rows
                ' UserList mixes item kinds: nurses are added as their RecordKey strings and
                ' doctors as Orvos objects built from the row's XML, so readers must check each
                ' item's type.
                If drOrvos("RecordType") = "Nover" Then
                    oUser = drOrvos("RecordKey").ToString
                Else
                    oUser = New Orvos(drOrvos("XML"))
                End If
                UserList.Add(oUser)
            Next
            dtOrvos.Clear()
            dtOrvos.Dispose()
        End If

    End Sub

    Private Sub ProcessDokKerResult(ByVal sender As Object, ByVal e As EventArgs)
        Dim lv As ListView = CType(sender, ListView)

        ' Only the first selected row is used. Its first column holds the document ID that is
        ' passed to OpenDocument.
        OpenDocument(lv, CLng(lv.SelectedItems(0).SubItems(0).Text), 0)

    End Sub

    Private Sub ProcessSzovKerResult(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender is used late-bound. When the fourth column says "Betegkarton", the first
        ' column is treated as a root; otherwise it goes to OpenKarton, where a negative value
        ' takes the archive path.
        If sender.SelectedItems(0).SubItems(3).Text = "Betegkarton" Then
            OpenTorzsKartonByRoot(sender.SelectedItems(0).SubItems(0).Text)
        Else
            OpenKarton(sender.SelectedItems(0).SubItems(0).Text)
        End If
    End Sub

    Private Sub DokKeresoW_Closed(ByVal sender As Object, ByVal e As EventArgs)
        ' Both handlers are detached before disposing, so the closed window keeps no delegates
        ' pointing back at this object, and the AppForms slot is then emptied.
        RemoveHandler NucleusApp.AppForms.DokumentumKereso.DokListDoubleClicked, AddressOf ProcessDokKerResult
        RemoveHandler NucleusApp.AppForms.DokumentumKereso.FormClosed, AddressOf DokKeresoW_Closed
        NucleusApp.AppForms.DokumentumKereso.Dispose()
        NucleusApp.AppForms.DokumentumKereso = Nothing
    End Sub

    Private Sub KeresoW_Closed(ByVal sender As Object, ByVal e As EventArgs)
        ' Same close sequence as the document search window, applied to the full-text search
        ' window and its result event.
        RemoveHandler NucleusApp.AppForms.TeljesKereso.ResultListDoubleClicked, AddressOf ProcessSzovKerResult
        RemoveHandler NucleusApp.AppForms.TeljesKereso.FormClosed, AddressOf KeresoW_Closed
        NucleusApp.AppForms.TeljesKereso.Dispose()
        NucleusApp.AppForms.TeljesKereso = Nothing
    End Sub

    Private Sub NaptarW_Closed(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler NucleusApp.AppForms.Naptar.FormClosed, AddressOf NaptarW_Closed
        NucleusApp.AppForms.Naptar.Dispose()
        NucleusApp.AppForms.Naptar = Nothing
    End Sub

    Private Sub GyogyszW_Closed(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler NucleusApp.AppForms.GyogyszerKereso.FormClosed, AddressOf GyogyszW_Closed
        NucleusApp.AppForms.GyogyszerKereso.Dispose()
        NucleusApp.AppForms.GyogyszerKereso = Nothing
    End Sub

    ''' <summary>
    ''' Drug allergies are queried with the form's ExtraID as the root. The whole list is shown as a
    ''' simple popup, and choosing an entry inserts its text through the clipboard action.
    ''' </summary>
    Private Sub ShowGyallergPopup(ByVal oPanel As nedFormPanel, ByVal oCtl As Control)
        Dim Form As nedForm = CType(oPanel.FindForm, nedForm)
        Dim Allerg As String
        Dim fields As List(Of String)

        Allerg = NucleusApp.DBConn.GetDataXML("Root=" & CStr(Form.ExtraID) & " AND RecordType='Allergiak'")
        fields = GetXMLAllListItemsFormatted(Allerg, "GYOGYSZ_ALLERGIAK", "{0}", New String() {"Gyógyszerallergiák"})

        NucleusApplication.ShowPopup(nedPopup.ListMode.SimpleList, fields, oCtl, nedPopup.SelectionAction.ClipboardInsStr)
    End Sub

    ''' <summary>
    ''' Shows up to 15 earlier values of the Target control, taken from the patient's previous
    ''' cards, newest first. Each value is labelled with its date and, when a diagnosis exists, with
    ''' the first diagnosis.
    ''' </summary>
    Private Sub ShowHistoryPopup(ByVal Root As Int64, ByVal tPanel As nedFormPanel, ByVal Target As Control)
        Dim sql As String
        Dim dt As DataTable
        Dim CtlName As String
        Dim rowIndex As Integer
        Dim rowData(,) As String
        Dim outPopStr As String
        Dim bnoXML As String
        Dim fields As List(Of String)
        Dim RecType As String = tPanel.RecordType
        Dim RecID As Long = tPanel.RecordID
        Dim Form As nedForm = CType(tPanel.FindForm, nedForm)
        Dim KartonType As String

        ' The type of the form's own card chooses the query. The two examination types search
        ' cards of the same type and include diagnoses; any other type searches Alkalmassagi cards
        ' without diagnoses.
        KartonType = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Type FROM Kartonok WHERE Recordid={0}", Form.RecID))

        If KartonType = "Alkalmassagi" OrElse KartonType = "VizsgalatiLap" Then
            ' D1 is the card's data row. D2 is an optional diagnosis record: the left join keeps
            ' cards without one, with XML2 as null. D3 is the record of the panel's type, and the
            ' inner join drops cards that lack it.
            sql = "SELECT TOP(15) D1.RecordKey, D2.XML AS XML2, D3.XML as XML3, D1.Created" &
                " FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.ID" &
                " LEFT OUTER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Diagnozis'" &
                String.Format(" INNER JOIN Data D3 ON D1.ID=D3.Root AND D3.RecordType='{0}'", Replace(RecType, "'", "''")) &
                String.Format(" WHERE K.ROOT={0} AND K.Type ='{1}'", Root, Replace(KartonType, "'", "''"))
        Else
            sql = "SELECT TOP(15) D1.RecordKey, null AS XML2, D3.XML as XML3, D1.Created" &
                " FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.ID" &
                String.Format(" INNER JOIN Data D3 ON D1.ID=D3.Root AND D3.RecordType='{0}'", Replace(RecType, "'", "''")) &
                String.Format(" WHERE K.ROOT={0} AND K.Type ='Alkalmassagi'", Root)
        End If

        ' With a known panel record, only D3 records with a lower ID are kept, so the current
        ' record itself is left out.
        If RecID > 0 Then
            sql = sql & String.Format(" AND D3.ID<{0}", RecID)
        End If
        sql = sql & " ORDER BY D1.Created Desc"
        dt = NucleusApp.DBConn.RunSqlToTable(sql)

        If dt Is Nothing Then Exit Sub

        CtlName = Target.Name

        rowIndex = 0
        ' The array is sized for every returned row, but only rows with non-empty text are stored,
        ' and rowIndex counts them.
        ReDim rowData(dt.Rows.Count - 1, 2)

        ' For a rich text control, the XML attribute looked up is the control name with a leading
        ' underscore.
        If TypeOf Target Is RichTextBox Then CtlName = "_" & CtlName

        For Each dr As DataRow In dt.Rows
            ' For DIAGNOZIS, the list node is wrapped in a Record element and each entry is
            ' formatted as "BNO - BNO_NEV", one per line. An entry longer than 55 characters is
            ' cut to 55 characters followed by "...".
            If CtlName = "DIAGNOZIS" Then
                bnoXML = "<Record DIAGNOZIS="""">" & GetXMLListItemNode(dr("XML3"), "Record", CtlName) & "</Record>"
                fields = GetXMLAllListItemsFormatted(bnoXML, "DIAGNOZIS", "{0} - {1}", New String() {"BNO", "BNO_NEV"})
                outPopStr = ""
                If fields IsNot Nothing AndAlso fields.Count > 0 Then
                    For Each fld As String In fields
                        If Len(fld) > 55 Then
                            outPopStr &= String.Format("{0}...{1}", Left(fld, 55), vbCrLf)
                        Else
                            outPopStr &= String.Format("{0}{1}", fld, vbCrLf)
                        End If
                    Next
                End If
            Else
                bnoXML = ""
                outPopStr = GetXMLAttribute(dr("XML3"), CtlName)
            End If
            If Not String.IsNullOrEmpty(outPopStr) Then
                If Not IsDBNull(dr("XML2")) Then
                    rowData(rowIndex, 0) = Format(dr("Created"), "yyyy.MM.dd HH:mm") & " (" & GetXMLListFirstItemFormatted(dr("XML2"), "DIAGNOZIS", "{0} - {1}", New String() {"BNO", "BNO_NEV"}) & ")"
                Else
                    rowData(rowIndex, 0) = Format(dr("Created"), "yyyy.MM.dd HH:mm")
                End If
                rowData(rowIndex, 1) = outPopStr
                ' The third column carries the wrapped diagnosis XML, and stays empty for ordinary
                ' attributes.
                rowData(rowIndex, 2) = bnoXML
                rowIndex += 1
            End If
        Next

        If rowIndex > 0 Then
            Dim tStore(rowIndex - 1, 2) As String
            ' Array.Copy works in row-major order, so copying rowIndex*3 elements moves exactly
            ' the filled rows. For example, 4 kept rows copy 12 elements.
            Array.Copy(rowData, tStore, rowIndex * 3)
            Array.Clear(rowData, 0, rowData.Length)
            NucleusApplication.ShowPopup(New FieldHistoryCtl(Target, tStore, 230), Target)
        End If

    End Sub

    ''' <summary>
    ''' Builds one row per document under Parent whose data RecordKey starts with "Tovabbkuld",
    ''' ordered by the data row's creation time. If the query returns Nothing, the table comes back
    ''' with no columns and no rows.
    ''' </summary>
    Private Function CreateTovKuldList(ByVal Parent As Int64) As DataTable
        Dim dt As New DataTable
        Dim sql As String
        Dim dtData As DataTable

        sql = "SELECT D1.ID,D2.XML FROM Dokumentumok D1,Data D2 WHERE D1.FormDataRecID=D2.ID AND D2.RecordKey like 'Tovabbkuld%'" &
            String.Format(" AND D1.Parent={0} ORDER BY D2.Created", Parent)
        dtData = NucleusApp.DBConn.RunSqlToTable(sql)
        If Not dtData Is Nothing Then
            Dim XML As String
            Dim dRow As DataRow
            Dim Oka, Beut, BNO, BNO_NEV, Kgy, ID, Eszk As String

            dt.Columns.Add("ID", GetType(String))
            dt.Columns.Add("Továbbküldés oka", GetType(String))
            dt.Columns.Add("Beut. azonosítója", GetType(String))
            dt.Columns.Add("BNO", GetType(String))
            dt.Columns.Add("Diagnózis", GetType(String))
            dt.Columns.Add("Tov.küld iránya", GetType(String))
            dt.Columns.Add("Tov.küld eszköze", GetType(String))

            For Each dRow In dtData.Rows
                XML = dRow("XML")
                ID = dRow("ID")
                Oka = GetXMLAttribute(XML, "TOV_OK")
                Beut = GetXMLAttribute(XML, "BEUT_OK")
                BNO = GetXMLAttribute(XML, "BNO")
                BNO_NEV = GetXMLAttribute(XML, "BNO_NEV")
                ' The referral direction joins code and name as "KGY_KOD - KGY_NEV".
                Kgy = GetXMLFormatted(XML, "{0} - {1}", New String() {"KGY_KOD", "KGY_NEV"})
                Eszk = GetXMLAttribute(XML, "TOV_ESZK")

                ' The value order must match the seven columns added above.
                dt.Rows.Add(New Object() {ID, Oka, Beut, BNO, BNO_NEV, Kgy, Eszk})
            Next

            dtData.Clear()
            dtData.Dispose()
        End If

        Return dt
    End Function

End Class
