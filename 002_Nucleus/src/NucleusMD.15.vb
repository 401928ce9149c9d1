' Shows pick-list popups for form controls and builds the special-purpose lists, serial numbers
' and record edits that back them. F2Lists chooses a list and a callback from the control that
' raised the event, then opens a popup. If it ends up with no items, it passes the same event to
' F1Lists. Two helpers build the list for the SZURES and ADDVIZSG cases. The Series-based
' functions first make sure a counter row exists, then format the next counter value. The
' remaining routines copy a report, open a person's calendar, and remove one vaccination entry
' from the XML list stored in a Data record.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Metro
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusMD

    Private Sub F2Lists(tPanel As nedFormPanel, tForm As Object, e As oEventArgs)

        Dim Items As List(Of String) = Nothing
        Dim ListMode As nedPopup.ListMode
        Dim ProcessFunction As EventHandler = AddressOf NucleusApp.F2PopupCallback

        Dim ControlName As String = e.Source
        ' Either macro-list message replaces the source control name, so the macro cases below are
        ' chosen whatever control raised the event.
        If e.Message = "TorzsLapMakrok" OrElse e.Message = "VizsLapMakrok" Then ControlName = e.Message
        ' On panels whose name starts with Tovabbkuld or equals ORVOSIVELEMENY or DIAGNOZISOK,
        ' both BNO controls are redirected to the BNO_V option codes instead of the full code
        ' list.
        If (ControlName = "BNO" OrElse ControlName = "BNO_NEV") And
            (tPanel.Name.StartsWith("Tovabbkuld") OrElse tPanel.Name = "ORVOSIVELEMENY" OrElse tPanel.Name = "DIAGNOZISOK") Then ControlName = "BNO_V"

        Select Case ControlName

            Case "CSALADI_NEV"

                ' ShowDlg returns the chosen person's ID; zero or less leaves the panel untouched.
                Dim PersonID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
                If PersonID > 0 Then
                    Dim Beteg As Person = Person.GetPerson(PersonID, True)
                    ' The name is split at the first space, so "Kiss Anna Mária" gives "Kiss" and
                    ' "Anna Mária". When there is no space, or the space is the first character,
                    ' the whole name goes to CSALADI_NEV.
                    Dim ctlPos As Object = Beteg.Nev.IndexOf(" ")
                    If ctlPos > 0 Then
                        tPanel.SetControlValue("CSALADI_NEV", Beteg.Nev.Substring(0, ctlPos))
                        tPanel.SetControlValue("KERESZTNEV", Beteg.Nev.Substring(ctlPos + 1))
                    Else
                        tPanel.SetControlValue("CSALADI_NEV", Beteg.Nev)
                    End If
                    ' Only the first four characters of the birth-date string are written.
                    tPanel.SetControlValue("SZULETETT", Beteg.SzulIdo.Substring(0, 4))
                    Dim BetegDataXML As String = NucleusApp.DBConn.GetDataXML($"ID = {PersonID}")
                    ' ELHUNYT is filled only when KIJELENT_JC equals "Meghalt", again from the
                    ' first four characters of KIJELENT_IDO.
                    If GetXMLAttribute(BetegDataXML, "KIJELENT_JC") = "Meghalt" Then tPanel.SetControlValue("ELHUNYT", Mid(GetXMLAttribute(BetegDataXML, "KIJELENT_IDO"), 1, 4))
                    ' The variable is reused for the person's KronBetegs record, and the list view
                    ' is refilled only when that lookup returns XML.
                    BetegDataXML = NucleusApp.DBConn.GetDataXML($"RecordType='KronBetegs' AND Root = {PersonID}")
                    If Not String.IsNullOrEmpty(BetegDataXML) Then tPanel.PopulateListview("KRON_BETEGSEGEK", GetXMLAllListItems(BetegDataXML, "KRON_BETEGSEGEK"), Nothing)
                End If

            Case "INTEZMENY"

                ' The plain query cases keep the default list mode and the F2PopupCallback
                ' callback.
                Items = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT MEGYE FROM INTEZMENYEK ORDER BY MEGYE")

            Case "VIZSGALATOK"

                Items = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='VIZSGALATOK_2' ORDER BY Value")

            Case "BNO", "BNO_NEV"

                Items = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE JEL='FCS' ORDER BY BNO")

            Case "BNO_V"

                If tPanel.Name = "ORVOSIVELEMENY" Then
                    Items = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ExtBNOOpciok' ORDER BY Code")
                Else
                    Items = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='BNOOpciok' ORDER BY Code")
                End If

            Case "SZURES"

                ' tForm is typed Object, so ExtraID is resolved late at run time. These three
                ' cases switch to an auto-selected list view with their own callback.
                Items = CreateSzuresekF2List(tForm.ExtraID, tPanel.RecordRoot)
                ListMode = nedPopup.ListMode.AutoSelectedListView
                ProcessFunction = AddressOf ProcessListViewSzures

            Case "ADDVIZSG"

                Items = AddVizsgF2List(tForm.ExtraID, tPanel.RecordRoot)
                ListMode = nedPopup.ListMode.AutoSelectedListView
                ProcessFunction = AddressOf ProcessListViewADDVIZSG

            Case "AFELH"

                Items = NucleusApp.DBConn.RunSqlToList("SELECT C.Megnevezes+' | '+K.LOT+' | '+C.ME FROM rAnyCikkek C INNER JOIN rAnyKeszlet K ON C.ID=K.CikkId ORDER BY C.Megnevezes, K.LOT")
                ListMode = nedPopup.ListMode.AutoSelectedListView
                ProcessFunction = AddressOf ProcessListViewAFELH

            Case "TorzsLapMakrok"

                ' The macro lists differ only in the argument passed to CreateMakroList, and both
                ' use ProcessMakro as the callback.
                Items = CreateMakroList("1")
                ProcessFunction = AddressOf MacroFunctions.ProcessMakro

            Case "VizsLapMakrok"

                Items = CreateMakroList("2")
                ProcessFunction = AddressOf MacroFunctions.ProcessMakro

            Case "KGY_KOD"

                ' This case opens its own search popup and leaves Items as Nothing, so the code
                ' after the Select also calls F1Lists.
                NucleusApplication.ShowPopup(New IntezmenyKereso(e.Target, NucleusApp.SzolgaltatoAdatok.Megye, "JAR"), e.Target)

            Case Else

                ' For any other control, the LISTS table decides. Only lists of type TwoLevel
                ' produce items here, with single quotes doubled in the name.
                Dim ListType As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT ListType FROM LISTS WHERE Name='{Replace(ControlName, "'", "''")}'"))
                Dim SzotarName As Object = "Lists"
                ' Names found in PrivateLists are read from the SzotarTable dictionary instead of
                ' Lists.
                If Array.IndexOf(NucleusApp.PrivateLists, ControlName) > -1 Then SzotarName = NucleusApp.SzotarTable
                If ListType = "TwoLevel" Then
                    Items = NucleusApp.DBConn.RunSqlToList($"SELECT Distinct Code FROM {SzotarName} WHERE Name='{Replace(ControlName, "'", "''")}' ORDER BY Code")
                End If

        End Select

        ' The popup name is the control name plus "_P". An empty or missing list hands the event
        ' on to F1Lists.
        If Items IsNot Nothing AndAlso Items.Count > 0 Then
            ControlName += "_P"
            NucleusApplication.ShowPopup(ListMode, Items, ControlName, e.Target, nedPopup.SelectionAction.CallFunction, ProcessFunction)
            Items.Clear()
        Else
            F1Lists(tPanel, tForm, e)
        End If

    End Sub

    ''' <summary>
    ''' Lists the CTMR-type Kartonok records of the given root, excluding the record passed as
    ''' Parent, oldest first. Each line is the record ID in brackets, then its creation time as
    ''' yyyy.MM.dd HH:mm, then a fixed label.
    ''' </summary>
    Private Function AddVizsgF2List(Root As Long, Parent As Long) As List(Of String)
        Dim retVal As New List(Of String)
        Dim KarDt As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT D.ID, D.Created, K.[Type] FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID AND K.Root=" & Root.ToString & " AND K.[Type] in ('CTMR') WHERE D.ID<>" & Parent.ToString & " ORDER BY D.Created")
        If KarDt IsNot Nothing Then
            Dim dVal As Date
            For Each DRow As DataRow In KarDt.Rows
                dVal = CDate(DRow.Item(1))
                retVal.Add("[" & DRow.Item(0) & "] " & dVal.ToString("yyyy.MM.dd HH:mm") & " - Képalkotó vizsgálat")
            Next
            KarDt.Clear()
            KarDt.Dispose()
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Lists the screenings that fit the person's sex and age, minus those done too recently. Age
    ''' is counted in years (E); if that is below 1, in months (H); if still below 1, in days (N). A
    ''' five-month-old, for example, is matched as 5 with unit "H".
    ''' </summary>
    Private Function CreateSzuresekF2List(Root As Long, Parent As Long) As List(Of String)
        Dim retVal As New List(Of String)
        Dim tDt As DataTable = CreateSzuresekList(Root, Parent)
        Dim szDt As DataTable
        Dim Beteg As Person = Person.GetPerson(Root, True)
        Dim Eletkor As Integer = Person.CalcEletkor(Beteg.SzulIdo, DateIntervals.Year)
        Dim Idegy As String = "E"
        If Eletkor < 1 Then
            Eletkor = Person.CalcEletkor(Beteg.SzulIdo, DateIntervals.Month)
            Idegy = "H"
        End If
        If Eletkor < 1 Then
            Eletkor = Person.CalcEletkor(Beteg.SzulIdo, DateIntervals.Day)
            Idegy = "N"
        End If
        ' A row matches when its sex is the person's or NULL, and the age lies between KORTOL and
        ' KORIG. When KORIG is NULL, the age must equal KORTOL exactly.
        szDt = NucleusApp.DBConn.RunSqlToTable("SELECT S_KOD, S_NEV, S_TIP, ISM_EV FROM SZURESEK WHERE (NEM = '" & Replace(Beteg.Nem, "'", "''") & "' OR NEM IS NULL) AND IDEGYS = '" & Idegy & "' AND ((" & Eletkor & " BETWEEN KORTOL AND KORIG) OR (" & Eletkor & "=KORTOL AND KORIG IS NULL)) ORDER BY S_KOD")
        If szDt IsNot Nothing Then
            If tDt.Rows.Count > 0 Then
                Dim SzurDat As String, SzurSzam As String
                Dim SzRows() As DataRow
                For Each aRow As DataRow In tDt.Rows
                    SzurDat = CStr(aRow.Item("Dátum"))
                    ' The first three characters of each recorded screening are matched against
                    ' S_KOD.
                    SzurSzam = Mid(CStr(aRow.Item("SZURES")), 1, 3)
                    SzRows = szDt.Select($"S_KOD='{SzurSzam}'")
                    Dim szIsm As Integer
                    For i As Integer = 0 To SzRows.Length - 1
                        ' A missing repeat interval counts as one year.
                        If IsDBNull(SzRows(i).Item("ISM_EV")) Then
                            szIsm = 1
                        Else
                            szIsm = SzRows(i).Item("ISM_EV")
                        End If
                        ' The years elapsed since the recorded screening date are compared with
                        ' the interval. With an interval of 3, a screening done 2 years ago drops
                        ' the code from the offer.
                        If Person.CalcEletkor(SzurDat, DateIntervals.Year) < szIsm Then
                            szDt.Rows.Remove(SzRows(i))
                        End If
                    Next
                Next
                tDt.Clear()
                tDt.Dispose()
            End If
            ' Each remaining code becomes a line such as "[S_KOD] S_NEV".
            For Each aRow As DataRow In szDt.Rows
                retVal.Add("[" & aRow.Item("S_KOD") & "] " & aRow.Item("S_NEV"))
            Next
            szDt.Clear()
            szDt.Dispose()
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Creates the counter row at 0 on first use of the key, then takes the next value. The result
    ''' is the key's last six characters, "N", and the counter padded to two digits. Counter 7 gives
    ''' "N07", while 123 gives "N23", because Right keeps only two digits.
    ''' </summary>
    Private Function NewNoverNaploSorszam(NaploKey As String) As String
        If NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Series WHERE SerieName='" & Replace(NaploKey, "'", "''") & "'") Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Series (SerieName, Counter) Values('" & Replace(NaploKey, "'", "''") & "',0)")
        End If
        Dim nSzam As Integer = NucleusApp.DBConn.GetNewSerieNum(NaploKey)
        If nSzam > 0 Then
            Return Right(NaploKey, 6) & "N" & Right("0" & nSzam, 2)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same counter handling; the result is the key's last three characters plus the counter as six
    ''' digits, so 42 becomes "000042".
    ''' </summary>
    Private Function NewEllatasNaploSorszam(NaploKey As String) As String
        If NucleusApp.DBConn.RunScalarQry($"SELECT 1 FROM Series WHERE SerieName='{Replace(NaploKey, "'", "''")}'") Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd($"INSERT INTO Series (SerieName, Counter) Values('{Replace(NaploKey, "'", "''")}',0)")
        End If
        Dim nSzam As Integer = NucleusApp.DBConn.GetNewSerieNum(NaploKey)
        If nSzam > 0 Then
            Return Right(NaploKey, 3) & Right("00000" & nSzam, 6)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' When Workplacecode is "0", the counter is formatted as three digits (5 gives "005").
    ''' Otherwise the workplace code is prefixed to a two-digit counter (code "3" and 5 give "305").
    ''' In both cases the key's last six characters come first.
    ''' </summary>
    Private Function NewNaploSorszam(NaploKey As String) As String
        If NucleusApp.DBConn.RunScalarQry("SELECT 1 FROM Series WHERE SerieName='" & Replace(NaploKey, "'", "''") & "'") Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO Series (SerieName, Counter) Values('" & Replace(NaploKey, "'", "''") & "',0)")
        End If
        Dim nSzam As Integer = NucleusApp.DBConn.GetNewSerieNum(NaploKey)
        If nSzam > 0 Then
            Return Right(NaploKey, 6) & IIf(NucleusApp.AppConfig.Workplacecode = "0", nSzam.ToString("000"), NucleusApp.AppConfig.Workplacecode & nSzam.ToString("00"))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Keying the series by today's date as yyyyMMdd gives a separate counter per day, and the
    ''' number starts with yyMMdd.
    ''' </summary>
    Private Function NewNaploSorszam() As String
        Dim aKey As String = Today.ToString("yyyyMMdd")
        Return NewNaploSorszam(aKey)
    End Function

    ''' <summary>
    ''' A report whose Resources status is 1 can only be copied when NewParentID is nonzero. Any
    ''' other report is copied after confirmation: it is moved under NewParentID and its RecordID is
    ''' cleared before SaveReport runs.
    ''' </summary>
    Private Sub SaveReportCopy(ReportForm As nedReportForm)
        Dim Status As Object = NucleusApp.DBConn.RunScalarQry("SELECT Status FROM Resources WHERE ResourceType='nedReport' AND ResourceName='" & Replace(ReportForm.ReportName, "'", "''") & "' AND Version=" & ReportForm.ReportVersion.ToString)
        If Status IsNot Nothing AndAlso DirectCast(Status, Integer) = 1 AndAlso ReportForm.NewParentID = 0 Then
            MsgBox("Ilyen típusú dokumentumot csak vizsgálati lapon másolhat!", MsgBoxStyle.Exclamation, "Dokumentum másolat készítése")
        Else
            Dim aMsg As String = "Biztos, hogy létre akarja hozni ennek a dokumentumnak a másolatát?"
            If MsgBox(aMsg, MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                ReportForm.ParentID = ReportForm.NewParentID
                ReportForm.RecordID = 0
                SaveReport(ReportForm)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With ACLs enabled, the doctor's stamp number is passed to the calendar; otherwise Nothing is
    ''' passed. The dialog is shown modally and disposed on return.
    ''' </summary>
    Private Sub BetegNaptar(Root As Long)
        Dim BetegForm As BetegCalendar

        If NucleusApp.UseACLs Then
            BetegForm = New BetegCalendar(Root, OrvosAdatok.PecsetSzam)
        Else
            BetegForm = New BetegCalendar(Root, Nothing)
        End If

        BetegForm.ShowDialog()
        BetegForm.Dispose()

    End Sub

    ''' <summary>
    ''' Removes the selected vaccination from the _OLTASOK list. The first column of the selected
    ''' row holds the ID of the Data record that stores the list.
    ''' </summary>
    Private Sub TorlOltas(tPanel As nedFormPanel)
        Dim listBox As nedListView = CType(tPanel.GetControl("_OLTASOK", False), nedListView)

        If listBox IsNot Nothing Then

            If listBox.SelectedItems.Count = 0 Then
                MsgBox("Nincs kiválasztotva oltás bejegyzés!", vbExclamation, "Oltás törlése")
                Exit Sub
            End If

            Dim OltasID As Long = CLng(listBox.SelectedItems.Item(0).SubItems(0).Text)

            ' Only records with Parent 0 may be edited here. Any other record is refused before
            ' the user is asked to confirm.
            Dim Parent As Long = CLng(NucleusApp.DBConn.RunScalarQry("SELECT Parent FROM Data WHERE ID=" & OltasID))
            If Parent <> 0 Then
                MsgBox("Ezt a bejegyzést innét nem törölheti!", vbExclamation, "Oltás törlése")
                Exit Sub
            End If

            If MsgBox("Biztos, hogy törli a bejegyzést?", vbYesNo, "Kérdés") = vbYes Then

                Dim DataRow As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & OltasID)

                If DataRow IsNot Nothing Then

                    Dim XMLData As String
                    ' The list XML is read from LargeXML when the XML column is empty.
                    If DataRow.Rows(0).Item("XML") = "" Then
                        XMLData = DataRow.Rows(0).Item("LargeXML")
                    Else
                        XMLData = DataRow.Rows(0).Item("XML")
                    End If

                    Dim OltasokDt As DataTable = GetXMLAllListItems(XMLData, "OLTASOK")
                    If OltasokDt IsNot Nothing Then

                        For i As Integer = 0 To OltasokDt.Rows.Count - 1
                            ' An entry matches when its date, vaccine and OLT_A_SZ equal the row's
                            ' second to fourth columns. Exit For ensures only the first match is
                            ' removed.
                            If OltasokDt.Rows(i).Item("DATUM") = listBox.SelectedItems.Item(0).SubItems(1).Text And
                                OltasokDt.Rows(i).Item("Oltóanyag") = listBox.SelectedItems.Item(0).SubItems(2).Text And
                                OltasokDt.Rows(i).Item("OLT_A_SZ") = listBox.SelectedItems.Item(0).SubItems(3).Text Then
                                OltasokDt.Rows.RemoveAt(i)
                                Exit For
                            End If
                        Next

                        ' If no entries remain, the whole record is deleted. Otherwise the XML is
                        ' rebuilt and saved under the record's existing ID, type, version, key,
                        ' root and parent.
                        If OltasokDt.Rows.Count = 0 Then
                            Data.Delete(OltasID)
                        Else
                            XMLData = CreateXMLListFromDataTable(OltasokDt, "OLTASOK")
                            NucleusApp.DBConn.RunSqlUpdtRecord(CLng(DataRow.Rows(0).Item("ID")),
                                                               DataRow.Rows(0).Item("RecordType"),
                                                               CInt(DataRow.Rows(0).Item("Version")),
                                                               DataRow.Rows(0).Item("RecordKey"),
                                                               CLng(DataRow.Rows(0).Item("Root")),
                                                               CLng(DataRow.Rows(0).Item("Parent")),
                                                               XMLData)
                        End If

                        Dim parForm As nedForm = CType(tPanel.FindForm, nedForm)
                        ' The list view is refilled from the form's ExtraID, newest date first.
                        tPanel.PopulateListview("_OLTASOK", NucleusApplication.CreateOltasokList(parForm.ExtraID), "[Dátum] Desc")
                        OltasokDt.Clear()
                        OltasokDt.Dispose()

                    End If
                    DataRow.Clear()
                    DataRow.Dispose()

                End If

            End If

        End If
    End Sub

End Class
