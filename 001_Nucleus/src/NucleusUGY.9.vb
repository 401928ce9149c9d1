' Serves the NucleusUGY form in several areas: popups listing a patient's earlier visit-sheet
' values, a birth-date correction dialog, a database version check, and creating, saving, copying
' and extending RTF documents. The history popup reads Kartonok rows joined to Data rows, fills a
' string array per sheet, trims it and passes it to a popup control. For documents, NewRtfDoc
' opens a document, fills its text fields and registers it with FormMgr. SaveDoc fills in a
' missing type and title before calling SaveRTFDocToDB, and SaveReportCopy re-parents a report or
' document and then reuses SaveReport or SaveDoc. Upgrade1 and Upgrade2 each create tables and
' indexes inside one transaction on the shared NucleusApp.DBConn, and they write a config marker
' only after a commit.
Imports System.Xml
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.FormManager
Imports telroZo.Nucleus.Common.DataModel.Adatlap
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.DataModel.BizOrderHelper
Imports telroZo.Nucleus.Common.DataModel.KozlemenyHelper
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports System.Reflection
Partial Public Class NucleusUGY

    ''' <summary>
    ''' Shows a popup of a patient's earlier visit-sheet values for one field. The appearances list
    ''' and a button (the earlier sheets) are special cases, where the popup shows whole visit sheets as RTF.
    ''' </summary>
    Private Sub ShowHistoryPopup(Root As Long, tPanel As nedFormPanel, Target As Control)
        ' The appearances list and any button show whole earlier sheets as RTF. Every other target
        ' shows only the value of its own field from each earlier sheet.
        If Target.Name = "_MEGJELENESEK" OrElse TypeOf Target Is ButtonBase Then
            Dim vSelID As Long
            Dim DT As DataTable
            ' For the button, the query takes every sheet whose EXTRAID is this patient's root,
            ' leaves out the sheet open in tPanel, and sorts the rest newest first.
            If TypeOf Target Is ButtonBase Then
                ' The button (Korábbi vizsgálati lapok) shows the patient's other sheets.
                DT = NucleusApp.DBConn.DBClient.RunSqlToTable("SELECT K.RecordID,D1.RecordKey,D2.XML,D1.Created FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.ID " &
                                                              "LEFT OUTER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Diagnozis' WHERE K.Type='VizsgalatiLap' AND K.EXTRAID=@Root AND K.RecordID<>@Rec ORDER BY D1.Created Desc",
                                                              "@Root", Root, "@Rec", tPanel.RecordID)
            Else
                ' The list view's first column of the first selected item holds a sheet record ID.
                ' If that text does not parse as a number, no popup is shown.
                If Not Long.TryParse(TryCast(Target, nedListView).SelectedItems(0).SubItems(0).Text, vSelID) Then Return
                ' Filtering on one RecordID means this query returns at most the one selected
                ' sheet. The same column layout as the button query lets the loop below handle
                ' both.
                DT = (NucleusApp.DBConn.RunSqlToTable("SELECT K.RecordID,D1.RecordKey,D2.XML,D1.Created FROM Kartonok K " &
                                                      "INNER JOIN Data D1 ON K.RecordID=D1.ID " &
                                                      "LEFT OUTER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Diagnozis'" &
                                                      String.Format(" WHERE K.Type='VizsgalatiLap' AND K.RecordID={0} ORDER BY D1.Created Desc", vSelID)))
            End If
            ' A Nothing table ends the method without a popup.
            If DT Is Nothing Then Return
            Dim IX As Integer
            IX = 0
            Dim VA As String
            Dim vValues(,) As String
            ' The array is sized for every row. Column 0 holds the label and column 1 the RTF, but
            ' only rows with non-empty RTF are filled. IX counts the filled rows.
            ReDim vValues(DT.Rows.Count - 1, 1)
            For Each DR As DataRow In DT.Rows
                VA = GetVizsgLapRtf(Root, CLng(DR("RecordID")), "Arial", 9)
                If Not String.IsNullOrEmpty(VA) Then
                    If Not IsDBNull(DR("XML")) Then
                        ' The label is "yyyy.MM.dd HH:mm" followed by the sheet's first DIAGNOZIS
                        ' item in parentheses, formatted as "BNO - BNO_NEV". Without a diagnosis
                        ' record only the timestamp is used.
                        vValues(IX, 0) = Format(DR("Created"), "yyyy.MM.dd HH:mm") & " (" & XmlFunctions.GetXMLListFirstItemFormatted(CStr(DR("XML")), "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"}) & ")"
                    Else
                        vValues(IX, 0) = Format(DR("Created"), "yyyy.MM.dd HH:mm")
                    End If
                    vValues(IX, 1) = VA
                    IX += 1
                End If
            Next
            ' Array.Copy treats a rectangular array as one flat row-major sequence. Because both
            ' arrays have two columns, the first IX*2 elements are exactly the first IX rows. For
            ' example, with 5 rows and 3 kept, 6 elements fill a 3x2 array.
            If IX > 0 Then
                Dim VA1(,) As String
                ReDim VA1(IX - 1, 1)
                Array.Copy(vValues, VA1, IX * 2)
                Array.Clear(vValues, 0, vValues.Length)
                NucleusApplication.ShowPopup(New FieldHistoryCtlRtf(Target, VA1), Target)
            End If
        Else
            ' For a single field, each earlier sheet's record of the panel's RecordType (D3) is
            ' read together with that sheet's diagnosis record (D2).
            Dim rType As String
            rType = tPanel.RecordType
            Dim vRecID As Long
            vRecID = tPanel.RecordID
            Dim mSql As String
            ' Single quotes in RecordType are doubled before it is embedded in the SQL literal.
            ' Root is a Long, so it is inserted as a plain number.
            mSql = "SELECT D1.RecordKey,D2.XML XML2,D3.XML XML3,D1.Created FROM Kartonok K " &
                   "INNER JOIN Data D1 ON K.RecordID=D1.ID " &
                   "LEFT OUTER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Diagnozis'" &
                   String.Format(" INNER JOIN Data D3 ON D1.ID=D3.Root AND D3.RecordType='{0}' WHERE K.EXTRAID={1} AND K.Type='VizsgalatiLap'", Replace(rType, "'", "''"), Root)
            ' A saved panel shows only records with a lower ID than its own. An unsaved panel
            ' (RecordID 0) shows all of the patient's records of that type.
            If vRecID > 0 Then
                mSql &= " AND D3.ID<" & vRecID
            End If
            mSql &= " ORDER BY D1.Created Desc"
            Dim DT As DataTable
            DT = NucleusApp.DBConn.RunSqlToTable(mSql)
            If DT Is Nothing Then Return
            Dim DL As String
            DL = Target.Name
            Dim IX As Integer
            IX = 0
            Dim vValues(,) As String
            ' There are three columns: the label, the text shown, and the DIAGNOZIS XML fragment,
            ' which is empty for other fields.
            ReDim vValues(DT.Rows.Count - 1, 2)
            Dim VA As String
            Dim VXM As String
            ' For a RichTextBox, the XML attribute read is the control name prefixed with "_", not
            ' the bare name.
            If TypeOf Target Is RichTextBox Then DL = "_" & DL
            For Each DR As DataRow In DT.Rows
                ' The DIAGNOZIS list node is wrapped in a Record element so the list helper can
                ' format each item as "BNO - BNO_NEV". Each line is cut to 55 characters plus
                ' "...", so a 70-character entry shows as 58 characters, and every line ends with
                ' CRLF.
                If DL = "DIAGNOZIS" Then
                    VXM = "<Record DIAGNOZIS="""">" & XmlFunctions.GetXMLListItemNode(CStr(DR("XML3")), "Record", DL) & "</Record>"
                    Dim VL As List(Of String)
                    VL = XmlFunctions.GetXMLAllListItemsFormatted(VXM, "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"})
                    VA = ""
                    If VL IsNot Nothing AndAlso VL.Count > 0 Then
                        For Each drw As String In VL
                            If Len(drw) > 55 Then
                                VA &= Left(drw, 55) & "..." & vbCrLf
                            Else
                                VA &= drw & vbCrLf
                            End If

                        Next
                    End If
                Else
                    ' Any other field is a plain attribute of the D3 record. VXM stays empty
                    ' because there is no list to carry.
                    VXM = ""
                    VA = XmlFunctions.GetXMLAttribute(CStr(DR("XML3")), DL)
                End If

                ' Sheets where the field is empty are skipped, so the popup lists only sheets that
                ' had a value.
                If Not String.IsNullOrEmpty(VA) Then
                    If Not IsDBNull(DR("XML2")) Then
                        vValues(IX, 0) = Format(DR("Created"), "yyyy.MM.dd HH:mm") & " (" & XmlFunctions.GetXMLListFirstItemFormatted(CStr(DR("XML2")), "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"}) & ")"
                    Else
                        vValues(IX, 0) = Format(DR("Created"), "yyyy.MM.dd HH:mm")
                    End If
                    vValues(IX, 1) = VA
                    vValues(IX, 2) = VXM
                    IX += 1
                End If
            Next
            ' The same row-major trim applies here with three columns per row, copying IX*3
            ' elements.
            If IX > 0 Then
                Dim vValues2(,) As String
                ReDim vValues2(IX - 1, 2)
                Array.Copy(vValues, vValues2, IX * 3)
                Array.Clear(vValues, 0, vValues.Length)
                NucleusApplication.ShowPopup(New FieldHistoryCtl(Target, vValues2, 230), Target)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The choice dialog offers one option. An answer of 1 selects it, and any other answer does
    ''' nothing.
    ''' </summary>
    Friend Sub UserKorrekciok()
        Dim TD As New ValasztasDlg
        Dim vAns As Integer
        vAns = TD.ShowDialog("Korrekciós lehetőségek", NucleusApp.GUI.DPIScale, New String() {"Hibás születési dátum javítása - jelentés hibalista alapján"})
        TD.Dispose()
        Select Case vAns
            Case 1
                Dim pDLG As PanelDialog
                pDLG = New PanelDialog("TAJ - születési dátum eltérés javítása", "JavTAJSzul", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale) With {.TopMost = True}
                If pDLG.ShowDialog = DialogResult.OK Then
                    Dim tTAJ As String
                    Dim tSZIDO As String
                    Dim vRootID As Long
                    tTAJ = pDLG.GetDialogPanel.GetControlValue("TAJSZAM")
                    tSZIDO = pDLG.GetDialogPanel.GetControlValue("SZUL_IDO")
                    ' The TAJ number is quoted by doubling single quotes. A Root of 0 or less is
                    ' reported as an unknown TAJ number.
                    vRootID = CLng(NucleusApp.DBConn.RunScalarQry("SELECT Root FROM TAJ WHERE TAJ='" & Replace(tTAJ, "'", "''") & "'"))
                    If vRootID > 0 Then
                        Dim vXml As String
                        Dim xSZIDO As String
                        Dim xName As String
                        ' The patient's root XML supplies the stored birth date and the name,
                        ' built as "CSALADI_NEV KERESZTNEV", for the confirmation message and the
                        ' new RecordKey.
                        vXml = CStr(NucleusApp.DBConn.RunScalarQry("SELECT XML FROM Data WHERE ID=" & vRootID))
                        xSZIDO = XmlFunctions.GetXMLAttribute(vXml, "SZUL_IDO")
                        xName = XmlFunctions.GetXMLAttributesFormatted(vXml, "Record", "{0} {1}", {"CSALADI_NEV", "KERESZTNEV"})
                        If MsgBox("Paciens neve: " & xName & vbCrLf &
                                  "Korábban rögzített szül. dátum: " & xSZIDO & vbCrLf &
                                  "Javított szül. dátum: " & tSZIDO & vbCrLf & vbCrLf &
                                  "Biztos, hogy végrehajtja a módosítást?", MsgBoxStyle.YesNo, "TAJ - szül.idő változtatás") = MsgBoxResult.Yes Then
                            ' Every SzemAdatok record under the patient's cards (Kartonok.ExtraID
                            ' = root) gets the RecordKey "name (new date)". The SZUL_IDO="old"
                            ' text in its XML is replaced as a string, so only XML holding exactly
                            ' the old date is changed. Each value is quoted by doubling single
                            ' quotes.
                            NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE [Data] Set RecordKey='{0} ({1})', XML=Replace(XML,'SZUL_IDO=""{2}""','SZUL_IDO=""{3}""') WHERE RecordType='SzemAdatok' AND Root in (SELECT RecordID FROM Kartonok where ExtraID={4})", Replace(xName, "'", "''"), Replace(tSZIDO, "'", "''"), Replace(xSZIDO, "'", "''"), Replace(tSZIDO, "'", "''"), vRootID))
                            MsgBox("A módosítások végrehajtásra kerültek.")
                        End If
                    Else
                        MsgBox("Az adatbázisban nincs ilyen TAJ szám", MsgBoxStyle.Exclamation)
                    End If
                End If
                ' The panel dialog is disposed whether or not it returned OK.
                pDLG.Dispose()
        End Select
    End Sub
    Friend Sub AdminKorrekciok()
        Dim TD As New ValasztasDlg
        Dim vAns As Integer
        vAns = TD.ShowDialog("Korrekciós lehetőségek", NucleusApp.GUI.DPIScale, New String() {""})
        TD.Dispose()

    End Sub

    ''' <summary>
    ''' The database version and the minimum software version are read from Config. If the database
    ''' version differs from the expected one, the embedded update script is run first.
    ''' </summary>
    Private Sub CheckDBVer()

        NucleusApp.DBVersion = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='DBVersion'"))
        Dim vMinSWVer As String
        vMinSWVer = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='MinSWVersion'"))
        If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
            Dim DU As New DBUpdater
            Dim asm As Assembly = Assembly.GetExecutingAssembly()
            ' The manifest resource name must match the embedded file exactly. DBUpdater reads the
            ' commands from the stream and returns the version it reached. An empty result leaves
            ' through JumpOut.
            Using SR As New System.IO.StreamReader(asm.GetManifestResourceStream("Nucleus.UGY_DBUpdateCommands.txt"))
                NucleusApp.DBVersion = DU.ShowDialog(SR)
            End Using
            DU.Dispose()
            If NucleusApp.DBVersion = "" Then NucleusApplication.JumpOut(MainMenu)
        End If
        ' A mismatch that remains after updating is classified by two version comparisons. Each of
        ' the first two cases shows a critical message and calls JumpOut.
        If NucleusApp.DBVersion <> My.Resources.ExpectedDBVersion Then
            If AutoUpdate.CompareVersions(My.Resources.ExpectedDBVersion, NucleusApp.DBVersion) = -1 Then
                MsgBox("Az adatbázis verziószáma eltér a program által elvárt adatbázis verziótól." & vbCrLf &
                       "Valószínűleg hiba történt a legutóbbi frissítés közben." & vbCrLf &
                       "Kérjük vegye fel a kapcsolatot a telroZo Services Kft. Ügyfélszolálatával!", MsgBoxStyle.Critical, "Adatbázis verzió eltérés")
                NucleusApplication.JumpOut(MainMenu)
            ElseIf AutoUpdate.CompareVersions(vMinSWVer, (My.Application.Info.Version.ToString)) = -1 Then
                MsgBox("Az adatbázis verziószáma újabb mint a program által megkívánt adatbázis verzió!" & vbCrLf &
                                "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf &
                                "A minimum szükséges szoftververzió: " & vMinSWVer & vbCrLf &
                                "Ezzel a verzióval az adatbázis nem használható, kérjük pótolja a szükséges frissítéseket!", MsgBoxStyle.Critical, "Adatbázis verzió eltérés")
                NucleusApplication.JumpOut(MainMenu)
            Else
                ' This case only warns; the code then falls through to Connect.
                MsgBox("Az adatbázis verziószáma újabb mint a program által ismert adatbázis verzió!" & vbCrLf &
                                "Valószínűleg ezen a gépen egy vagy több programfrissítés még nem történt meg." & vbCrLf &
                                "Kérjük minnél előbb pótolja a hiányzó frissítéseket!", MsgBoxStyle.Critical, "Adatbázis verzió eltérés")

            End If
        End If
        NucleusApp.DBConn.Connect(True, Nothing)
    End Sub

    ''' <summary>
    ''' sender can be a Long root ID, which gives no parent, a nedForm, or a nedFormPanel, whose
    ''' owning form is used. When VizsglapNeeded is set, the saved BETEGFORGNAPLO panel record
    ''' becomes the parent ID.
    ''' </summary>
    Friend Function NewRtfDoc(sender As Object, RName As String, RVersion As Integer, VizsglapNeeded As Boolean, ReportTitle As String) As RTFDocument
        Dim RNM As String
        Dim RVR As Integer
        Dim TDoc As RTFDocument
        TDoc = Nothing
        Dim vRootID As Long
        Dim vParentID As Long
        Dim PForm As nedForm
        If TypeOf (sender) Is Long Then
            vRootID = CLng(sender)
            vParentID = 0
            PForm = Nothing
        Else
            If TypeOf (sender) Is nedForm Then
                PForm = DirectCast(sender, nedForm)
            Else
                PForm = DirectCast(CType(sender, nedFormPanel).FindForm, nedForm)
            End If
            If VizsglapNeeded And PForm IsNot Nothing Then
                Dim tPanel As nedFormPanel
                tPanel = PForm.FindPanel("BETEGFORGNAPLO")
                ' A form without a BETEGFORGNAPLO panel returns Nothing silently. An unsaved panel
                ' returns Nothing after a warning.
                If tPanel Is Nothing Then Return Nothing
                If tPanel.RecordID > 0 Then
                    vRootID = PForm.ExtraID
                    vParentID = tPanel.RecordID
                Else
                    MsgBox("A dokumentum készítése előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Dokumentum készítés")
                    Return Nothing
                End If
            Else
                vRootID = PForm.ExtraID
                vParentID = 0
            End If
        End If
        RNM = RName
        RVR = RVersion
        ' If LaunchRTFDoc returns Nothing, no document is shown or registered.
        TDoc = NucleusApp.LaunchRTFDoc(RNM, RVR, vRootID, vParentID, OrvosAdatok, ReportTitle, False)
        If TDoc Is Nothing Then Return Nothing
        TDoc.Show()
        Dim vValues() As String
        ' CollectFormData gathers values for the document's text fields from its report panel and
        ' IDs. A Nothing result leaves the fields as they are.
        vValues = CollectFormData(TDoc.GetReportPanel, TDoc.GetTextFields, TDoc.Title, TDoc.RecordID, TDoc.RootID, TDoc.ParentID)
        If vValues IsNot Nothing Then TDoc.PopulateTextFields(vValues)
        NucleusApp.FormMgr.Add(TDoc)
        ' Documents whose name starts with "rtf_Beut" get EESZT disabled, the TEK field preset,
        ' their menu reconfigured, and a template menu built from the RTFSablonokB list ordered by
        ' Code.
        If RNM.StartsWith("rtf_Beut") Then
            TDoc.EnableEESZT(False)
            TDoc.SetTextField("TEK", "Területi ellátásra kötelezett")
            TDoc.ConfigureMenuItems(False, True, False)
            TDoc.AddSablonokMenu(NucleusApp.DBConn.RunSqlToList("SELECT Code FROM lists WHERE Name='RTFSablonokB' ORDER BY Code"), AddressOf RtfSablonCallBack)
        End If
        Return TDoc
    End Function


    ''' <summary>
    ''' Required-field checking runs only for documents that have a panel. A failed check returns
    ''' before anything is written.
    ''' </summary>
    Private Sub SaveDoc(doc As RTFDocument)
        If doc.GetPanelName <> "" AndAlso Not doc.CheckPanel Then
            MsgBox("A dokumentumhoz nincs minden kötelező adat megadva ezért nem lehet elmenteni" & vbCrLf &
                   "Pótolja a hiányzó adatokat, és próbálja újra!", MsgBoxStyle.Exclamation, "Hiányos kitöltés")
            Return
        End If
        ' The "Tovabbkuld" defaults must come before the generic ones below. Otherwise the empty
        ' type would already be "Egyéb dokumentum" and the institution title would never be looked
        ' up. An empty or "Orvosi beutaló" title is replaced by the KGY_NEV of the institution
        ' whose code is in KGY_KOD.
        If doc.GetPanelName.StartsWith("Tovabbkuld") Then
            If doc.DocumentType = "" Then doc.DocumentType = "Beutaló"
            If doc.DocumentTitle = "" OrElse doc.DocumentTitle = "Orvosi beutaló" Then doc.DocumentTitle = CType(NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(doc.GetReportPanel.GetControlValue("KGY_KOD"), "'", "''") & "'"), String)
        End If
        If doc.DocumentType = "" Then doc.DocumentType = "Egyéb dokumentum"
        If doc.DocumentTitle = "" Then doc.DocumentTitle = doc.Title
        If NucleusApp.SaveRTFDocToDB(doc, Nothing) Then
            ' After a successful save, the TOVABBKULDESEK list is rebuilt on the
            ' BetegForgalmiNaplo form for the parent ID. If that form is not open, or has no such
            ' panel, nothing is refreshed.
            If doc.GetPanelName.StartsWith("Tovabbkuld") Then
                Dim FForm As nedForm
                FForm = DirectCast(NucleusApp.FormMgr.FindForm(FormTypes.BetegForgalmiNaplo, doc.ParentID), nedForm)
                If FForm Is Nothing Then Return
                Dim tPanel As nedFormPanel
                tPanel = FForm.FindPanel("TOVABBKULDESEK")
                If tPanel Is Nothing Then Return
                tPanel.PopulateListview("_TOVABBKULDESEK", CreateTovKuldList(doc.ParentID), Nothing)
            End If
        End If
    End Sub

    Private Sub SaveReportCopy(ReportForm As Object)
        Dim RNAME As String
        Dim RVR As String
        Dim RPTitle As Object
        Dim NewParentID As Long
        If TypeOf (ReportForm) Is nedReportForm Then
            Dim RF As nedReportForm
            RF = DirectCast(ReportForm, nedReportForm)
            RNAME = RF.ReportName
            RVR = RF.ReportVersion.ToString
            NewParentID = RF.NewParentID
        Else
            Dim RF As RTFDocument
            RF = DirectCast(ReportForm, RTFDocument)
            RNAME = RF.DocName
            RVR = RF.DocVersion.ToString
            NewParentID = RF.NewParentID
        End If
        ' The report's Status is looked up by name and version. A Status of 1 allows a copy only
        ' when NewParentID is non-zero.
        RPTitle = NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Resources WHERE ResourceType='nedReport' AND ResourceName='" & Replace(RNAME, "'", "''") & "' AND Version=" & RVR)
        If RPTitle IsNot Nothing AndAlso CInt(RPTitle) = 1 AndAlso NewParentID = 0 Then
            MsgBox("Ilyen típusú dokumentumot csak vizsgálati lapon másolhat!", MsgBoxStyle.Exclamation, "Dokumentum másolat készítése")
            Return
        End If
        ' After confirmation, the copy is re-parented to NewParentID and its RecordID is set to 0.
        ' It then goes through the normal save path for its type, SaveReport or SaveDoc.
        If MsgBox("Biztos, hogy létre akarja hozni ennek a dokumentumnak a másolatát?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            If TypeOf (ReportForm) Is nedReportForm Then
                Dim RF As nedReportForm
                RF = DirectCast(ReportForm, nedReportForm)
                RF.ParentID = RF.NewParentID
                RF.RecordID = 0
                SaveReport(RF)
            Else
                Dim RF As RTFDocument
                RF = DirectCast(ReportForm, RTFDocument)
                RF.ParentID = RF.NewParentID
                RF.RecordID = 0
                SaveDoc(RF)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Each menu code selects a text builder called with the document's parent sheet ID. Unknown
    ''' codes leave DC empty, so nothing is inserted.
    ''' </summary>
    Private Sub RtfDocMenuItemClick(doc As RTFDocument, item As String)
        Dim DC As String
        Dim NE As Boolean
        DC = ""
        NE = True
        Select Case item
            Case "21"
                DC = GetPanaszok(doc.ParentID, True)
            Case "22"
                DC = VizsgalatiLap.GetVizsgalatokFormatted(doc.ParentID, True)
            Case "23"
                DC = GetOrvosiVelemeny(doc.ParentID, True)
            Case "26"
                DC = GetVizsgLapRtf(doc.RootID, doc.ParentID, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
            ' Code 25 inserts two blocks: first the formatted list of prescribed medicines, then
            ' the therapy text through the common insert below.
            Case "25"
                DC = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", VizsgalatiLap.FelirtGyogyszerList(doc.ParentID), True)
                doc.InsertText(DC, , True)
                DC = VizsgalatiLap.GetTerapia(doc.ParentID, True)
        End Select
        If Not String.IsNullOrEmpty(DC) Then doc.InsertText(DC, , NE)
    End Sub

    Private Sub UpdateAkutGyogyszerList(VK As VizsgalatiLap)
        VK.LoadAkutGyogyszerLista(Nothing)
    End Sub

    ''' <summary>
    ''' Where an index database file exists, tables are placed ON [Adat] and indexes ON [Index].
    ''' Otherwise the default placement applies.
    ''' </summary>
    Private Sub Upgrade1()
        Dim FG As String = ""
        Dim FGI As String = ""
        Dim notOK As Boolean
        If NucleusApp.DBConn.IndexDBFileExists Then
            FG = " ON [Adat]"
            FGI = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        ' Each statement runs only if all earlier ones succeeded, so each index is created only
        ' after its table exists.
        notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE TEXTD ([TID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[REF] BIGINT NULL,[TTY] NCHAR(2) NOT NULL,[PRI] NCHAR(1) NULL,[TXT] NVARCHAR(2000) NOT NULL,[RCR] datetime NOT NULL,[RCH] datetime NOT NULL)" & FG)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_TTY] ON [TEXTD] ([PID],[TTY])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_REF_TTY] ON [TEXTD] ([PID],[REF],[TTY])" & FGI)

        ' A single failure rolls back every statement in the transaction. The telroZoTask marker
        ' is written only after a commit, so a failed upgrade leaves the marker unchanged.
        If notOK Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20170505")
        End If
    End Sub

    Private Sub Upgrade2()
        Dim FG As String = ""
        Dim FGI As String = ""
        Dim notOK As Boolean
        If NucleusApp.DBConn.IndexDBFileExists Then
            FG = " ON [Adat]"
            FGI = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        ' This upgrade chains more statements with the same all-or-nothing rule. Each table is
        ' followed by its own indexes, and the first failed statement skips everything after it.
        notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE XMLSD ([XID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), [PID] BIGINT NOT NULL, [XTY] NCHAR(2) NOT NULL, [REF] BIGINT NULL, [KEY] NVARCHAR(50) NOT NULL, [XML] NTEXT NOT NULL, [RCR] datetime NOT NULL, [RCH] datetime NOT NULL)" & FG)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY] ON [XMLSD] ([PID],[XTY])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY_REF] ON [XMLSD] ([PID],[XTY],[REF])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [DIAG] ([DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[DGT] NCHAR(1) NOT NULL,[REF] BIGINT NULL,[BNO] NCHAR(5) NOT NULL,[BNT] NVARCHAR(100) NULL,[DTM] NCHAR(10) NULL,[RCD] NCHAR(1) NULL,[CMT] NVARCHAR(200) NULL,[RCR] datetime NOT NULL,[RCH] datetime NOT NULL)" & FG)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT] ON [DIAG] ([PID],[DGT])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT_REF] ON [DIAG] ([PID],[DGT],[REF])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETD ([EED] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[ETY] NCHAR(2) NOT NULL,[REF] BIGINT NOT NULL,[DTM] DATETIME NOT NULL,[STA] INT NOT NULL,[EEP] BIGINT NULL,[EID] NVARCHAR(30) NULL,[EVS] BIGINT NULL,[GID] NVARCHAR(30) NULL,[EDT] DATETIME NULL)" & FG)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_STA] ON [EETD] ([STA])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_ETY_REF] ON [EETD] ([ETY],[REF])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_EID_EVS] ON [EETD] ([EID],[EVS])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETL ([EEL] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[EED] BIGINT NOT NULL,[UID] NVARCHAR(15) NOT NULL,[ECD] INT,[RES] INT,[BCN] NVARCHAR(1000),[ERR] NVARCHAR(1000),[DTM] DATETIME NULL)" & FG)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_EED] ON [EETL] ([EED])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_DTM] ON [EETL] ([DTM])" & FGI)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [IMGD] ([IID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[IMG] IMAGE NOT NULL,[RCR] datetime NOT NULL)" & FG)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ANTSZINT] ([ID] INT IDENTITY (1, 1) NOT NULL, [KGY_KOD] NCHAR(9) NOT NULL, [INT_KOD] NCHAR(4) NOT NULL, [EGYSKOD] NCHAR(9) NULL, [OTH_KOD] NCHAR(6) NOT NULL, [SZAKKOD] NVARCHAR(4) NULL)" & FG)
        If Not notOK Then notOK = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANTSZINT_KGY] ON [ANTSZINT] ([KGY_KOD])" & FGI)

        ' The outcome is handled as in Upgrade1: rollback and an error on any failure, otherwise a
        ' commit followed by the marker update.
        If notOK Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20171025")
        End If
    End Sub

End Class
