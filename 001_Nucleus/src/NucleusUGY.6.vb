' Supplies the F1 lookup popups for form fields and the F2 insertion menu for report rich text
' boxes. F1Lists builds a list of strings for the field named in the event source. The list comes
' from a template lookup, from a query specific to that field, or from the generic LISTS table
' according to its ListType, and is shown in a popup that writes the chosen entry into the
' control. ReportF2 opens a menu popup whose selections go to ReportF2PopupCallback. That callback
' inserts RTF or text at the caret, opens a child popup routed back to itself, or copies an
' earlier document into the form. The Format and Get helpers build RTF fragments with RtfDocument
' or read attributes from stored data XML.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusUGY

#Region "F1 listák"


    Private Sub F1Lists(tPanel As Object, tForm As Object, e As oEventArgs)
        ' Returns at once while another popup is open, so pressing F1 again does not stack a
        ' second popup over the first.
        If NucleusApplication.IsPopupVisible Then Exit Sub

        Dim colList As List(Of String) = Nothing
        Dim lView As nedListView = Nothing
        Dim PCont As Control = DirectCast(e.Target, Control)
        Dim CurrContent As String = PCont.Text
        Dim TypeStr As String = e.Source
        Dim HandlerMethod As EventHandler = Nothing
        Dim SortOrder As nedPopup.ListMode = Nothing
        ' Sablonok gets the first chance at the field. When it returns True, the field-specific
        ' cases are skipped; if colList is still Nothing afterwards, the generic LISTS lookup
        ' below runs.
        If Not NucleusApp.Sablonok(CStr(e.Source), DirectCast(e.Target, Control).Parent, DirectCast(e.Target, Control).Text, colList) Then
            ' Field-specific lists apply only on a nedFormPanel. On any other panel, colList stays
            ' Nothing and the generic lookup by source name is used.
            If TypeOf tPanel Is telroZo.Common.nedForms.nedFormPanel Then
                Dim p As nedFormPanel = CType(tPanel, nedFormPanel)
                Select Case TypeStr
                    Case "AZON_SZ"
                        ' This field has its own popup, so the method exits before any list
                        ' lookup.
                        NucleusApplication.ShowPopup(New Common.AzonSzamExt(PCont), PCont)
                        Exit Sub
                    Case "TTT"
                        ' The field is handled as an F2 keypress on the recipe form. colList stays
                        ' Nothing, so the generic LISTS lookup for "TTT" still follows.
                        nedReceptForm.FKeyHandler(PCont, New KeyEventArgs(Keys.F2))
                    Case "Megjegyzés"
                        If p.Name = "OENO_LISTA" Then
                            lView = p.GetControl("OENOList", False)
                            ' Only when the selected row's first column holds one of these two
                            ' codes are both named lists merged. Otherwise the generic list named
                            ' "Megjegyzés" is used.
                            If lView IsNot Nothing AndAlso lView.SelectedItems.Count > 0 AndAlso (lView.SelectedItems(0).SubItems(0).Text = "43591" Or lView.SelectedItems(0).SubItems(0).Text = "43592") Then
                                colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='FluAB_OK210' or Name='Vaxi_OK2010' ORDER BY Code")
                            End If
                        End If
                    Case "ELL_OK"

                        ' Code 7 is left out of the ELL_OK choices here, although the generic
                        ' lookup would include it.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='ELL_OK' AND CODE<>'7' ORDER BY Code")

                    Case "INTEZMENY"
                        ' Typed-text searches need a minimum length: more than 4 characters here,
                        ' more than 3 for BNO_NEV, and more than 2 for BNO and SZUL_HELY. With
                        ' shorter input the query is skipped and the generic lookup by field name
                        ' runs instead. For example, "J45" in BNO_NEV (3 characters) gives no name
                        ' search. Doubling single quotes keeps the typed text inside the SQL
                        ' literal.
                        If Len(CurrContent) > 4 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT KGY_KOD + ' - ' + INTEZMENY + ', ' + KGY_NEV AS INEV FROM INTEZMENYEK WHERE KGY_KOD like '%" & Replace(CurrContent, "'", "''") & "%' ORDER BY KGY_KOD")
                        End If

                    Case "KGY_KOD"
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='INTEZMENY' ORDER BY Code")

                    Case "Gyógyszerallergiák"
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT ATCNEV FROM ATC WHERE ATCKOD in (SELECT Code FROM Lists WHERE Name = 'Gyógyszerallergiák') ORDER BY ATCNEV")
                    Case "BNO_NEV"
                        If Len(CurrContent) > 3 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE NEV like '%" & Replace(CurrContent, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
                        End If

                    Case "BNO", "BNO_V"
                        If Len(CurrContent) > 2 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE BNO like '%" & Replace(CurrContent, "'", "''") & "%' AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO")
                        End If

                    Case "OENO_NEV"
                        ' A name matches anywhere in the text, and there is no length threshold,
                        ' so an empty field lists the whole OENO table.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_NEV like '%" & Replace(CurrContent, "'", "''") & "%' ORDER BY OENO_NEV")

                    Case "OENO_KOD"
                        ' A code matches only as a prefix, unlike the name search above.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT OENO_KOD + ' - ' + OENO_NEV FROM OENO WHERE OENO_KOD like '" & Replace(CurrContent, "'", "''") & "%' ORDER BY OENO_KOD")

                    Case "SZUL_HELY"
                        If Len(CurrContent) > 2 Then
                            colList = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE HELYSEG like '" & Replace(CurrContent, "'", "''") & "%' ORDER BY HELYSEG")
                        End If

                    Case "HELYSEG"
                        ' Localities are filtered by exact match on the postal code held in the
                        ' panel's IR_SZAM control, not by the text typed into this field.
                        colList = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM = '" &
                                                                 Replace(CStr(DirectCast((DirectCast(tPanel, nedFormPanel)), nedFormPanel).GetControlValue("IR_SZAM")), "'", "''") & "' ORDER BY HELYSEG")

                End Select
            End If
        End If
        ' This fallback runs whenever nothing above produced a list, including the
        ' length-threshold and no-panel cases.
        If colList Is Nothing Then
            Dim listType As String
            ' These aliases map several field names onto a shared list name before the lookup.
            If TypeStr = "DOC_TYPE" Then TypeStr = "Dok.típusok"

            If TypeStr = "ALKVEL_KORL" Or TypeStr = "KORFELT" Then TypeStr = "JOGS_KORL"
            ' ListType chooses the shape of the entries. TwoLevel gives the distinct codes,
            ' CodedItem gives "Code - Value", TextItem gives values sorted by value, and any other
            ' type gives codes only.
            listType = CStr(NucleusApp.DBConn.RunScalarQry("SELECT ListType FROM LISTS WHERE Name='" & Replace(TypeStr, "'", "''") & "'"))
            Select Case listType
                Case "TwoLevel"
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Distinct Code FROM LISTS WHERE Name='" & Replace(TypeStr, "'", "''") & "' ORDER BY Code")

                Case "CodedItem"
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='" & Replace(TypeStr, "'", "''") & "' ORDER BY Code")

                Case "TextItem"
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM LISTS WHERE Name='" & Replace(TypeStr, "'", "''") & "' ORDER BY Value")

                Case "Xml"
                    Dim XML As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM LISTS WHERE Name='" & Replace(TypeStr, "'", "''") & "'"))

                Case Else
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM LISTS WHERE Name='" & Replace(TypeStr, "'", "''") & "' ORDER BY Code")
            End Select
        End If
        ' An empty or missing list shows no popup at all.
        If colList IsNot Nothing AndAlso colList.Count > 0 Then
            If HandlerMethod Is Nothing Then
                ' PopulateText places the chosen entry into the control that had focus when F1 was
                ' pressed.
                NucleusApplication.ShowPopup(SortOrder, colList, PCont, nedPopup.SelectionAction.PopulateText)
            Else
                NucleusApplication.ShowPopup(SortOrder, colList, PCont, nedPopup.SelectionAction.PopulateCustom, HandlerMethod)
            End If
            colList.Clear()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Opens the top-level F2 menu for a report text box. The entries come from the RptF2List list,
    ''' ordered by Code, and any selection is handled by ReportF2PopupCallback.
    ''' </summary>
    Private Sub ReportF2(rForm As nedReportForm, RTB As RichTextBox, Name As String)

        Dim popupMethod As EventHandler = AddressOf ReportF2PopupCallback
        Dim lst As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='RptF2List' ORDER BY Code")
        NucleusApplication.ShowPopup(0, lst, RTB, nedPopup.SelectionAction.PopulateCustom, popupMethod)
        lst.Clear()
    End Sub

    ''' <summary>
    ''' Reloads an earlier document of the same patient root, found by its last-update date in the
    ''' "yyyy.mm.dd" form that SQL Server style 102 produces and by its description. The report XML
    ''' is preferred, and LargeXml is used only when that column is empty. The panel is then filled
    ''' from the form data XML. If no row matches, the form is left unchanged.
    ''' </summary>
    Private Sub CopyDoc(ReportForm As nedReportForm, DateStr As String, DocDesc As String)

        Dim theFields() As Object = NucleusApp.DBConn.RunSqlToRow("SELECT D1.XML, D1.LargeXml, D2.XML FROM Dokumentumok DC INNER JOIN Data D1 ON " &
                            "DC.ReportRecordID = D1.ID INNER JOIN Data D2 ON DC.FormDataRecID = D2.ID WHERE DC.Root = " & ReportForm.RootID &
                            " AND Convert(nvarchar(10), DC.LastUpdated, 102) = '" & Replace(DateStr, "'", "''") & "' AND Description = '" & Replace(DocDesc, "'", "''") & "'")

        If theFields IsNot Nothing Then
            If theFields(0).ToString = "" Then
                ReportForm.PopulateReport(theFields(1).ToString, True)
            Else
                ReportForm.PopulateReport(theFields(0).ToString, True)
            End If
            ReportForm.PopulatePanel(theFields(2).ToString)


        End If

    End Sub


    ''' <summary>
    ''' Handles every selection from the F2 menu and its child popups. The details array carries the
    ''' target RichTextBox, the selection type and the chosen text, in that order.
    ''' </summary>
    Private Sub ReportF2PopupCallback(sender As Object, e As nedEventArgs)
        Dim colList As List(Of String) = Nothing
        Dim SortOrder As nedPopup.ListMode = Nothing
        Dim Data As String = ""
        Dim NyPopup As nedPopup = DirectCast(sender, nedPopup)
        Dim RTB As RichTextBox = DirectCast(DirectCast(e.Details, Object())(0), RichTextBox)
        Dim TypeStr As String = CStr(DirectCast(e.Details, Object())(1))
        Dim Content As String = CStr(DirectCast(e.Details, Object())(2))
        Dim textAdd As String = ""
        ' The text box must sit on a nedReportForm, since the root, parent and report name used
        ' below all come from it.
        Dim currForm As nedReportForm = CType(RTB.FindForm, nedReportForm)

        ' Types ending in _P_P are second-level choices. They finish here and skip the insertion
        ' and close steps at the end.
        If Right(TypeStr, 4) = "_P_P" Then
            If TypeStr = "KorDok_P_P" Then
                ' Splits on the " - " separator used when the previous-document list was built
                ' below. For example, "yyyy.mm.dd - Lelet" yields the date and then the
                ' description.
                Dim dStr() As String = Content.Split(New String() {" - "}, StringSplitOptions.RemoveEmptyEntries)
                If dStr.Length > 1 Then
                    CopyDoc(currForm, dStr(0), dStr(1))
                End If
            Else
                ' Pastes the chosen template at the caret first, so its placeholders are part of
                ' the text that GetFormFields scans. The values from CollectFormData are then
                ' written back into those placeholders.
                RTB.SelectedRtf = CStr(NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name like 'RTFSablonok%' AND Code='" & Replace(Content, "'", "''") & "'"))
                Dim rtbText As String = RTB.Text
                Dim formFields As List(Of String) = nedReportForm.GetFormFields(rtbText)
                Dim s() As String = CollectFormData(currForm.GetReportPanel, formFields, "", currForm.ParentID, currForm.RootID, currForm.ParentID)
                nedReportForm.ProcessFormFields(RTB, formFields, s)
                formFields.Clear()
            End If
            ' Marks the popup as handled before leaving, because the Close call at the end is
            ' skipped on this path.
            NyPopup.SetProcessed()
            Exit Sub
        Else

            Select Case Content

                Case "Mai dátum"
                    textAdd = NucleusApplication.GetTodayDateString

                Case "Szöveg sablonok ..."
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name like 'RTFSablonok%' ORDER BY Code")

                Case "Korábbi dokumentumok bemásolása"
                    ' Renames the popup before its child list opens. A second-level choice whose
                    ' type is KorDok_P_P is then treated as a previous-document selection.
                    DirectCast(sender, Control).Name = "KorDok_P"
                    ' Entries are "date - description" for documents with the same root and report
                    ' name, newest first. This is the form that the split above expects.
                    colList = NucleusApp.DBConn.RunSqlToList("SELECT Convert(nvarchar(10), LastUpdated, 102) + ' - " &
                                 "' + Description FROM Dokumentumok DC WHERE Root = " & currForm.RootID & " AND ReportName = '" & Replace(currForm.ReportName, "'", "''") & "' ORDER BY LastUpdated Desc")

                Case "Panaszok beillesztése a vizsgálati lapról"
                    Data = GetPanaszok(currForm.ParentID, True)

                Case "Vizsgálatok beillesztése a vizsgálati lapról"
                    Data = VizsgalatiLap.GetVizsgalatokFormatted(currForm.ParentID, True)

                Case "Orvosi vélemény beillesztése a vizsgálati lapról"
                    Data = GetOrvosiVelemeny(currForm.ParentID, True)

                Case "Vizsgálati lap összefoglaló beillesztése"
                    Data = GetVizsgLapRtf(currForm.RootID, currForm.ParentID, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))

                Case "Kórelőzmények"
                    Data = GetKorelozmenyRTF(currForm.RootID)

                Case "Krónikus betegségek listája"
                    Data = FormatKronbetegsList(GetKronbetegsList(currForm.RootID, 0))

                Case "Diagnózisok beillesztése a vizsgálati lapról"
                    Data = FormatDiagList(GetAktualisDiagList(currForm.ParentID), True)

                Case "Allergiák listája"
                    Data = FormatAllergiakList(GetAllergiakList(currForm.RootID))

                Case "Terápia beillesztése a vizsgálati lapról"
                    ' Therapy adds both an RTF drug list and plain text. The RTF is inserted
                    ' first, so the text follows it at the caret.
                    Data = NucleusApp.FormatGyszerList("Aktuálisan rendelt gyógyszerek, készítmények", VizsgalatiLap.FelirtGyogyszerList(currForm.ParentID), True)
                    textAdd = VizsgalatiLap.GetTerapia(currForm.ParentID, False)
            End Select
        End If

        ' RTF is inserted before plain text, and each is skipped when empty.
        If Not String.IsNullOrEmpty(Data) Then
            RTB.SelectedRtf = Data
        End If
        If Not String.IsNullOrEmpty(textAdd) Then
            RTB.SelectedText = textAdd
        End If
        ' Any entry that built a submenu opens a child popup routed back to this same callback.
        ' Every other entry closes the popup.
        If colList IsNot Nothing AndAlso colList.Count > 0 Then
            NyPopup.ChildPopup(SortOrder, colList, DirectCast(sender, Control), nedPopup.SelectionAction.PopulateCustom, AddressOf ReportF2PopupCallback)
        Else
            NyPopup.Close()
        End If
    End Sub

    ''' <summary>
    ''' Renders a bold heading, then one entry per row: the first column, or the second column when
    ''' the first is DBNull. Entries are comma separated, so a trailing ", " stays before the final
    ''' line break. A Nothing table renders an empty document. The table is cleared and disposed
    ''' here, so callers must not use it afterwards.
    ''' </summary>
    Private Function FormatAllergiakList(DTS As DataTable) As String
        Dim Str As String
        Dim doc As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian_Hungary, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
        If DTS IsNot Nothing Then
            Dim parA As RtfParagraph = doc.addParagraph()
            Dim fontDesc As FontDescriptor = doc.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
            parA.AddText("A beteg ismert allergiái:" & ChrW(13) & ChrW(10), fontDesc, NucleusApp.GUI.RTFDocDefaultFont.Size, FontStyleFlag.Bold)
            For Each row As DataRow In DTS.Rows
                If IsDBNull(row(0)) Then
                    Str = row(1).ToString
                Else
                    Str = row(0).ToString
                End If
                parA.AddText(Str & ", ")
            Next
            parA.AddText(ChrW(13) & ChrW(10))
            DTS.Clear()
            DTS.Dispose()
        End If
        Return doc.render
    End Function

    ''' <summary>
    ''' The heading is always rendered, even for a Nothing list, with one line per disease.
    ''' </summary>
    Private Function FormatKronbetegsList(BetList As List(Of String)) As String
        Dim doc As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian_Hungary, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
        Dim parA As RtfParagraph = doc.addParagraph()
        Dim fontDesc As FontDescriptor = doc.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
        parA.AddText("Krónikus betegségek:" & ChrW(13) & ChrW(10), fontDesc, NucleusApp.GUI.RTFDocDefaultFont.Size, FontStyleFlag.Bold)
        If BetList IsNot Nothing Then
            For Each bet As String In BetList

                parA.AddText(bet + ChrW(13) + ChrW(10))
            Next
        End If
        Return doc.render

    End Function


    ''' <summary>
    ''' Returns either an RTF fragment with a bold heading or plain lines joined with CR LF. Both
    ''' paths clear the caller's list. A Nothing list gives an empty RTF document or an empty
    ''' string.
    ''' </summary>
    Private Function FormatDiagList(LST As List(Of String), ReturnAsRtf As Boolean) As String
        If ReturnAsRtf Then
            Dim doc As New RtfDocument(PaperSize.A4, PaperOrientation.Portrait, Lcid.Hungarian_Hungary, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
            If LST IsNot Nothing Then
                Dim parA As RtfParagraph = doc.addParagraph()
                Dim fontDesc As FontDescriptor = doc.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)
                parA.AddText("Aktuális diagnózisok:" & ChrW(13) & ChrW(10), fontDesc, NucleusApp.GUI.RTFDocDefaultFont.Size, FontStyleFlag.Bold)
                For Each bno As String In LST

                    parA.AddText(bno & ChrW(13) & ChrW(10))
                Next
                LST.Clear()
            End If
            Return doc.render
        Else
            Dim retval As String = ""
            If LST IsNot Nothing Then
                For Each bno As String In LST
                    retval += bno & ChrW(13) & ChrW(10)
                Next
                LST.Clear()
            End If
            Return retval
        End If
    End Function

    ''' <summary>
    ''' Reads the Diagnozis data record under the given root. The RTF variant is the ORVOSIVELEMENY
    ''' attribute and the plain variant is the underscore-prefixed one. An empty string is returned
    ''' when no record XML exists.
    ''' </summary>
    Private Function GetOrvosiVelemeny(RecID As Long, ReturnAsRtf As Boolean) As String
        Dim tmp As String = NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID)
        If Not String.IsNullOrEmpty(tmp) Then
            If ReturnAsRtf Then
                Return XmlFunctions.GetXMLAttribute(tmp, "ORVOSIVELEMENY")
            Else
                Return XmlFunctions.GetXMLAttribute(tmp, "_ORVOSIVELEMENY")
            End If

        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Works the same way as GetOrvosiVelemeny but for the Panasz record, choosing between PANASZOK
    ''' and _PANASZOK.
    ''' </summary>
    Private Function GetPanaszok(RecID As Long, ReturnAsRtf As Boolean) As String
        Dim tmp As String = NucleusApp.DBConn.GetDataXML("RecordType='Panasz' and Root = " & RecID)
        If Not String.IsNullOrEmpty(tmp) Then
            If ReturnAsRtf Then
                Return XmlFunctions.GetXMLAttribute(tmp, "PANASZOK")
            Else
                Return XmlFunctions.GetXMLAttribute(tmp, "_PANASZOK")
            End If

        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Returns the KORELOZMENYEK attribute of the root's Korelozm record, or an empty string when
    ''' the record has no XML.
    ''' </summary>
    Private Function GetKorelozmenyRTF(RootID As Long) As String
        Dim Block As String = NucleusApp.DBConn.GetDataXML("RecordType='Korelozm' and Root = " & RootID)
        Dim retVal As String = ""
        If Not String.IsNullOrEmpty(Block) Then
            retVal = XmlFunctions.GetXMLAttribute(Block, "KORELOZMENYEK")

        End If

        Return retVal

    End Function


End Class
