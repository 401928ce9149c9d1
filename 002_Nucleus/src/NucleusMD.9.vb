' Gathers a patient's data for an examination sheet and acts on the prescriptions tied to it.
' Record payloads live as XML in the Data table. XmlFunctions turns these list payloads into
' DataTables and back, and after an edit the result is written back with RunSqlUpdtRecord or
' RunSqlAddRecord. The methods share the NucleusApp database connection and printer configuration,
' along with OrvosAdatok.PecsetSzam, ReceptFormat and EESZT. The prescription paths use
' HasPrintedOrSent to decide whether a recipe may still be edited or deleted, and the medication
' lists are refreshed only after a successful change.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Partial Public Class NucleusMD

#Region "Vizsgalat"
    ''' <summary>
    ''' Collects the screenings recorded under the cards whose ROOT is root, leaving out records
    ''' whose own ROOT equals parent. It keeps one row per screening code, carrying the most recent
    ''' date. When nothing is found, the returned table has no columns and no rows.
    ''' </summary>
    Private Function CreateSzuresekList(root As Long, parent As Long) As DataTable
        Dim SZURES As String
        Dim szdat As String
        Dim szkod As String
        Dim sznev As String
        Dim DTR As New DataTable

        ' Rows come back ordered by Created, so the intermediate table receives screenings in
        ' chronological order of their parent records.
        Dim szuresek = NucleusApp.DBConn.RunSqlToTable($"SELECT XML,Created FROM Data WHERE RecordType='Szuresek' AND ROOT IN (SELECT RecordID FROM Kartonok WHERE ROOT = {root}) AND ROOT<> {parent} ORDER BY Created")
        If szuresek IsNot Nothing Then
            Dim DT As DataTable
            Dim RES As New DataTable
            RES.Columns.Add("Dátum", GetType(String))
            RES.Columns.Add("S_KOD", GetType(String))
            RES.Columns.Add("S_NEV", GetType(String))

            For Each r As DataRow In szuresek.Rows
                ' Each Data record holds a list of SZURES items, and every item becomes one row
                ' stamped with its parent record's creation date.
                DT = Common.XmlFunctions.GetXMLAllListItems(r("XML"), "SZURES")
                If DT IsNot Nothing Then
                    For Each rr As DataRow In DT.Rows
                        ' The date is kept as a yyyy.MM.dd string, so a plain text sort on it also
                        ' orders it chronologically.
                        szdat = Format(r("Created"), "yyyy.MM.dd")
                        szkod = rr("S_KOD").ToString()
                        sznev = rr("S_NEV").ToString()
                        RES.Rows.Add(szdat, szkod, sznev)
                    Next
                    DT.Clear()
                    DT.Dispose()
                End If
            Next
            If RES.Rows.Count > 0 Then
                DTR.Columns.Add("Dátum", GetType(String))
                DTR.Columns.Add("SZURES", GetType(String))
                Dim view As New DataView(RES)
                ' Sorting by code and then by date descending puts the newest occurrence of each
                ' code first. The loop below keeps only that first one: if code X appears at two
                ' dates, the later date sorts first and is the row that survives.
                view.Sort = "[S_KOD], [Dátum] DESC"

                Dim lastSzKod As String = ""
                For i As Integer = 0 To view.Count - 1
                    szdat = view(i)("Dátum").ToString
                    szkod = view(i)("S_KOD").ToString
                    sznev = view(i)("S_NEV").ToString
                    ' Only the first row of a run of equal codes is added, and the code and name
                    ' are joined as "code - name" in one column.
                    If lastSzKod <> szkod Then DTR.Rows.Add(szdat, $"{szkod} - {sznev}")
                    lastSzKod = szkod
                Next
                view.Dispose()
                RES.Clear()
            End If
            RES.Dispose()
            szuresek.Clear()
            szuresek.Dispose()
        End If
        Return DTR
    End Function

    ''' <summary>
    ''' Adds the diagnosis selected in the DIAGNOZIS list view to the patient's past-illness list
    ''' (the KorBetegs record), after the user confirms. The form's ExtraID serves as the patient
    ''' root.
    ''' </summary>
    Private Sub KorabbiListabaVetel(ByVal tPanel As nedFormPanel)
        Dim LV As nedListView = tPanel.GetControl("DIAGNOZIS", False)
        Dim myForm As nedForm = tPanel.FindForm
        Dim DTR As DataTable = Nothing
        Dim DTXML As String = ""
        Dim DR As DataRow
        Dim RootID As Long = myForm.ExtraID
        Dim XMLID As Long


        If LV IsNot Nothing Then
            If LV.SelectedItems.Count > 0 Then
                If MsgBox("Biztos, hogy fel kívánja venni a kiválasztott diagnózist a kórelőzmények (korábbi betegségek) listájába?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                    ' Looks up the patient's single KorBetegs record. A positive ID means an
                    ' existing list is loaded and later updated, and otherwise a new record is
                    ' added.
                    XMLID = NucleusApp.DBConn.RunScalarQry($"SELECT ID FROM Data WHERE Root={RootID} AND RecordType='KorBetegs'")
                    If XMLID > 0 Then
                        DTXML = NucleusApp.DBConn.GetDataXML(XMLID)
                    End If
                    If Not String.IsNullOrEmpty(DTXML) Then DTR = Common.XmlFunctions.GetXMLAllListItems(DTXML, "KOR_BETEGSEGEK")
                    ' When there is no stored list, or it could not be parsed, the table is built
                    ' with the five columns the KOR_BETEGSEGEK list uses, so the new row can be
                    ' serialized in the same shape.
                    If DTR Is Nothing Then
                        DTR = New DataTable
                        DTR.Columns.Add("Flag", GetType(String))
                        DTR.Columns.Add("BNO_NEV", GetType(String))
                        DTR.Columns.Add("BNO", GetType(String))
                        DTR.Columns.Add("Felfedezve", GetType(String))
                        DTR.Columns.Add("Lefolyása", GetType(String))
                    End If

                    DR = DTR.NewRow
                    DR(0) = ""
                    ' In the selected list item, sub-item 1 supplies the diagnosis name and
                    ' sub-item 2 the BNO code.
                    DR(1) = LV.SelectedItems(0).SubItems(1).Text
                    DR(2) = LV.SelectedItems(0).SubItems(2).Text
                    DR(3) = Now.Today.ToString("yyyy.MM.dd")
                    DR(4) = ""
                    ' Inserting at index 0 keeps the newest entry at the top of the stored list.
                    DTR.Rows.InsertAt(DR, 0)
                    DTXML = Common.XmlFunctions.CreateXMLListFromDataTable(DTR, "KOR_BETEGSEGEK")
                    DTR.Clear()
                    DTR.Dispose()
                    If XMLID > 0 Then 'Update
                        NucleusApp.DBConn.RunSqlUpdtRecord(XMLID, "KorBetegs", 1, "Korábbi betegségek", RootID, RootID, DTXML)
                    Else
                        NucleusApp.DBConn.RunSqlAddRecord("KorBetegs", 1, "Korábbi betegségek", RootID, RootID, DTXML)
                    End If
                    ' Pushes the new XML into the open master record (törzskarton) view, so it
                    ' shows the change without reloading.
                    RefreshTorzskarton(RootID, "KOR_BETEGSEGEK", DTXML)
                    MsgBox("A kiválasztott diagnózis a korábbi betegségek listájához hozzáadásra került!", MsgBoxStyle.Information, "Felvétel a kórelőzmények közé")
                End If
            Else
                MsgBox("Nincs kiválasztott diagnózis", MsgBoxStyle.Exclamation, "Felvétel a kórelőzmények közé")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same flow as KorabbiListabaVetel, but for the chronic-illness list (KronBetegs). It first
    ''' refuses a diagnosis whose BNO code is already on the list.
    ''' </summary>
    Private Sub KronikusListabaVetel(ByVal tPanel As nedFormPanel)
        Dim LV As nedListView = tPanel.GetControl("DIAGNOZIS", False)
        Dim myForm As nedForm = tPanel.FindForm
        Dim DTR As DataTable = Nothing
        Dim DTXML As String = ""
        Dim DR As DataRow
        Dim RootID As Long = myForm.ExtraID
        Dim XMLID As Long

        If LV IsNot Nothing Then
            If LV.SelectedItems.Count > 0 Then
                If MsgBox("Biztos, hogy fel kívánja venni a kiválasztott diagnózist a krónikus betegségek közé?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                    XMLID = NucleusApp.DBConn.RunScalarQry($"SELECT ID FROM Data WHERE Root={RootID} AND RecordType='KronBetegs'")
                    If XMLID > 0 Then
                        DTXML = NucleusApp.DBConn.GetDataXML(XMLID)
                    End If
                    If Not String.IsNullOrEmpty(DTXML) Then DTR = Common.XmlFunctions.GetXMLAllListItems(DTXML, "KRON_BETEGSEGEK")
                    If DTR IsNot Nothing Then
                        ' The duplicate test compares only the BNO column with the selected item's
                        ' code. On a match, the loaded table is released and the method leaves
                        ' without writing anything.
                        For Each r As DataRow In DTR.Rows
                            If r("BNO").ToString = LV.SelectedItems(0).SubItems(2).Text Then
                                MsgBox("A kiválasztott diagnózis már szerepel a krónikus diagnózisok között!", MsgBoxStyle.Exclamation, "Felvétel krónikus betegségek közé")
                                DTR.Clear()
                                DTR.Dispose()
                                Exit Sub
                            End If
                        Next
                    Else
                        ' A new chronic list has three columns and no Flag or Lefolyása columns.
                        ' The DR indexes below rely on this order.
                        DTR = New DataTable
                        DTR.Columns.Add("BNO_NEV", GetType(String))
                        DTR.Columns.Add("BNO", GetType(String))
                        DTR.Columns.Add("Felfedezve", GetType(String))
                    End If

                    DR = DTR.NewRow
                    DR(0) = LV.SelectedItems(0).SubItems(1).Text
                    DR(1) = LV.SelectedItems(0).SubItems(2).Text
                    DR(2) = Now.Today.ToString("yyyy.MM.dd")
                    DTR.Rows.InsertAt(DR, 0)
                    DTXML = Common.XmlFunctions.CreateXMLListFromDataTable(DTR, "KRON_BETEGSEGEK")
                    DTR.Clear()
                    DTR.Dispose()
                    If XMLID > 0 Then 'Update
                        NucleusApp.DBConn.RunSqlUpdtRecord(XMLID, "KronBetegs", 1, "Krónikus betegségek", RootID, RootID, DTXML)
                    Else
                        NucleusApp.DBConn.RunSqlAddRecord("KronBetegs", 1, "Krónikus betegségek", RootID, RootID, DTXML)
                    End If
                    RefreshTorzskarton(RootID, "KRON_BETEGSEGEK", DTXML)
                    MsgBox("A kiválasztott diagnózis a krónikus betegségek listához hozzáadásra került!", MsgBoxStyle.Information, "Felvétel krónikus betegségek közé")
                End If
            Else
                MsgBox("Nincs kiválasztott diagnózis", MsgBoxStyle.Exclamation, "Felvétel krónikus betegségek közé")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the current medication schedule from prescriptions under Root that have Type 'A',
    ''' Status 0 and no ToID. Each one becomes a row holding the drug name, four dose slots and a
    ''' note.
    ''' </summary>
    Private Function CreateGyogyszerelesList(Root As Long) As DataTable
        Dim RES As New DataTable
        Dim RCPID As Long
        Dim ReceptData As Object()
        Dim SQL As String
        Dim P_NEV As String
        Dim P_DOZIS As String, P1 As String, P2 As String, P3 As String, P4 As String, P5 As String
        Dim P_JAVERV As String
        Dim Hash As Hashtable
        SQL = "SELECT RecordID FROM Receptek WHERE Root=" & Root & " AND Type='A' AND Status=0 AND ToID is null"

        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(SQL)
        If DT IsNot Nothing Then
            RES.Columns.Add("Gyógyszer", GetType(String))
            RES.Columns.Add("Reggel", GetType(String))
            RES.Columns.Add("Délben", GetType(String))
            RES.Columns.Add("Este", GetType(String))
            RES.Columns.Add("Lefekv.előtt", GetType(String))
            RES.Columns.Add("Megjegyzés", GetType(String))

            For Each R As DataRow In DT.Rows
                ' The Receptek row only points at the Data record. The key and the XML of the
                ' recipe are read from Data by that RecordID.
                ReceptData = NucleusApp.DBConn.RunSqlToRow("SELECT RecordKey, XML FROM Data WHERE ID=" & R("RecordID").ToString)
                If ReceptData IsNot Nothing Then
                    ' Only records whose RecordKey starts with "2" are listed, and all others are
                    ' skipped.
                    If ReceptData(0).ToString.Substring(0, 1) = "2" Then
                        P5 = ""
                        P_JAVERV = ""
                        P_DOZIS = ""
                        P1 = ""
                        P2 = ""
                        P3 = ""
                        P4 = ""
                        Hash = Common.XmlFunctions.GetXMLAttributes(ReceptData(1), "Record")
                        If Hash.Count > 0 Then
                            P_NEV = Hash.Item("GYOGYSZER_NEV")
                            P_JAVERV = Hash.Item("JAVERV")
                            P_DOZIS = Hash.Item("DOZIS")
                            ' The dose is split on "-". With at least three parts, these fill
                            ' morning, noon and evening, a fourth part fills before-bed and a
                            ' fifth goes to the note. "1-0-1" gives 1/0/1 with an empty note,
                            ' while a dose with fewer than three parts, such as "1", is placed
                            ' whole in the note.
                            Dim DOZ() As String = P_DOZIS.Split("-")
                            If DOZ.Length > 2 Then
                                P1 = DOZ(0)
                                P2 = DOZ(1)
                                P3 = DOZ(2)
                                If DOZ.Length > 3 Then
                                    P4 = DOZ(3)
                                    If DOZ.Length > 4 Then
                                        P5 = DOZ(4)
                                    End If
                                End If
                            Else
                                P5 = P_DOZIS
                            End If
                            ' A recommended-until value longer than seven characters is read as
                            ' YYYYMMDD and rewritten as YYYY.MM.DD.
                            If P_JAVERV.Length > 7 Then
                                P_JAVERV = P_JAVERV.Substring(0, 4) & "." & P_JAVERV.Substring(4, 2) & "." & P_JAVERV.Substring(6, 2)
                            End If

                            ' A non-empty note shorter than 22 characters is padded with spaces to
                            ' 22, so the appended recommendation suffix starts at the same column
                            ' in every row.
                            If P5 <> "" And P5.Length < 22 Then
                                P5 = Left(P5 & "                      ", 22)
                            End If
                            If P_JAVERV <> "" Then
                                P5 = P5 & "/Jav.érv.: " & P_JAVERV & "/"
                            End If
                            ' A row is added only when the Record element yielded attributes. An
                            ' empty attribute set leaves that prescription out.
                            RES.Rows.Add(P_NEV, P1, P2, P3, P4, P5)
                            Hash.Clear()
                        End If
                    End If
                    ReceptData = Nothing
                End If
            Next
            DT.Clear()
            DT.Dispose()
        End If
        Return RES
    End Function


    ''' <summary>
    ''' Returns the parsed KRON_BETEGSEGEK list from the patient's KronBetegs record, as whatever
    ''' GetXMLAllListItems yields for it.
    ''' </summary>
    Private Function GetKronbetegsList(Root As Long) As DataTable
        Dim TRXML As String = NucleusApp.DBConn.GetDataXML(Root, "KronBetegs")
        Dim TR As DataTable = Common.XmlFunctions.GetXMLAllListItems(TRXML, "KRON_BETEGSEGEK")
        Return TR
    End Function

    ''' <summary>
    ''' Combines the general (ALT_ALLERGIAK) and drug (GYOGYSZ_ALLERGIAK) allergy lists from the
    ''' Allergiak record. If only one list exists it is returned alone, and if neither exists the
    ''' result is Nothing.
    ''' </summary>
    Private Function GetAllergiakList(Root As Long) As DataTable
        Dim TR As Object
        Dim TR2 As Object
        Dim TRXML As String

        TRXML = NucleusApp.DBConn.GetDataXML(Root, "Allergiak")
        TR = Common.XmlFunctions.GetXMLAllListItems(TRXML, "ALT_ALLERGIAK")
        TR2 = Common.XmlFunctions.GetXMLAllListItems(TRXML, "GYOGYSZ_ALLERGIAK")
        If TR IsNot Nothing Then
            If TR2 IsNot Nothing Then
                ' TR is typed Object, so Merge is resolved at run time on the DataTable that
                ' GetXMLAllListItems returned. The drug allergy rows are appended into the general
                ' list's table.
                TR.Merge(TR2)
            End If
            Return DirectCast(TR, DataTable)
        Else
            Return DirectCast(TR2, DataTable)
        End If
    End Function

    ''' <summary>
    ''' Prints blank prescription forms that carry only the patient header. The number of copies
    ''' comes from the PrintQty dialog, and nothing is printed if that dialog is not confirmed with
    ''' OK.
    ''' </summary>
    Private Sub PrintBiankoRecept(Root As Long)
        Dim RCPDoc As nedRecept.nedRecept
        Dim PP As PrintQty
        Dim Printing As nedRecept.ReceptPrintQueue
        Dim Person As Person = DataModel.Person.GetPerson(Root, True)

        ' A recipe with zero IDs and no data gives an empty body. Only the header set from Person
        ' is filled in.
        RCPDoc = New nedRecept.nedRecept(0, 0, 0, Nothing, Nothing, "", "", NucleusApp.PuphaDBDate)
        PP = New PrintQty
        Printing = nedRecept.ReceptPrintQueue.RcptPrintQueue
        If PP.ShowDialog = DialogResult.OK Then
            RCPDoc.SetHeader(Person, "1")
            Printing.PrintSingleRcpt(RCPDoc, NucleusApp.AppConfig.VPrinter.PrinterName, ReceptFormat, NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.BoldRecept,
                                     NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY, Nothing, Nothing,
                                     NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, False, NucleusApp.ReceptHeader, PP.Quantity.Value)

        End If
        PP.Dispose()
    End Sub

    ''' <summary>
    ''' Prints and/or sends the recipes of the sheet behind sender, which must be a nedFormPanel.
    ''' When send is requested, the EESZT check must pass first.
    ''' </summary>
    Private Sub PrintRecept(ByVal sender As Object, Optional ByVal send As Boolean = False, Optional ByVal print As Boolean = True)
        Dim myForm As nedForm
        Dim Printing As nedRecept.ReceptPrintQueue

        If send AndAlso Not IsEESZTOK(True) Then Exit Sub
        Printing = nedRecept.ReceptPrintQueue.RcptPrintQueue
        ' The printer is prepared with the configured printer, format and offsets before any
        ' recipe is collected. If preparation fails, nothing is printed or sent.
        If Printing.PreparePrinter(NucleusApp.AppConfig.VPrinter.PrinterName, ReceptFormat, NucleusApp.AppConfig.VPrinter.Landscape, NucleusApp.AppConfig.BoldRecept,
                NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY,
                NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, NucleusApp.GlobalOptions.PrintKabszCopy, NucleusApp.ReceptHeader, 1) Then
            myForm = CType(CType(sender, nedFormPanel).FindForm(), nedForm) 'EESZT KÜLDÉS
            If telroZo.Nucleus.EESZT.EESZTFunctions.PrintOrSendRecept(myForm, Printing, OrvosAdatok.PecsetSzam, print, send, EESZT) Then
                ' Printing starts only after PrintOrSendRecept reports success. Both medication
                ' lists are then refreshed so they show the new printed or sent state.
                Printing.StartPrinting()
                UpdateAllGyogyszerList(CType(myForm.Content, DataModel.Kartonok.VizsgalatiLap), myForm.RecID)
                UpdateAkutGyogyszerList(CType(myForm.Content, DataModel.Kartonok.VizsgalatiLap))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens a recipe in the prescription form, either to edit it or only to view it. When sender
    ''' is Nothing, ID is a Receptek row ID. Otherwise it is already the Data record ID of the
    ''' recipe.
    ''' </summary>
    Private Sub OpenRecept(sender As nedFormPanel, ByVal ID As Long, ByVal RCPType As String, ByVal Masolat As Boolean)
        Dim myForm As nedForm = Nothing
        Dim RCPDoc As nedRecept.nedRecept
        Dim Person As Person
        Dim RCPData As String
        Dim RCPID As Long = ID
        Dim Torles As Boolean
        Dim PrintDate As Date
        Dim NaploSorszam As String
        Dim RootID As Long
        Dim ParentID As Long
        If sender Is Nothing Then
            ' Without a form context, the Receptek row is resolved to the Data record it refers
            ' to.
            RCPID = NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Receptek WHERE ID=" & ID.ToString)
        End If
        RCPData = NucleusApp.DBConn.GetDataXML("ID=" & RCPID)

        If RCPData IsNot Nothing Then
            Torles = False
            If sender IsNot Nothing Then
                myForm = CType(sender.FindForm, nedForm)
                NaploSorszam = myForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
                RootID = myForm.ExtraID
                ParentID = myForm.RecID
                If sender.Name = "ALL.GYOGYSZEREK" Then Torles = False
            Else
                ' Without a form, the patient root, the parent sheet and the log sequence number
                ' come from the Receptek row joined to its parent Data record.
                Dim Data As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT R.Root, R.Parent,D.RecordKey FROM Receptek R INNER JOIN Data D On R.Parent=D.ID WHERE R.ID=" & ID.ToString)
                RootID = Data(0)
                ParentID = Data(1)
                NaploSorszam = Data(2)
            End If
            Person = DataModel.Person.GetPerson(RootID, True)

            ' Torles here means the recipe may be edited. A copy (Masolat) is always editable, is
            ' dated today and gets ID 0, so that saving it produces a new recipe instead of
            ' overwriting the source.
            If Masolat Then
                Torles = True
                PrintDate = Today.Date
                RCPID = 0
            Else
                ' An existing recipe stays editable only while it has not been printed or sent.
                ' PrintDate is passed to this call and is then formatted into the recipe as
                ' yyyyMMdd.
                Torles = Not nedRecept.Gyogyszereles.HasPrintedOrSent(RCPID, PrintDate)
            End If

            RCPDoc = New nedRecept.nedRecept(RCPID, RootID, ParentID, Nothing, RCPData, PrintDate.ToString("yyyyMMdd"), NaploSorszam, NucleusApp.PuphaDBDate) With {.RCPT_TYPE = RCPType}
            If Torles Then
                RCPDoc.SetHeader(Person, "1")
            End If

            Dim FR As New nedRecept.nedReceptForm("Gyógyszer felírása", NucleusApp.GUI.DPIScale, Torles, RCPDoc, myForm, True)
            If Torles Then
                ' For an editable recipe with a product code that is not the magistral code, the
                ' drug name is refreshed from the database client.
                If RCPDoc.TTT <> "" AndAlso RCPDoc.TTT <> nedRecept.nedRecept.MagisztralisTTT Then
                    RCPDoc.UpdateName(NucleusApp.DBConn.DBClient)
                End If
            End If
            FR.PopulateData()
            FR.Recept.LoadGyogyszer(Not Torles, Nothing, True, OrvosAdatok.PecsetSzam, False) 'Torles, ha nem csak megtekintése a cél
            FR.ShowWarnings()
            ' The handlers are attached before ShowRecept and detached after it, together with the
            ' GyogyszerKereso reset, so the form's events reach this class only while the recipe
            ' is being shown.
            AddHandler FR.GYSZ_FKeyPressed, AddressOf nedRecept.nedReceptForm.FKeyHandler
            AddHandler FR.BNO_F2Pressed, AddressOf Recept_BNO_F2
            AddHandler FR.Save, AddressOf SaveRecept
            FR.ShowRecept()
            If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
                DirectCast(NucleusApp.AppForms.GyogyszerKereso, nedRecept.GyogyszerKereso).B_Receptre.Visible = False
                DirectCast(NucleusApp.AppForms.GyogyszerKereso, nedRecept.GyogyszerKereso).TargetTB = Nothing
            End If

            RemoveHandler FR.GYSZ_FKeyPressed, AddressOf nedRecept.nedReceptForm.FKeyHandler
            RemoveHandler FR.BNO_F2Pressed, AddressOf Recept_BNO_F2
            RemoveHandler FR.Save, AddressOf SaveRecept
            FR.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Deletes a recipe of the sheet behind sender. This is refused once the recipe has been
    ''' printed or sent, and the user must confirm.
    ''' </summary>
    Private Sub DelRecept(ByVal sender As Object, ByVal ID As Long, ByVal RCPType As String)
        Dim myForm As nedForm = sender.FindForm
        Dim ParentID As Long = myForm.RecID
        Dim HasPrinted As Boolean

        HasPrinted = nedRecept.Gyogyszereles.HasPrintedOrSent(ID, ParentID)
        If HasPrinted Then
            NucleusApplication.ShowError("Recept törlése", "A kiválasztott recept már nem törölhető, mert már ki lett nyomtatva vagy be lett küldve eReceptként!", myForm)
            Exit Sub
        End If
        If NucleusApplication.ShowYesNoQuestion("Recept törlése", "Biztos, hogy törölni akarja a kiválasztott receptet?", myForm) Then
            ' The prescription entry is first removed from the sheet. The Receptek row and the
            ' Data record are deleted only if nothing else still refers to the recipe.
            nedRecept.Gyogyszereles.TorolGyogyszFelir(ID, myForm.ExtraID, ParentID)
            If Not nedRecept.Gyogyszereles.HasAnyReference(ID) Then
                NucleusApp.DBConn.RunSqlCmd($"DELETE FROM Receptek WHERE RecordID={ID}")
                DataModel.Data.Delete(ID)
            Else
                If RCPType = "A" Then
                    ' A long-term recipe (type "A") that is still referenced is not deleted. Its
                    ' therapy is marked as ended at this sheet instead.
                    nedRecept.Gyogyszereles.SetTherapyEnd(ID, ParentID)
                End If
            End If

            ' Type "A" recipes refresh the full medication list, and any other type refreshes the
            ' acute list.
            If RCPType = "A" Then
                UpdateAllGyogyszerList(CType(myForm.Content, DataModel.Kartonok.VizsgalatiLap), ParentID)
            Else
                UpdateAkutGyogyszerList(CType(myForm.Content, DataModel.Kartonok.VizsgalatiLap))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Starts or reopens a nurse-log entry for patient ID. If an entry already exists today, the
    ''' user can open today's latest one (Yes), start a new one (No) or stop (Cancel).
    ''' </summary>
    Friend Sub UjNoverBejegyzes(ByVal ID As Long)
        Dim Rec As Object
        Dim XMLData As String
        ' Max over no rows gives a null, so a DBNull result means the patient has no nurse-log
        ' card opened today.
        Rec = NucleusApp.DBConn.RunScalarQry($"SELECT Max(RecordID) FROM Kartonok WHERE Type='Nővérnapló' AND DateOpen='{Now.Today:yyyyMMdd}' AND ROOT={ID}")
        If Not IsDBNull(Rec) Then
            Select Case MsgBox("Ennek a betegnek ma már lett nővérnapló bejegyzés nyitva." & vbCrLf &
                               "Megnyitja a beteg mai utolsó bejegyzését, vagy újat kezd?" & vbCrLf &
                               "(Igen: a mai utolsó bejegyzés megnyitása, Nem: új bejegyzés kezdése)", MsgBoxStyle.YesNoCancel, "Új vizsgálat")
                Case MsgBoxResult.Yes
                    OpenKarton(CLng(Rec))
                    Exit Sub
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If

        Dim Config As New NucleusApplication.ConfigPar("Nővérnapló")
        ' The form is launched only when the Nővérnapló configuration has a positive version.
        If Config.Version > 0 Then
            Dim myform As nedForm = NucleusApp.LaunchForm(Config.Resource, Config.Version, ID, 0, False)
            If myform IsNot Nothing Then
                ' An ApolasiLap with record ID 0 makes the form a new, unsaved nursing sheet under
                ' patient ID.
                myform.Content = New DataModel.Kartonok.ApolasiLap(0, ID)
                Dim P As nedFormPanel = myform.FindPanel("NOVERNAPLO")
                If P IsNot Nothing Then
                    ' The header fields come from the patient's own Data record key, the
                    ' personal-data and master-record keys, and the TAJ number. The personal-data
                    ' record key also becomes the window title.
                    Dim SEQ As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & ID)
                    Dim ALAPADAT As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID & " AND RecordType='SzemAdatok'")
                    Dim TZS As String = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID & " AND RecordType='Torzskart'")
                    Dim SZ_IDO As String = Common.XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML("Root=" & ID & " AND RecordType='SzemAdatok'"), "SZUL_IDO")
                    Dim TAJ As String = NucleusApp.DBConn.RunScalarQry("SELECT TAJ FROM TAJ WHERE Root=" & ID)
                    P.SetControlValue("REGISZTERSZAM", SEQ)
                    P.SetControlValue("_BETEG_ADATAI", ALAPADAT)
                    P.SetControlValue("_TORZSKART_ERV", TZS)
                    myform.Text = ALAPADAT
                    ' Initialized is called after the controls are filled, so the prefilled values
                    ' are part of the form's starting state.
                    myform.Initialized()
                    myform.Refresh()
                End If
            End If
        End If
    End Sub
#End Region
End Class
