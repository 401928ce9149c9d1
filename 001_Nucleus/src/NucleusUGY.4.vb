' Handles a group of chart-level tasks: opening chart and archived-document windows, loading
' licence and user data, adding and removing users, saving the licence, building list data for
' charts, and printing prescriptions. OpenKarton is the central path. It reuses an open window
' from FormMgr, or reads the Kartonok or Dokumentumok row, chooses a Config layout and launches
' the form, then fills the form's panels. AddUser and RemoveUser write Data rows and then call
' LoadAndSetLicence, so UserList and the duty leader are rebuilt from the database after every
' change. The Closed handlers detach their own events before disposing a shared AppForms window
' and setting that slot to Nothing. The list builders turn Data XML attributes into table or
' ListView rows.
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.Forms
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports System.Linq
Imports System.ComponentModel
Imports telroZo.Nucleus.Common.DataModel.Schemes
Imports telroZo.Common.nedReports

Partial Public Class NucleusUGY
    ''' <summary>
    ''' Service object passed to EESZTFunctions.PrintOrSendRecept when PrintRecept sends or prints a
    ''' prescription.
    ''' </summary>
    Private EESZT As EESZTService

    ''' <summary>
    ''' Call log window shared across the class. HivasNaploW_Closed detaches its handler, disposes
    ''' it and sets it back to Nothing.
    ''' </summary>
    Friend HivasNaploW As CallLog

    ''' <summary>
    ''' Kartonlap ablakának megnyitása, ha az adott kartonlap még nincs megnyitva.
    ''' </summary>
    ''' <param name="RecID">Kartonlap ID.</param>
    ''' <returns></returns>
    Friend Function OpenKarton(ByVal RecID As Long) As Boolean
        ' The sign of RecID selects the mode. A positive value is a Kartonok record ID, and a
        ' negative value is a Dokumentumok ID with its sign flipped, for an archived document.
        ' Zero opens nothing and returns False. The result is True when an existing window was
        ' brought forward or a new form was launched.
        Dim ret As Boolean = False, kartForm As nedForm
        Dim KartFRow As Object()
        Dim VizsgLev As Boolean = False
        Dim DiagHeader As nedFormPanel = Nothing
        Dim FormName As String
        Dim mStatus As Integer
        Dim rootrec As Long
        Dim ExtraID As Long
        Dim CardDT As DataTable
        Dim newTaj As Object
        Dim bg As nedFormPanel
        Dim mCard As Kartonok.VizsgalatiLap
        Dim inum As Long

        ' FindForm is keyed by form type and RecID, so a chart already on screen is restored from
        ' a minimized state and brought to front instead of being opened twice.
        kartForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.KartonForm, RecID)

        If Not kartForm Is Nothing Then
            CType(kartForm, Form).WindowState = FormWindowState.Normal
            kartForm.BringToFront()
            ret = True
        Else
            If RecID > 0 Then

                ' The column order ROOT, Type, Status, ExtraID matters because the values are read
                ' by index below. If there is no row, nothing opens and the result stays False.
                KartFRow = NucleusApp.DBConn.RunSqlToRow("SELECT ROOT, Type, Status, ExtraID FROM Kartonok WHERE RecordID=" & RecID)
                If KartFRow IsNot Nothing Then
                    rootrec = CType(KartFRow(0), Long)
                    FormName = CType(KartFRow(1), String)
                    mStatus = CType(KartFRow(2), Integer)
                    ExtraID = CType(KartFRow(3), Long)

                    ' Status is used as a bit set. Bit 2 makes only a VizsgalatiLap read-only,
                    ' while bit 8 makes any type read-only. For example, Status 10 (8 + 2) sets
                    ' both, and Status 2 on another type leaves the chart editable.
                    If FormName = "VizsgalatiLap" And (mStatus And 2) = 2 Then
                        ' a VizsgalatiLap mindenképpen olvasó módú
                        VizsgLev = True
                    End If

                    ' Bit 8 also switches to a separate Config layout with the suffix "_KI". For
                    ' example, type VizsgalatiLap looks up Configpar 'VizsgalatiLap_KI' instead of
                    ' 'VizsgalatiLap'.
                    If (mStatus And 8) = 8 Then
                        CardDT = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Config WHERE Configpar='" & FormName & "_KI'")
                        VizsgLev = True
                    Else
                        CardDT = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Config WHERE Configpar='" & FormName & "'")
                    End If

                    If CardDT IsNot Nothing Then
                        Cursor.Current = Cursors.WaitCursor

                        ' Only the first Config row is used. Its ResourceName and Version choose
                        ' the layout, and the root, chart ID and read-only flag are passed along
                        ' to the new form.
                        kartForm = NucleusApp.LaunchForm(CType(CardDT.Rows(0).Item("ResourceName"), String), CType(CardDT.Rows(0).Item("Version"), Integer), rootrec, RecID, VizsgLev)

                        If kartForm IsNot Nothing Then
                            ' Ablak létrejött
                            ret = True
                            If FormName = "VizsgalatiLap" Then
                                ' Vizsgálati lap megnyitása
                                kartForm.Content = New VizsgalatiLap(RecID, rootrec)
                                DiagHeader = kartForm.FindPanel("BETEGFORGNAPLO")
                                If DiagHeader IsNot Nothing Then
                                    Dim BT1 As Control
                                    ' The chart's Created time is used both for the header's _TIME
                                    ' field and for the window title, and the SzemAdatok child
                                    ' record's RecordKey becomes the first part of the title.
                                    Dim VizsgIdo As DateTime = CType(NucleusApp.DBConn.RunScalarQry("SELECT Created FROM Data WHERE ID=" & RecID), Date)
                                    Dim PName As String = CType(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & RecID & " AND RecordType='SzemAdatok'"), String)
                                    ' Three outcomes of the TAJ lookup keyed by ExtraID are
                                    ' handled separately. With no row, the _TAJELL control is
                                    ' hidden. A DBNull VALID leaves the control shown but unset.
                                    ' Any other value is passed as a Long to SetTAJCheckRes.
                                    newTaj = NucleusApp.DBConn.RunScalarQry("SELECT VALID FROM TAJ WHERE Root=" & ExtraID)

                                    BT1 = DiagHeader.GetControl("_BT1", False)
                                    If BT1 IsNot Nothing Then BT1.Enabled = True
                                    If newTaj IsNot Nothing Then
                                        If Not IsDBNull(newTaj) Then
                                            TAJCheckConsole.SetTAJCheckRes(kartForm, "BETEGFORGNAPLO", CType(newTaj, Long))
                                        End If
                                    Else
                                        DiagHeader.HideControl("_TAJELL")
                                    End If
                                    Call VizsgalatiLap.SetEESZTStatus(RecID, DiagHeader)

                                    BT1 = Nothing
                                    DiagHeader.HideControl("_BT2")
                                    DiagHeader.SetControlValue("_TIME", VizsgIdo.ToString("HH:mm"))
                                    mCard = CType(kartForm.Content, VizsgalatiLap)
                                    ' The GYOGYSZERELES, TOVABBKULDESEK and DOKUMENTUMOK panels
                                    ' are expected to exist in the layout, because their results
                                    ' are used without a Nothing check.
                                    bg = kartForm.FindPanel("GYOGYSZERELES")

                                    mCard.LoadAkutGyogyszerLista(CType(bg.GetControl("_AKT_GYOGYSZ", False), nedTableView))
                                    mCard.LoadTovkuldLista(CType(kartForm.FindPanel("TOVABBKULDESEK").GetControl("_TOVABBKULDESEK", False), nedTableView))


                                    bg = kartForm.FindPanel("DOKUMENTUMOK")
                                    mCard.LoadDokumentumok(CType(bg.GetControl("_DOKUMENTUMOK", False), nedTableView), "A vizs")
                                    ' The documents panel is tied to the patient root and to this
                                    ' chart as parent, matching the root and record passed to
                                    ' LaunchForm.
                                    bg.RecordRoot = rootrec
                                    bg.RecordParent = RecID

                                    kartForm.Text = PName & " : " & VizsgIdo.ToString("yyyy.MM.dd HH:mm")

                                    kartForm.Refresh()
                                End If
                                ' The drug-allergy label is changed only when the first item of
                                ' the GYOGYSZ_ALLERGIAK list formats to non-empty text, so a
                                ' patient with no drug allergy entries leaves the label as the
                                ' layout defines it.
                                If XmlFunctions.GetXMLListFirstItemFormatted(NucleusApp.DBConn.GetDataXML("Root=" & rootrec & " AND RecordType='Allergiak'"), "GYOGYSZ_ALLERGIAK", "{0}", New String() {"Gyógyszerallergiák"}) <> "" Then
                                    ' Gyógyszer allergiák címkéjének megjelenítése
                                    kartForm.HideControl("_GYOGYSZALLERG", False)
                                End If
                                bg = kartForm.FindPanel("SZEMADATOK")
                                If Not VizsgLev Then
                                    ' The root chart's ExtraID is compared with the SZEMADATOK
                                    ' panel's RecordID, and either sign counts as a match (ExtraID
                                    ' -57 matches RecordID 57). On a match the personal data stays
                                    ' editable. Otherwise, or when the chart is read-only, the
                                    ' patient search control is hidden.
                                    inum = CType(NucleusApp.DBConn.RunScalarQry("SELECT ExtraID FROM Kartonok WHERE RecordID=" & bg.RecordRoot), Long)
                                    If inum = bg.RecordID Or inum = (-1 * bg.RecordID) Then
                                        ' Ha ez egy aktuális betegkarton
                                        bg.LockControls(False, -1)
                                    Else
                                        ' Ez egy inaktuális betegkarton
                                        bg.HideControl("_BETEGKERESO")
                                    End If
                                Else
                                    ' Kinyomtatásra kerül a vizsgálati lap
                                    bg.HideControl("_BETEGKERESO")
                                End If
                            End If
                        End If

                        ' The sticky-note control is added to every newly launched chart with a
                        ' positive ID, not only to VizsgalatiLap. The label spans 2×KartScale by
                        ' 3×KartScale at (2,40), and the note sits on top of it at the same
                        ' corner. It starts expanded only when the OpenRed option is on and its
                        ' priority is "A".
                        If kartForm IsNot Nothing Then
                        Dim tLabel As New Label
                        tLabel.SetBounds(2, 40, NucleusApp.GUI.KartScale * 2, (NucleusApp.GUI.KartScale * 3))
                        kartForm.Controls.Add(tLabel)
                        Dim PostitCT As New PostitCtl(rootrec, tLabel) With {.Top = 40, .Left = 2}
                        kartForm.Controls.Add(PostitCT)
                        PostitCT.BringToFront()
                        If NucleusApp.GlobalOptions.OpenRed AndAlso PostitCT.GetPrio() = "A" Then
                            PostitCT.Expand()
                        Else
                            PostitCT.Collapse()
                        End If
                            ' Initialized runs after the note control is added, so it sees the
                            ' complete set of controls.
                            kartForm.Initialized()
                        End If
                        ' Clear and Dispose of CardDT sit inside the branch where the Config query
                        ' returned a table.
                        Cursor.Current = Cursors.Arrow
                        CardDT.Clear()
                        CardDT.Dispose()
                    End If
                End If
            ElseIf RecID < 0 Then
                '  Megnyitandó dokumentum ID-jának lekérdezése - vagy Karton
                rootrec = CType(NucleusApp.DBConn.RunScalarQry("SELECT FormDataRecID FROM Dokumentumok WHERE ID = " & (-1 * RecID)), Long)
                FormName = CType(NucleusApp.DBConn.RunScalarQry("SELECT ReportName FROM Dokumentumok WHERE ID = " & (-1 * RecID)), String)
                CardDT = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Config WHERE Configpar='" & FormName & "_AR'")

                If CardDT IsNot Nothing Then

                    ' The archive form is launched with the negative RecID and as read-only. Its
                    ' RecID is then replaced with the FormDataRecID before PopulateArchiveForm
                    ' fills it, using the form's title record key.
                    kartForm = NucleusApp.LaunchForm(CType(CardDT.Rows(0).Item("ResourceName"), String), CType(CardDT.Rows(0).Item("Version"), Integer), RecID, 0, True)
                    If kartForm IsNot Nothing Then
                        kartForm.RecID = rootrec
                        ret = True
                        PopulateArchiveForm(kartForm, rootrec, kartForm.TitleRecKey)

                    End If

                    CardDT.Clear()
                    CardDT.Dispose()
                End If

            End If

        End If

        Return ret
    End Function

    ''' <summary>
    ''' Program betöltésekor, vagy felhasználó felvételekor beolvassa a licenszben definiált adatokat a szolgáltatóra, az orvosra, és a többi orvosra, és beállítja a program DemoMode értékét. 
    ''' </summary>
    Friend Sub LoadAndSetLicence()
        ' Nothing is loaded when LicKey is empty. In that case the provider, users, duty type and
        ' DemoMode keep their current values.
        Dim TmpData As DataTable
        If NucleusApp.AppConfig.LicKey <> "" Then
            ' Provider record 1 is rebuilt from the database. Its county is looked up in Lists
            ' using the first two characters of the registration number, so "05xxxxx" queries Code
            ' '05'.
            NucleusApp.SzolgaltatoAdatok = New Szolgaltato(1, NucleusApp.DBConn.GetSzolgXml(1))
            If NucleusApp.SzolgaltatoAdatok.NyilvTartSzam <> "" Then
                ' Ha van nyilvántartási kód
                NucleusApp.SzolgaltatoAdatok.Megye = CType(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='Megye' AND Code='" & NucleusApp.SzolgaltatoAdatok.NyilvTartSzam.Substring(0, 2) & "'"), String)
            End If
            ' The Version 1 Orvos record is the duty leader. Version 2 Orvos records and every
            ' Nover record form UserList, which is cleared first so removed users disappear.
            ' Doctors are stored as Orvos objects and nurses as plain RecordKey strings, so
            ' readers of UserList must check the type.
            Ugyeletvezeto = New Orvos(NucleusApp.DBConn.GetDataXML("RecordType='Orvos' And Version=1"))
            OrvosAdatok = NucleusApp.LoggedInUser.OrvosInfo
            UserList.Clear()
            TmpData = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE (RecordType='Orvos' And Version=2) OR RecordType='Nover'")
            If TmpData IsNot Nothing Then
                For Each dRow As DataRow In TmpData.Rows
                    Dim pObj As Object

                    If dRow("RecordType").ToString = "Nover" Then
                        pObj = dRow("RecordKey").ToString
                    Else
                        pObj = New Orvos(CType(dRow("XML"), String))
                    End If
                    UserList.Add(pObj)
                Next
                TmpData.Clear()
                TmpData.Dispose()
            End If

            ' Only the first character of the configured duty type is kept, and a missing or empty
            ' value becomes "0". For example, "2A" becomes "2".
            UgyeletTipus = CType(NucleusApp.DBConn.GetConfig("Ugyelet_Tipus"), String)
            If String.IsNullOrEmpty(UgyeletTipus) Then
                UgyeletTipus = "0"
            Else
                UgyeletTipus = UgyeletTipus(0)
            End If

            ' This path can only turn DemoMode off. It needs a non-empty provider ID that also
            ' differs from the literal checked here.
            If NucleusApp.SzolgaltatoAdatok.Azonosito <> "" And NucleusApp.SzolgaltatoAdatok.Azonosito <> "123456789" Then
                NucleusApp.DemoMode = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Felhasználó eltávolítása. 
    ''' </summary>
    ''' <param name="UName">Felhasználónév</param>
    Friend Sub RemoveUser(ByVal UName As String)
        ' Every Data row with this key is deleted among the Version 2 Orvos, Nover and Password
        ' types. A Nothing name is treated as an empty string, and single quotes are doubled. The
        ' reload afterwards refreshes UserList.
        NucleusApp.DBConn.RunSqlCmd(String.Format("DELETE FROM [Data] WHERE RecordKey='{0}' AND ((RecordType='Orvos' AND Version=2) OR RecordType='Nover' OR RecordType='Password')", If(UName, "").Replace("'", "''")))
        Call LoadAndSetLicence()
    End Sub

    ''' <summary>
    ''' Felhasználó hozzáadása.
    ''' </summary>
    ''' <param name="User">Felhasználó</param>
    Friend Sub AddUser(ByVal User As Object)
        Dim XML_OK As String
        ' A doctor's key is built as stamp number, " - ", name, which is the same key format
        ' SaveLicence uses. The row is inserted only when the ID lookup finds nothing. With no row
        ' the scalar result converts to 0.
        If TypeOf User Is Orvos Then
            Dim UData As Orvos = User
            XML_OK = UData.ToXML()
            ' Ha ez nem egy aktív orvos
            If CLng(NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE RecordKey = '" & (UData.PecsetSzam & " - " & UData.Nev).Replace("'", "''") & "' And RecordType='Orvos' And Version=2")) = 0 Then
                NucleusApp.DBConn.RunSqlAddRecord("Orvos", 2, UData.PecsetSzam & " - " & UData.Nev, 0, 0, XML_OK)
            End If
        Else
            ' Nővér lett felvéve
            XML_OK = "<>"
            Dim UData As String = User.ToString()
            ' Ha ez nem egy aktív nővér
            If CLng(NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE RecordKey = '" & UData.Replace("'", "''") & "' And RecordType='Nover'")) = 0 Then
                NucleusApp.DBConn.RunSqlAddRecord("Nover", 3, UData, 0, 0, XML_OK)
            End If
        End If
        ' Reloading from the database makes UserList include the new user.
        Call LoadAndSetLicence()
    End Sub

    ''' <summary>
    ''' Licensz elmentése.
    ''' </summary>
    ''' <param name="nLicKey">Licensz azonosítója.</param>
    Friend Sub SaveLicence(ByVal nLicKey As String)
        ' Runs only for user level 1 when both the key argument and the provider ID are non-empty.
        ' The provider record is an upsert: an existing Version 1 Szolgltato row is updated with
        ' the ID as key, otherwise a new row keyed "Szolgaltato licensz" is inserted.
        If NucleusApp.LoggedInUser.UserLevel = 1 AndAlso (nLicKey <> "" And NucleusApp.SzolgaltatoAdatok.Azonosito <> "") Then
            Dim XML_OK As String = NucleusApp.SzolgaltatoAdatok.ToXml
            Dim RecID As Long
            RecID = NucleusApp.DBConn.GetRecordID("RecordType='Szolgltato' And Version=1")
            If RecID > 0 Then
                NucleusApp.DBConn.RunSqlUpdtRecord(RecID, "Szolgltato", 1, NucleusApp.SzolgaltatoAdatok.Azonosito, 0, 0, XML_OK)
            Else
                NucleusApp.DBConn.RunSqlAddRecord("Szolgltato", 1, "Szolgaltato licensz", 0, 0, XML_OK)
            End If

            ' The duty leader is saved with the same update-or-insert pattern, keyed by stamp
            ' number and name.
            XML_OK = Ugyeletvezeto.ToXML()
            RecID = CType(NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE RecordType='Orvos' And Version=1"), Long)
            If RecID > 0 Then
                NucleusApp.DBConn.RunSqlUpdtRecord(RecID, "Orvos", 1, Ugyeletvezeto.PecsetSzam & " - " & Ugyeletvezeto.Nev, 0, 0, XML_OK)
            Else
                NucleusApp.DBConn.RunSqlAddRecord("Orvos", 1, Ugyeletvezeto.PecsetSzam & " - " & Ugyeletvezeto.Nev, 0, 0, XML_OK)
            End If
        End If
    End Sub

#Region "DokumentumKereső"

    ''' <summary>
    ''' Column 0 of the first selected row is parsed as the document ID, so a row must be selected
    ''' when the double-click fires.
    ''' </summary>
    Private Sub ProcessDokKerResult(ByVal sender As Object, ByVal e As EventArgs)
        ' Dokumentum ablak megnyitása
        OpenDocument(CType(CType(sender, ListView).SelectedItems(0).SubItems(0).Text, Long), 0)
    End Sub

#End Region


    ''' <summary>
    ''' Rows whose column 3 reads "Betegkarton" open the patient master chart by root ID. Any other
    ''' row opens a single chart through OpenKarton.
    ''' </summary>
    Private Sub ProcessSzovKerResult(ByVal sender As Object, ByVal e As EventArgs)
        ' Karton ablak megnyitása
        If CType(sender, ListView).SelectedItems(0).SubItems(3).Text = "Betegkarton" Then
            OpenTorzsKartonByRoot(CType(CType(sender, ListView).SelectedItems(0).SubItems(0).Text, Long))
        Else
            OpenKarton(CType(CType(sender, ListView).SelectedItems(0).SubItems(0).Text, Long))
        End If
    End Sub

    ''' <summary>
    ''' Handlers are removed before Dispose, and the AppForms slot is set to Nothing, so that
    ''' reopening the search creates a fresh window with one subscription. The handlers below follow
    ''' the same pattern.
    ''' </summary>
    Private Sub DokKeresoW_Closed(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler NucleusApp.AppForms.DokumentumKereso.DokListDoubleClicked, AddressOf ProcessDokKerResult
        RemoveHandler NucleusApp.AppForms.DokumentumKereso.FormClosed, AddressOf DokKeresoW_Closed
        NucleusApp.AppForms.DokumentumKereso.Dispose()
        NucleusApp.AppForms.DokumentumKereso = Nothing
    End Sub

    Private Sub KeresoW_Closed(ByVal sender As Object, ByVal e As EventArgs)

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

    Private Sub HivasNaploW_Closed(ByVal sender As Object, ByVal e As EventArgs)
        RemoveHandler HivasNaploW.FormClosed, AddressOf HivasNaploW_Closed
        HivasNaploW.Dispose()
        HivasNaploW = Nothing
    End Sub

    Private Function CreateTovKuldList(ByVal Parent As Long) As DataTable
        Dim mStr As String, Sqlstr As String
        Dim outList As New DataTable
        ' Finds the referral documents under the given parent by joining each document to its form
        ' data record and keeping only data keys that begin with "Tovabbkuld".
        Sqlstr = String.Format("SELECT D1.ID,D2.XML FROM Dokumentumok D1,Data D2 WHERE D1.FormDataRecID=D2.ID AND D2.RecordKey like 'Tovabbkuld%' AND D1.Parent={0}", Parent)
        Dim TovkDT As DataTable = NucleusApp.DBConn.RunSqlToTable(Sqlstr)
        ' Columns are added only when the query returns a table. Otherwise the caller receives an
        ' empty DataTable with no columns.
        If TovkDT IsNot Nothing Then
            outList.Columns.Add("ID", GetType(String))
            outList.Columns.Add("Továbbküldés oka", GetType(String))
            outList.Columns.Add("Beut. azonosítója", GetType(String))
            outList.Columns.Add("BNO", GetType(String))
            outList.Columns.Add("Diagnózis", GetType(String))
            outList.Columns.Add("Tov.küld iránya", GetType(String))
            outList.Columns.Add("Tov.küld eszköze", GetType(String))
            For Each DRow As DataRow In TovkDT.Rows
                Dim attdict As Hashtable
                mStr = CStr(DRow.Item("XML"))
                Dim mID As String = CStr(DRow.Item("ID"))
                ' All values come from attributes of the Record element. A missing attribute
                ' yields Nothing, so a referral with no KGY_KOD or KGY_NEV shows " - " in the
                ' direction column.
                attdict = XmlFunctions.GetXMLAttributes(mStr, "Record")
                Dim TOV_OK As String = CType(attdict("TOV_OK"), String)
                Dim BEUT_OK As String = CType(attdict("BEUT_OK"), String)
                Dim BNO As String = CType(attdict("BNO"), String)
                Dim BNO_NEV As String = CType(attdict("BNO_NEV"), String)
                Dim Kezgy As String = DirectCast(attdict("KGY_KOD"), String) & " - " & DirectCast(attdict("KGY_NEV"), String)
                Dim TOV_ESZ As String = CType(attdict("TOV_ESZK"), String)

                attdict.Clear()
                outList.Rows.Add(New Object() {mID, TOV_OK, BEUT_OK, BNO, BNO_NEV, Kezgy, TOV_ESZ})
            Next
            TovkDT.Clear()
            TovkDT.Dispose()
        End If
        Return outList

    End Function

    Private Function CreateKezelesekList(ByVal Root As Long) As ListViewItem()
        Dim oList As New List(Of ListViewItem)
        Dim mSQL As String

        Dim TmpDT As DataTable
        Dim sTmp(4) As String
        ' Lists VizsgalatiLap and Nővérnapló charts of one patient (ExtraID = Root), newest first.
        ' The outer join keeps charts with no Diagnozis record, and a chart with several Diagnozis
        ' records appears once per record.
        mSQL = "SELECT K.Type, K.RecordID AS ID, D1.RecordKey, D1.XML AS XML1, D2.XML as XML2, D1.Created " _
             & "FROM Kartonok K " _
             & "INNER JOIN Data D1 ON K.RecordID=D1.ID " _
             & "LEFT OUTER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Diagnozis' " _
             & "WHERE K.ExtraID=" & Root & " and K.Type in ('VizsgalatiLap','Nővérnapló') " _
             & "ORDER BY D1.Created Desc"
        TmpDT = NucleusApp.DBConn.RunSqlToTable(mSQL)
        If TmpDT IsNot Nothing Then
            For Each dRow As DataRow In TmpDT.Rows
                Dim newItm As ListViewItem
                sTmp(0) = CType(dRow("ID"), String)
                ' The five columns are: ID, creation time as yyyy.MM.dd HH:mm, record key, visit
                ' reason (TEMA for ERendelés, ELL_OK otherwise), and the first diagnosis as "BNO -
                ' name".
                sTmp(1) = Format(dRow("Created"), "yyyy.MM.dd HH:mm")

                sTmp(2) = dRow("RecordKey").ToString
                If CType(dRow("Type"), String) = "ERendelés" Then
                    sTmp(3) = XmlFunctions.GetXMLAttribute(CType(dRow("XML1"), String), "TEMA")
                Else
                    sTmp(3) = XmlFunctions.GetXMLAttribute(CType(dRow("XML1"), String), "ELL_OK")
                End If
                ' A chart with no diagnosis reaches here with DBNull from the outer join and gets
                ' an empty diagnosis column.
                If IsDBNull(dRow("XML2")) Then
                    sTmp(4) = ""
                Else
                    sTmp(4) = XmlFunctions.GetXMLListFirstItemFormatted(CType(dRow("XML2"), String), "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"})
                End If


                newItm = New ListViewItem(sTmp)
                ' Row colour shows the chart type: green for a nurse log, blue for ERendelés, and
                ' black for any other type.
                If CType(dRow("Type"), String) = "Nővérnapló" Then
                    newItm.ForeColor = Color.Green
                Else
                    If CType(dRow("Type"), String) = "ERendelés" Then
                        newItm.ForeColor = Color.Blue
                    Else
                        newItm.ForeColor = Color.Black
                    End If
                End If
                oList.Add(newItm)
            Next
            TmpDT.Clear()
            TmpDT.Dispose()
        End If


        Return oList.ToArray
    End Function

    Private Sub MarkWrongRecepts(ByVal oPanel As nedFormPanel)
        ' The dialog works on the chart's RecID. After it closes, the chart's active drug list is
        ' reloaded so the marks show at once. Dispose is called explicitly because a modal form is
        ' not disposed when it closes.
        Dim kartForm As nedForm = DirectCast(oPanel.FindForm(), nedForm)
        Dim f As New MarkWrong(kartForm.RecID, False)
        f.ShowDialog()
        f.Dispose()
        UpdateAkutGyogyszerList(DirectCast(kartForm.Content, Kartonok.VizsgalatiLap))
    End Sub

    ''' <summary>
    ''' Krónikus betegségek listája a megadott formátumban: 1: név, BNO kód és felfedezés ideje, 2: név és BNO kód, 3: név, BNO kód és észlelés ideje soronként, egyébként BNO kód - név.
    ''' </summary>
    ''' <param name="Root">Root azonosító</param>
    ''' <param name="Format">Formátum</param>
    ''' <returns></returns>
    Private Function GetKronbetegsList(Root As Long, Format As Integer) As List(Of String)

        Dim xml As String
        Dim data As List(Of String)

        ' Reads the KronBetegs record under the root. Every item of its KRON_BETEGSEGEK list is
        ' formatted using the layout chosen by Format.
        xml = NucleusApp.DBConn.GetDataXML("Root=" & Root & " AND RecordType='KronBetegs'")

        Select Case Format
            Case 1
                data = XmlFunctions.GetXMLAllListItemsFormatted(xml, "KRON_BETEGSEGEK", "{0}, BNO kód: {1} | {2}", {"BNO_NEV", "BNO", "Felfedezve"})
            Case 2
                data = XmlFunctions.GetXMLAllListItemsFormatted(xml, "KRON_BETEGSEGEK", "{0} (BNO: {1})", {"BNO_NEV", "BNO"})
            Case 3
                ' Format 3 adds a line break after each item so the entries print one per line
                ' when joined.
                data = XmlFunctions.GetXMLAllListItemsFormatted(xml, "KRON_BETEGSEGEK", "{0}, BNO kód: {1}, az észlelés ideje: {2}" & vbCrLf, {"BNO_NEV", "BNO", "Felfedezve"})
            Case Else
                data = XmlFunctions.GetXMLAllListItemsFormatted(xml, "KRON_BETEGSEGEK", "{0} - {1}", {"BNO", "BNO_NEV"})
        End Select
        Return data
    End Function
    ''' <summary>
    ''' Az általános és a gyógyszerallergiák lekérdezése az adatbázisból, egy táblába összefésülve.
    ''' </summary>
    ''' <returns></returns>
    Private Function GetAllergiakList(ByVal Root As Long) As DataTable

        Dim data1 As DataTable
        Dim data2 As DataTable

        Dim xml As String
        ' General and drug allergies are read from the same Allergiak XML record.
        xml = NucleusApp.DBConn.GetDataXML($"Root={Root} AND RecordType='Allergiak'")

        data1 = XmlFunctions.GetXMLAllListItems(xml, "ALT_ALLERGIAK")
        data2 = XmlFunctions.GetXMLAllListItems(xml, "GYOGYSZ_ALLERGIAK")
        ' When both lists exist, the drug allergy rows are merged into the general table. When the
        ' general list is Nothing, the drug list is returned as is, which may also be Nothing.
        If data1 IsNot Nothing Then
            If data2 IsNot Nothing Then
                data1.Merge(data2)
            End If
        Else
            data1 = data2
        End If

        Return data1
    End Function
    Private Sub PrintBiankoRecept(Root As Long)
        Dim patient = Person.GetPerson(Root, True)
        ' A prescription with zero IDs and empty fields serves as a blank form. Only the patient
        ' header is filled in before printing.
        Dim rPrint = New telroZo.Nucleus.nedRecept.nedRecept(0, 0, 0, Nothing, Nothing, "", "", NucleusApp.PuphaDBDate)
        Dim qty = New PrintQty
        Dim printClass = ReceptPrintQueue.RcptPrintQueue

        ' Printing happens only when the quantity dialog is confirmed, and the chosen count sets
        ' the number of copies. The dialog is disposed in either case.
        If qty.ShowDialog() = DialogResult.OK Then
            rPrint.SetHeader(patient, "1")
            printClass.PrintSingleRcpt(rPrint, NucleusApp.AppConfig.VPrinter.PrinterName, ReceptFormat,
                NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.BoldRecept,
                NucleusApp.AppConfig.VPrinter.OffsetX,
                NucleusApp.AppConfig.VPrinter.OffsetY, Nothing, Nothing,
                NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, False, NucleusApp.ReceptHeader,
                CInt(qty.Quantity.Value))
        End If

        qty.Dispose()
    End Sub

#Region "EESZT"

    Private Sub PrintRecept(sender As Object, send As Boolean, print As Boolean)

        ' The EESZT check is required only when sending. A print-only call skips the check.
        If Not send OrElse IsEESZTOK(True) Then
            Dim pclass = ReceptPrintQueue.RcptPrintQueue
            ' The printer is prepared for a single copy with the current printer settings. If
            ' preparation fails, nothing is printed or sent.
            If pclass.PreparePrinter(NucleusApp.AppConfig.VPrinter.PrinterName, 2009, NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.BoldRecept, NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY, NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, NucleusApp.GlobalOptions.PrintKabszCopy, NucleusApp.ReceptHeader, 1) Then
                ' The chart form is found through the panel that raised the event. Printing starts
                ' and the active drug list is reloaded only when PrintOrSendRecept reports
                ' success.
                Dim LegalForm As nedForm = DirectCast(DirectCast(sender, nedFormPanel).FindForm(), nedForm)
                If EESZTFunctions.PrintOrSendRecept(LegalForm, pclass, Nothing, print, send, EESZT) Then
                    pclass.StartPrinting()
                    UpdateAkutGyogyszerList(DirectCast(LegalForm.Content, Kartonok.VizsgalatiLap))
                End If
            End If
        End If
    End Sub

#End Region


End Class
