' Builds the value list for a form field's F1 pick-list popup and shows it, along with the
' handlers that act on a pick. F1Lists takes the list name from the event source and the search
' text from the target control, and lets NucleusApp.Sablonok answer first. If Sablonok does not
' answer, it runs a field-specific query chosen by panel and list name. When nothing fills the
' list, it falls back to a generic query on Lists or SzotarTable, shaped by the ListType stored in
' the list's Sablonok row. The result goes to NucleusApplication.ShowPopup, which either inserts
' the pick or, for RTF template messages, hands it to InsertRTFSablon; ReportF2 shows a fixed list
' for a RichTextBox with its own callback.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusMD
    ''' <summary>
    ''' tForm is used late-bound, so it must expose RootPanel whenever ACLs are on and the list is
    ''' LELETEZO.
    ''' </summary>
    Private Sub F1Lists(tPanel As Object, tForm As Object, e As telroZo.Common.oEventArgs)
        ' Returns at once while a popup is already open, so a second F1 cannot stack another list
        ' over it.
        If (NucleusApplication.IsPopupVisible()) Then Exit Sub
        ' e.Target must be a Control; its current text is the search string for every filtered
        ' lookup below.
        Dim Keresett As String = CType(e.Target, Control).Text
        Dim ListName As String = e.Source
        Dim CB As EventHandler = Nothing
        ' Every popup this method shows uses the enum's zero value as its list mode.
        Dim LM As nedPopup.ListMode = CType(0, nedPopup.ListMode)
        ' Names the table for the generic lookup; it stays Lists unless the list is private or an
        ' RTF template message switches it to SzotarTable.
        Dim tabla As Object = "Lists"
        Dim colList As List(Of String) = Nothing
        Dim LV As nedListView = Nothing
        ' With ACLs in use, LELETEZO requested from the ESETNAPLO root panel is served as
        ' ELLJEGYZ, and every later lookup uses the new name.
        If NucleusApp.UseACLs AndAlso ListName = "LELETEZO" AndAlso tForm.RootPanel = "ESETNAPLO" Then
            ListName = "ELLJEGYZ"
        End If

        ' When Sablonok returns True, the field-specific lookups below are skipped. colList may still
        ' be Nothing then, which sends the request to the generic lookup.
        If Not NucleusApp.Sablonok(ListName, e.Target.Parent, Keresett, colList) Then
            ' Field-specific lookups need a form panel; a report form only gets list renames.
            If TypeOf (tPanel) Is nedFormPanel Then
                Dim nfp As nedFormPanel = CType(tPanel, nedFormPanel)
                ' Any list opened from the ISKOLA panel becomes ISKOLA, which no Case below
                ' matches, so it always reaches the generic lookup.
                If nfp.Name = "ISKOLA" Then ListName = "ISKOLA"
                If ListName = "CTMROPRT" Then ListName = "Kezelők"
                Select Case ListName
                    ' The TTT, APA_TAJ and ANYA_TAJ cases leave colList as Nothing, so the generic
                    ' lookup still runs afterwards under the same ListName.
                    Case "TTT"
                        ' Hands the target control to the prescription form's key handler as a
                        ' simulated F2 press.
                        nedReceptForm.FKeyHandler(e.Target, New KeyEventArgs(Keys.F2))
                    Case "Megjegyzés"
                        ' Megjegyzés is filled only on these two panels, from the first-column
                        ' code of the selected OENOList row; with no selection the generic lookup
                        ' runs.
                        If nfp.Name = "OENO_LISTA" OrElse nfp.Name = "VIZSGADATOK" Then
                            LV = CType(nfp.GetControl("OENOList", False), nedListView)
                            If LV IsNot Nothing AndAlso LV.SelectedItems.Count > 0 Then
                                Dim OO As String = LV.SelectedItems(0).SubItems(0).Text
                                ' When OENOEXTExists is set, a stored procedure builds the list
                                ' from the code, the provider's Azonosito and the logged-in
                                ' doctor's PecsetSzam. Otherwise two fixed codes and codes
                                ' starting with 36 have their own queries, and any other code goes
                                ' to the generic lookup.
                                If NucleusApp.DBConn.OENOEXTExists Then
                                    colList = NucleusApp.DBConn.RunSqlToList($"EXEC GetOENOExt '{Replace(OO, "'", "''")}','{NucleusApp.SzolgaltatoAdatok.Azonosito}','{NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam}'")
                                ElseIf OO = "43591" Or OO = "43592" Then
                                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Code+' - '+Value FROM LISTS WHERE Name='FluAB_OK210' or Name='Vaxi_OK2010' ORDER BY Code")
                                ElseIf OO.StartsWith("36") Then
                                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM LISTS WHERE Name='UH_KESZULEKEK' ORDER BY Code")
                                End If
                            End If
                        End If
                    Case "ELL_OK"
                        If NucleusApp.IsBratavex Then
                            ' IsBratavex shows bare codes from DIAG_MEGJ, otherwise code and value
                            ' from ELL_OK; both queries drop code 7.
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM LISTS WHERE Name='DIAG_MEGJ' AND CODE<>'7' ORDER BY Code")
                        Else
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='ELL_OK' AND CODE<>'7' ORDER BY Code")
                        End If
                    Case "APA_TAJ", "ANYA_TAJ"
                        ' Works on the panel control whose name equals the list name, APA_TAJ or
                        ' ANYA_TAJ.
                        GondTAJChanged(CType(tPanel, nedFormPanel), nfp.GetControl(ListName, False), True)
                    Case "INTEZMENY"
                        ' Needs more than four characters: with 'abcd' (four) colList stays
                        ' Nothing, and the generic INTEZMENY list opens instead.
                        If Len(Keresett) > 4 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT KGY_KOD + ' - ' + INTEZMENY + ', ' + KGY_NEV AS INEV FROM INTEZMENYEK WHERE KGY_KOD like '%" & Replace(Keresett, "'", "''") & "%' ORDER BY KGY_KOD")
                        End If
                    Case "ITEM"
                        ' Prefix match on item names, so typing 'Ab' lists the names beginning
                        ' with Ab.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT Megnevezes FROM rAnyCikkek WHERE Megnevezes LIKE '" & Replace(Keresett, "'", "''") & "%' ORDER BY Megnevezes")
                    Case "LOT"
                        ' Lists the lot numbers of the item selected in the AFELH list view,
                        ' matched by its first-column name; without a selection the generic lookup
                        ' runs.
                        LV = CType(nfp.GetControl("AFELH", False), nedListView)
                        If LV IsNot Nothing AndAlso LV.SelectedItems.Count > 0 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT LOT FROM rAnyCikkek C INNER JOIN rAnyKeszlet K ON C.ID=K.CikkId And C.Megnevezes='" & Replace(LV.SelectedItems(0).SubItems(0).Text, "'", "''") & "'")
                        End If
                    Case "KGY_KOD"
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='INTEZMENY' AND Value LIKE '%" & Replace(Keresett, "'", "''") & "%' ORDER BY Code")
                        ' A search that matches no institution value shows the whole INTEZMENY
                        ' list rather than no popup.
                        If colList.Count = 0 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='INTEZMENY' ORDER BY Code")
                        End If
                    Case "Gyógyszerallergiák"
                        ' Ignores the typed text and lists ATC names whose codes appear under
                        ' Gyógyszerallergiák in Lists.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT ATCNEV FROM ATC WHERE ATCKOD in (SELECT Code FROM Lists WHERE Name = 'Gyógyszerallergiák') ORDER BY ATCNEV")
                    Case "BNO_NEV"
                        ' Name search needs at least four characters and code search at least
                        ' three, and both exclude FCS and ACS rows.
                        If Len(Keresett) > 3 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE NEV like '%" & Replace(Keresett, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
                        End If
                    Case "BNO", "BNO_V"
                        If Len(Keresett) > 2 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE BNO like '%" & Replace(Keresett, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
                        Else
                            ' With two characters or fewer, such as 'A1', BNO_F1 runs with a
                            ' simulated F1, and the early return means this method shows no popup.
                            BNO_F1(e.Target, New KeyEventArgs(Keys.F1))
                            Exit Sub
                        End If
                    Case "ASSZISZT", "CTMRADMIN"
                        ' Both names list distinct users of type S and ignore the typed text.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT UserNev FROM Users WHERE UserType='S'")
                    Case "ANESZT"
                        ' Empty text lists codes matching the 888[89] prefix pattern in code
                        ' order; any other text is matched anywhere in the code and the results
                        ' are sorted by name.
                        If Keresett = "" Then
                            colList = NucleusApp.DBConn.RunSqlToList("Select OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_KOD Like '888[89]%' ORDER BY OENO_KOD")
                        Else
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_KOD like '%" & Replace(Keresett, "'", "''") & "%' ORDER BY OENO_NEV")
                        End If

                    Case "OENO_NEV", "OENO_KOD"
                        ' Modalities other than CT, MR, US and MG leave colList as Nothing, so the
                        ' generic lookup takes over.
                        If nfp.Name = "VIZSGADATOK" AndAlso Keresett = "" Then
                            Select Case nfp.GetControlValue("Modality")
                                Case "CT"
                                    colList = NucleusApp.DBConn.RunSqlToList("select OENO_KOD + ' - ' + OENO_NEV from oeno where OENO_KOD like '344%' AND [INDEX]='31'")
                                Case "MR"
                                    colList = NucleusApp.DBConn.RunSqlToList("select OENO_KOD + ' - ' + OENO_NEV from oeno where OENO_KOD like '349%' AND [INDEX]='31'")
                                Case "US"
                                    colList = NucleusApp.DBConn.RunSqlToList("select OENO_KOD + ' - ' + OENO_NEV from oeno where OENO_KOD like '36%' AND OENO_NEV Like '% UH %'")
                                Case "MG"
                                    colList = NucleusApp.DBConn.RunSqlToList("select OENO_KOD + ' - ' + OENO_NEV from oeno where OENO_KOD like '424%'")
                            End Select
                        ElseIf Keresett = "" Then
                            colList = NucleusApp.DBConn.RunSqlToList("Select Code + ' - ' + Value FROM " & NucleusApp.SzotarTable & " WHERE Name='Saját OENO-k' ORDER BY Value")
                        Else
                            ' ListName here is OENO_NEV or OENO_KOD, so it names the column the
                            ' text is matched against.
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE " & ListName & " like '%" & Replace(Keresett, "'", "''") & "%' ORDER BY OENO_NEV")
                        End If
                    Case "SZUL_HELY"
                        ' Needs more than two characters, matches place names by prefix and
                        ' removes duplicates.
                        If Len(Keresett) > 2 Then colList = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE HELYSEG like '" & Replace(Keresett, "'", "''") & "%' ORDER BY HELYSEG")
                    Case "HELYSEG"
                        ' Looks places up by the postal code in the panel's IR_SZAM field, not by
                        ' the typed text.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM = '" & Replace(nfp.GetControlValue("IR_SZAM"), "'", "''") & "' ORDER BY HELYSEG")
                End Select
            ElseIf TypeOf (tForm) Is nedReportForm Then
                ' On report forms, both Szöveg lists are served from BEUT_SABLON.
                If ListName = "Szöveg" Or ListName = "Szöveg_" Then ListName = "BEUT_SABLON"
            End If
        End If
        ' colList is Nothing when no branch filled it, including searches too short for their lookup.
        ' An empty list from a query counts as filled, so no popup is shown in that case.
        If colList Is Nothing Then
            ' These renames only affect the generic lookup, because the field-specific branches
            ' have already run.
            If ListName = "DOC_TYPE" Then ListName = "Dok.típusok"
            If ListName = "ALKVEL_KORL" Or ListName = "KORFELT" Then ListName = "JOGS_KORL"

            ' The ListType in the Sablonok row whose Code is the list name decides the query
            ' shape; any value not matched below falls to Case Else.
            Dim listType As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT ListType FROM LISTS WHERE Name='Sablonok' AND Code='{Replace(ListName, "'", "''")}'"))
            ' Names listed in PrivateLists are read from SzotarTable instead of Lists.
            If Array.IndexOf(NucleusApp.PrivateLists, ListName) > -1 Then tabla = NucleusApp.SzotarTable
            ' The three template messages replace the list name, type and table. They also
            ' retarget the popup at the panel's matching rich-text field and install
            ' InsertRTFSablon as the callback, so tPanel must be a nedFormPanel here.
            If e.Message = "VizsgSabl" OrElse e.Message = "LeletSabl" OrElse e.Message = "DecursSabl" Then
                ListName = "RTFSablonokE"
                listType = "SimpleItem"
                If e.Message = "VizsgSabl" Then
                    e.Target = CType(tPanel, nedFormPanel).GetControl("VIZSGALATOK", False)
                ElseIf e.Message = "LeletSabl" Then
                    e.Target = CType(tPanel, nedFormPanel).GetControl("LELET", False)
                Else
                    e.Target = CType(tPanel, nedFormPanel).GetControl("DEKURZUS", False)
                End If
                CB = AddressOf InsertRTFSablon
                tabla = NucleusApp.SzotarTable
            End If
            ' TwoLevel shows distinct codes, CodedItem shows 'code - value', and the TextItem
            ' kinds show values sorted by value. RTF templates use SimpleItem, which falls to Case
            ' Else and lists codes, and InsertRTFSablon later loads the template by that code.
            Select Case listType
                Case "TwoLevel"
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Distinct Code FROM " & tabla & " WHERE Name='" & Replace(ListName, "'", "''") & "' ORDER BY Code")
                Case "CodedItem"
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM " & tabla & " WHERE Name='" & Replace(ListName, "'", "''") & "' ORDER BY Code")
                Case "TextItem", "TextItem2"
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM " & tabla & " WHERE Name='" & Replace(ListName, "'", "''") & "' ORDER BY Value")
                Case "Xml"
                    NucleusApp.DBConn.RunScalarQry("SELECT Value FROM " & tabla & " WHERE Name='" & Replace(ListName, "'", "''") & "'")
                Case Else
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM " & tabla & " WHERE Name='" & Replace(ListName, "'", "''") & "' ORDER BY Code")
            End Select
        End If
        ' An empty or missing list shows nothing; otherwise a popup without a callback inserts the
        ' pick, and one with CB uses the SaveasObjTag action together with the callback.
        If colList IsNot Nothing AndAlso colList.Count > 0 Then
            If CB Is Nothing Then
                NucleusApplication.ShowPopup(LM, colList, CType(e.Target, Control), nedPopup.SelectionAction.SelectisInsert)
            Else
                NucleusApplication.ShowPopup(LM, colList, CType(e.Target, Control), nedPopup.SelectionAction.SaveasObjTag, CB)
            End If
            colList.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Expects e.Details to be an object array whose element 0 is the target nedFormattedTextBox
    ''' and element 2 the picked code. It replaces the box's whole RTF with the value of the
    ''' RTFSablonok entry having that code, then closes the popup.
    ''' </summary>
    Private Sub InsertRTFSablon(sender As Object, e As telroZo.Common.nedEventArgs)
        Dim ss As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT Value FROM {NucleusApp.SzotarTable} WHERE Name like 'RTFSablonok%' AND Code='{Replace(Convert.ToString(CType(e.Details, Object())(2)), "'", "''")}'"))
        CType(CType(e.Details, Object())(0), nedFormattedTextBox).Rtf = ss
        CType(sender, nedPopup).Close()
    End Sub
    ''' <summary>
    ''' Shows the RptF2List values in code order over the given rich text box, with
    ''' ReportF2PopupCallback handling the pick.
    ''' </summary>
    Private Sub ReportF2(RTB As RichTextBox)
        Dim laF2 As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='RptF2List' ORDER BY Code")
        Dim cbF2 As EventHandler = AddressOf ReportF2PopupCallback
        NucleusApplication.ShowPopup(CType(0, nedPopup.ListMode), laF2, RTB, nedPopup.SelectionAction.SaveasObjTag, cbF2)
        laF2.Clear()
    End Sub
End Class
