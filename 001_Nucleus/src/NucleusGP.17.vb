' Holds three handlers of the NucleusGP form, all working through NucleusApp.DBConn. Ujrafelvétel
' builds a new patient root, master chart and Kartonok row from a deregistered patient's record.
' It copies the options the user ticks, moves the old TAJ rows to the new root and opens the new
' chart. RefreshTorzskarton finds a patient's master chart and refills its list views if that
' chart's form is open. F1Lists picks a pick list for the field where F1 was pressed, in a fixed
' order of fallbacks, and shows it as a popup.
Imports System.Drawing.Printing
Imports System.Text
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZT
Imports telroZo.Common.nedReports
Imports DevComponents.DotNetBar

Partial Public Class NucleusGP

    ''' <summary>
    ''' Re-admits patient ID under a new root and leaves the old root's remaining records in place;
    ''' nothing changes unless the dialog returns a positive value.
    ''' </summary>
    Private Sub Ujrafelvétel(ID As Long)
        Dim objForm As New telroZo.Nucleus.Common.CheckBoxDlg, I As Integer, Rec() As Object, KartonData As DataTable
        Dim NewRootID, NewKartonID As Long, Regszam As Integer
        ' STypes is built up as an SQL IN list: each optional branch appends quoted names with a
        ' trailing comma, and 'KozgyogyEl') always closes it, so the list is never empty; with bit
        ' 1 set it becomes ('Lakcim','Elerhet','Munkahely','KozgyogyEl').
        Dim StrToday As String = Today.ToString("yyyy.MM.dd"), STypes As String = "("

        I = objForm.ShowDialog("Kijelentett beteg visszajelentése", "Átveendő tételek:", NucleusApp.GUI.DPIScale, False,
            New String() {
                "*Lakcímek és elérhetőségek másolása",
                "*Alapstátusz másolása",
                "*Krónikus és korábbi betegségek másolása",
                "*Gyógyszerelés másolása",
                "Csatolt dokumentumok áthelyezése"})
        ' The result is tested below as a bit mask with bits 1, 2, 4, 8 and 16; zero or less skips
        ' everything except disposing the dialog.
        If I > 0 Then
            Cursor.Current = Cursors.WaitCursor
            Regszam = NucleusApp.NewRegiszter()
            ' The register number is padded to five digits (42 gives "00042") and used both as the
            ' record key and inside the XML.
            NewRootID = NucleusApp.DBConn.RunSqlAddRecord("Regiszter", 1, Regszam.ToString("00000"), 0, 0, $"<?xml version=""1.0"" encoding=""utf-8""?><Record REGISZTERSZAM=""{Regszam.ToString("00000")}"" BEJELENT_JC=""Bejelentkezés"" BEJELENT_IDO=""{StrToday}"" />")
            ' Rec(0) is the old personal-data key and Rec(1) its XML; both are needed for the
            ' birth date, sex and the SzemAdatok copy before Rec is reused for prescriptions.
            Rec = NucleusApp.DBConn.RunSqlToRow("SELECT RecordKey, XML FROM DATA WHERE Root=" & ID.ToString & " AND RecordType='SzemAdatok'")

            Dim strBirt As String = XmlFunctions.GetXMLAttribute(Rec(1), "SZUL_IDO")
            ' The chart's expiry is derived from today and the birth date and also serves as the
            ' Torzskart record key.
            Dim strToDate As String = NucleusApplication.CalcTorzskartErv(StrToday, strBirt)
            NewKartonID = NucleusApp.DBConn.RunSqlAddRecord("Torzskart", 1, strToDate, NewRootID, NewRootID, $"<?xml version=""1.0"" encoding=""utf-8""?><Record TORZSKART_KITOLT=""{StrToday}"" TORZSKART_LEJAR=""{strToDate}"" />")
            Dim strType As String
            ' Age decides first, so a 14-year-old boy gets Törzskarton_GY; above 14 only an exact
            ' "1 - Férfi" gives _FI, and any other or missing value gives _NO.
            If Person.CalcEletkor(strBirt, DateIntervals.Year) <= 14 Then
                strType = "Törzskarton_GY"
            ElseIf XmlFunctions.GetXMLAttribute(Rec(1), "NEM") = "1 - Férfi" Then
                strType = "Törzskarton_FI"
            Else
                strType = "Törzskarton_NO"
            End If
            ' Links the new chart record to the new root with status 0, today's date as yyyyMMdd
            ' and the logged-in user's practice.
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Kartonok (RecordID, ROOT, Type, Status, DateOpen, Prx) VALUES(" & NewKartonID.ToString & "," & NewRootID.ToString & ",'" & strType & "',0,'" & Today.ToString("yyyyMMdd") & "'," & NucleusApp.LoggedInUser.Praxis.ToString & ")")
            NucleusApp.DBConn.RunSqlAddRecord("SzemAdatok", 1, Rec(0), NewRootID, NewKartonID, Rec(1))

            If (I And 1) = 1 Then
                STypes &= "'Lakcim','Elerhet','Munkahely',"
            End If
            If (I And 2) = 2 Then
                ' Copies only the old patient's ST rows with the highest REF, resetting REF to 0
                ' and stamping both times with now; if none exist nothing is inserted.
                NucleusApp.DBConn.RunSqlCmd($"INSERT INTO XMLSD(PID,XTY,[REF],[KEY],[XML],RCR,RCH) SELECT {NewRootID},XTY,0,[KEY],[XML],GETDATE(),GETDATE() FROM XMLSD WHERE PID={ID} AND XTY='ST' AND REF=(SELECT MAX(REF) FROM XMLSD WHERE PID={ID} AND XTY='ST')")
            End If

            If (I And 4) = 4 Then
                ' Copies only diagnoses of types A and K.
                NucleusApp.DBConn.RunSqlCmd($"INSERT INTO [DIAG] (PID,DGT,[REF],BNO,BNT,DTM,RCD,CMT,RCR,RCH) SELECT {NewRootID},DGT,0,BNO,BNT,DTM,RCD,CMT,Getdate(),Getdate() FROM DIAG WHERE PID={ID} AND DGT in ('A','K')")
            End If

            STypes &= "'KozgyogyEl')"
            ' Each selected record keeps its type, version, key and XML but is re-parented to the
            ' new root and chart.
            KartonData = NucleusApp.DBConn.RunSqlToTable(String.Format("SELECT RecordType, Version, RecordKey, XML FROM DATA WHERE Root={0} AND RecordType in {1}", ID, STypes))
            If KartonData IsNot Nothing Then
                For Each row As DataRow In KartonData.Rows
                    NucleusApp.DBConn.RunSqlAddRecord(row(0), row(1), row(2), NewRootID, NewKartonID, row(3))
                Next
                KartonData.Clear() : KartonData.Dispose()
            End If

            ' TAJ rows are moved rather than copied, so the old root keeps none.
            NucleusApp.DBConn.RunSqlCmd("UPDATE TAJ SET Root=" & NewRootID.ToString & " WHERE Root=" & ID.ToString)

            If (I And 8) = 8 Then
                ' Only rows of type A with status 0 and no ToID are taken; each becomes a new
                ' Recept record with parent 0 and a Receptek row whose FromID is 0.
                Dim rps As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT RecordID FROM Receptek WHERE Root=" & ID.ToString & " AND Type='A' AND Status=0 AND ToID Is Null")
                For Each rp As String In rps
                    Rec = NucleusApp.DBConn.RunSqlToRow("SELECT RecordKey,XML FROM DATA WHERE ID=" & rp)
                    Dim NewRpID = NucleusApp.DBConn.RunSqlAddRecord("Recept", 1, Rec(0), NewRootID, 0, Rec(1))
                    NucleusApp.DBConn.RunSqlCmd("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, FromID) Values (" & NewRpID.ToString & "," & NewRootID.ToString & ",0,'A',0,0)")
                Next
            End If

            If (I And 16) = 16 Then
                ' Only documents that have an ArchiveFile change root; the rest stay with the old
                ' patient.
                NucleusApp.DBConn.RunSqlCmd("UPDATE Dokumentumok Set Root = " & NewRootID.ToString & " WHERE Root=" & ID.ToString & " AND ArchiveFile Is Not Null")
            End If

            Cursor.Current = Cursors.Arrow

            ' In the old search mode the cached patient list swaps the old ID for the new one;
            ' otherwise the search form's lists are reset.
            If NucleusApp.AppConfig.UseOldSearchMode Then
                NucleusApp.Betegek.Remove(ID)
                NucleusApp.Betegek.Add(NewRootID)
            Else
                NucleusApp.AppForms.BetegKereso.ResetLists()
            End If
            OpenKarton(NewKartonID)
        End If

        ' The dialog is disposed whether or not the user confirmed.
        objForm.Dispose()
    End Sub

    ''' <summary>
    ''' Uses the first chart of the root whose type starts with Törzskarton or is
    ''' AmbulansBetegKarton; a RootID of zero or less leaves KartonID at 0, so nothing happens.
    ''' </summary>
    Private Sub RefreshTorzskarton(RootID As Long)
        Dim KartonID As Long
        If RootID > 0 Then KartonID = CLng(NucleusApp.DBConn.RunScalarQry($"SELECT RecordID FROM Kartonok WHERE ROOT={RootID} AND (Type like 'Törzskarton%' OR Type = 'AmbulansBetegKarton')"))
        If KartonID > 0 Then
            ' FindForm returns Nothing when that chart is not open, in which case there is nothing
            ' to refresh.
            Dim Form As nedForms.nedForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Karton, KartonID), nedForms.nedForm)
            If Form IsNot Nothing Then
                PopulateTorzskartonListViews(CType(Form.Content, Kartonok.Torzskarton), Form, RootID, KartonID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries in order: NucleusApp.Sablonok, panel-specific fields, report-specific fields, then a
    ''' generic LISTS lookup, and finally shows any non-empty list as a popup.
    ''' </summary>
    Private Sub F1Lists(tPanel As Object, tForm As Object, e As telroZo.Common.oEventArgs)
        ' Returns while another popup is visible.
        If NucleusApplication.IsPopupVisible() Then Return
        Dim GenList As List(Of String) = Nothing, ListView As nedListView = Nothing, strSql As String, EventHandlerF1 As EventHandler = Nothing, LstMode As nedPopup.ListMode = nedPopup.ListMode.SingleSelection
        ' B is the control that raised F1, F its text used as a search filter, and Sp the field
        ' key that selects the list.
        Dim B As Control = CType(e.Target, Control), F As String = B.Text, Sp As String = e.Source

        ' When Sablonok returns True, every field-specific branch is skipped and only the generic
        ' lookup and popup steps run.
        If Not NucleusApp.Sablonok(Sp, B.Parent, F, GenList) Then

            If TypeOf tPanel Is nedFormPanel Then
                Dim tCont As nedFormPanel = CType(tPanel, nedFormPanel)
                ' Inside a panel named ISKOLA every field is handled as ISKOLA.
                If CType(tCont, Control).Name = "ISKOLA" Then Sp = "ISKOLA"

                Select Case Sp
                    Case "AZON_SZ"
                        NucleusApplication.ShowPopup(New AzonSzamExt(B), B)
                        Exit Sub

                    Case "TTT"
                        ' This branch hands the field to the recipe form's F2 handler and sets no
                        ' list, so the generic lookup below still runs for TTT.
                        nedRecept.nedReceptForm.FKeyHandler(B, New KeyEventArgs(Keys.F2))

                    Case "Megjegyzés"
                        If CType(tCont, Control).Name = "OENO_LISTA" Then
                            ListView = CType(tCont.GetControl("OENOList", False), nedTableView).TableControl
                            ' The list is offered only when the selected row's first column holds
                            ' one of these two codes; otherwise GenList stays Nothing.
                            If ListView IsNot Nothing AndAlso ListView.SelectedItems.Count > 0 AndAlso (ListView.SelectedItems(0).SubItems(0).Text = "43591" Or ListView.SelectedItems(0).SubItems(0).Text = "43592") Then
                                GenList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='FluAB_OK210' or Name='Vaxi_OK2010' ORDER BY Code")
                            End If
                        End If
                    Case "ELL_OK"
                        ' Code 7 is left out of this list.
                        GenList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='ELL_OK' AND CODE<>'7' ORDER BY Code")

                    Case "APA_TAJ", "ANYA_TAJ"
                        GondTAJChanged(CType(tPanel, nedFormPanel), tCont.GetControl(Sp, False), True)

                    Case "INTEZMENY"
                        ' Several branches query only above a minimum text length: INTEZMENY over
                        ' 4, BNO_NEV over 3, SZUL_HELY over 2; shorter text, such as "Buda" here,
                        ' falls through to the generic lookup.
                        If Len(F) > 4 Then
                            GenList = NucleusApp.DBConn.RunSqlToList("SELECT KGY_KOD + ' - ' + INTEZMENY + ', ' + KGY_NEV AS INEV FROM INTEZMENYEK WHERE KGY_KOD like '%" & Replace(F, "'", "''") & "%' ORDER BY KGY_KOD")
                        End If

                    Case "KGY_KOD"
                        GenList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='INTEZMENY' AND Value LIKE '%" & Replace(F, "'", "''") & "%' ORDER BY Code")
                        ' If the name filter matches nothing, the whole INTEZMENY list is shown
                        ' instead.
                        If GenList.Count = 0 Then GenList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='INTEZMENY' ORDER BY Code")

                    Case "Gyógyszerallergiák"
                        GenList = NucleusApp.DBConn.RunSqlToList("SELECT ATCNEV FROM ATC WHERE ATCKOD in (SELECT Code FROM Lists WHERE Name = 'Gyógyszerallergiák') ORDER BY ATCNEV")

                    Case "BNO_NEV"
                        If Len(F) > 3 Then
                            GenList = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE NEV like '%" & Replace(F, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
                        End If

                    Case "BNO", "BNO_V"
                        ' With at most one character the BNO code browser opens and no popup list
                        ' follows.
                        If Len(F) > 1 Then
                            GenList = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE BNO like '%" & Replace(F, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
                        Else
                            BNO_F1(B, New KeyEventArgs(Keys.F1))
                            Exit Sub
                        End If

                    Case "OENO_NEV"
                        GenList = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_NEV like '%" & Replace(F, "'", "''") & "%' ORDER BY OENO_NEV")

                    Case "OENO_KOD"
                        ' Codes match by prefix, while OENO_NEV above matches the name anywhere.
                        GenList = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_KOD like '" & Replace(F, "'", "''") & "%' ORDER BY OENO_KOD")

                    Case "SZUL_HELY"
                        If Len(F) > 2 Then
                            GenList = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE HELYSEG like '" & Replace(F, "'", "''") & "%' ORDER BY HELYSEG")
                        End If

                    Case "HELYSEG"
                        ' The town list is filtered by the panel's IR_SZAM value, not by the text
                        ' in B.
                        GenList = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM = '" & Replace(tCont.GetControlValue("IR_SZAM"), "'", "''") & "' ORDER BY HELYSEG")

                    Case "ISKOLA"
                        ' Only the selection handler is set here; the list itself comes from the
                        ' generic lookup under the key ISKOLA.
                        EventHandlerF1 = AddressOf telroZo.Nucleus.Common.Sablonok.IntezmAddress

                End Select
            End If

            ' Runs after the panel section, so Sp may already have been changed above.
            If TypeOf tForm Is nedReportForm Then
                If Sp = "Szöveg" Or Sp = "Szöveg_" Then Sp = "BEUT_SABLON"
                Select Case Sp
                    Case "STATUSZ", "KEZELESEK", "TOV_THERAPI", "OSSZEFOGLALO"
                        ' Only renames Sp for the ORSZIBEUT report, for example STATUSZ to
                        ' ORSZI_STATUSZ; the Select does not re-evaluate, so the list comes from
                        ' the generic lookup.
                        If CType(tForm, nedReportForm).ReportName = "ORSZIBEUT" Then Sp = "ORSZI_" & Sp
                    Case "ORSZI_ALAPBET"
                        GenList = Person.GetKronbetegsList(CType(tForm, nedReportForm).RootID, 1)
                        EventHandlerF1 = AddressOf OrsziF1
                    Case "ORSZI_BETEGSEGEK", "KOR_BETEGS"
                        GenList = Person.GetKronbetegsList(CType(tForm, nedReportForm).RootID, 2)
                        LstMode = nedPopup.ListMode.MultipleSelection
                    Case "ORSZI_SZOVODM", "ORSZI_EGYEB_BETEGSEGEK", "DIAGLIST"
                        GenList = Person.GetKronbetegsList(CType(tForm, nedReportForm).RootID, 3)
                        LstMode = nedPopup.ListMode.MultipleSelection
                    Case "TAPZLIST", "THER_KK"
                        ' A single fixed entry; choosing it is handled by OrsziF1.
                        GenList = New List(Of String) From {"Az elmúlt két évre vonatkozó táppénz listájának beillesztése"}
                        EventHandlerF1 = AddressOf OrsziF1
                    Case "KABSZER"
                        ' Lists the patient's prescriptions whose drug ATC starts with N02A but
                        ' not N02AX, or equals N06BA04, each as the record key in brackets
                        ' followed by two drug columns.
                        GenList = NucleusApp.DBConn.RunSqlToList("SELECT Distinct '[' + D.RecordKey + '] ' + G.OEP_NEV + ' ' + G.OEP_KSZ FROM Data D INNER JOIN GYOGYSZ G ON D.RecordKey = G.OEP_TTT AND D.RecordType='Recept' AND ((G.OEP_ATC LIKE 'N02A%' AND G.OEP_ATC NOT LIKE 'N02AX%') OR G.OEP_ATC = 'N06BA04') WHERE ROOT=" & CType(tForm, nedReportForm).RootID)
                        EventHandlerF1 = AddressOf KabszF1
                    Case "GYOGYSZERTAR"
                        GenList = GetGyogyszertarList(CType(tForm, nedReportForm).RootID)
                    Case "ERT1_SZAM", "ERT2_SZAM", "ERT3_SZAM"
                        GenList = GetKabszErtList(CType(tForm, nedReportForm).RootID)
                End Select
            End If
        End If

        If GenList Is Nothing Then
            If Sp = "DOC_TYPE" Then Sp = "Dok.típusok"
            If Sp = "VENKORL" Or Sp = "ALKVEL_KORL" Or Sp = "KORFELT" Then Sp = "JOGS_KORL"

            ' The ListType of the matching Sablonok entry decides the query shape; an unknown
            ' GOND_ key without an entry is treated as a coded list.
            strSql = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ListType FROM LISTS WHERE Name='Sablonok' AND Code='" & Replace(Sp, "'", "''") & "'"))
            If strSql Is Nothing AndAlso Sp.StartsWith("GOND_") Then strSql = "g"
            Select Case strSql

                Case "TwoLevel"
                    ' TwoLevel lists show distinct codes, coded lists "Code - Value", text lists
                    ' Value, and any other type just Code.
                    GenList = NucleusApp.DBConn.RunSqlToList("SELECT Distinct Code FROM LISTS WHERE Name='" & Replace(Sp, "'", "''") & "' ORDER BY Code")
                Case "g", "CodedItem"
                    GenList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='" & Replace(Sp, "'", "''") & "' ORDER BY Code")

                Case "TextItem", "TextItem2"
                    GenList = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM LISTS WHERE Name='" & Replace(Sp, "'", "''") & "' ORDER BY Value")
                Case "Xml"
                    ' This reads a value into strSql and builds no list, so the popup step below
                    ' shows nothing.
                    strSql = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM LISTS WHERE Name='" & Replace(Sp, "'", "''") & "'"))
                Case Else
                    GenList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM LISTS WHERE Name='" & Replace(Sp, "'", "''") & "' ORDER BY Code")
            End Select
        End If

        ' An empty or missing list shows no popup; with a handler the choice goes to the template
        ' through it, otherwise straight into the control.
        If GenList IsNot Nothing AndAlso GenList.Count > 0 Then
            If EventHandlerF1 Is Nothing Then
                NucleusApplication.ShowPopup(LstMode, GenList, B, nedPopup.SelectionAction.SendValueToControl)
            Else
                NucleusApplication.ShowPopup(LstMode, GenList, B, nedPopup.SelectionAction.SendValueToTemplate, EventHandlerF1)
            End If
            GenList.Clear()
        End If

    End Sub

End Class
