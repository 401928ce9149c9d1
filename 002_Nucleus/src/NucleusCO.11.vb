' Fills a report's rich text box from an F2 popup menu: the callback reads the chosen menu entry,
' pulls the matching data from the database or from stored record XML, and inserts it at the caret
' as RTF or plain text. Most helpers build a small RtfWriter document with a bold heading and one
' line per data row, render it to an RTF string, and then empty the table or list they were given.
' The callback can open a child popup that calls back into itself, so template insertion takes two
' calls: one to list the template codes and a later one to insert the chosen template.
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusCO

#Region "   RTF szöveg sablonok feltöltése"
    ''' <summary>
    ''' e.Details carries three items in a fixed order: the target RichTextBox, the popup's name and
    ''' the caption of the chosen entry. The record key comes from the hosting form, while the
    ''' RootID and ParentID of the report form pick which patient or visit data the other branches
    ''' read.
    ''' </summary>
    Private Sub ReportF2PopupCallback(sender As Object, e As nedEventArgs)
        Dim newList As List(Of String) = Nothing
        Dim newListMode As nedPopup.ListMode = Nothing
        Dim insertText As String = ""
        Dim selectedText As String = ""
        Dim SelectedPopup As nedPopup = sender
        Dim RTFAction As Object() = e.Details
        Dim rtf As RichTextBox = RTFAction(0)
        Dim popupName As String = RTFAction(1)
        Dim selectedAction As String = RTFAction(2)
        Dim parentForm As nedReportForm = rtf.FindForm
        Dim formRecID As Long = NucleusApplication.GetFormRecKey(parentForm.FindForm)

        ' A popup name ending in _P_P or _S_P marks a template list, so the chosen caption is used
        ' as the template Code in Lists. Its apostrophes are doubled so a caption like O'Neil
        ' stays one SQL string literal. Or evaluates both tests, and a name shorter than four
        ' characters is compared whole.
        If Right(popupName, 4) = "_P_P" Or Right(popupName, 4) = "_S_P" Then
            'lista adatokból -> rtfsablonok_
            insertText = NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name like 'RTFSablonok%' AND Code='" & selectedAction.Replace("'", "''") & "'")
            ' The template's stored value is inserted through SelectedRtf further down.
            SelectedPopup.SetProcessed()
        Else
            ' Captions are matched exactly, case and accents included. A caption not listed here
            ' leaves all three outputs empty, so the popup just closes.
            Select Case selectedAction
                Case "Mai dátum"
                    selectedText = NucleusApplication.GetTodayDateString()
                Case "Szöveg sablonok ..."
                    ' Only the template codes are loaded here. Choosing one runs this callback
                    ' again through the child popup opened below.
                    newList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name like 'RTFSablonok%' ORDER BY Code")
                Case "Igényelt vizsgálatok ..."
                    newList = Nothing
                Case "Panaszok beillesztése a vizsgálati lapról"
                    insertText = GetPanaszokRTF(formRecID)
                Case "Ismert expozíciók beillesztése"
                    insertText = FormatExpozList(GetExpozicioList(parentForm.RootID), True)
                Case "Vizsgálatok beillesztése a vizsgálati lapról"
                    insertText = VizsgalatiLap.GetVizsgalatokFormatted(formRecID, True)
                Case "Orvosi vélemény beillesztése a vizsgálati lapról"
                    insertText = GetOrvosiVelemenyRTF(formRecID)
                Case "Alapstátusz beillesztése"
                    insertText = GetAlapstatuszRTF(parentForm.RootID)
                Case "Kórelőzmények"
                    insertText = GetKorelozmenyRTF(parentForm.RootID)
                Case "Krónikus betegségek listája"
                    insertText = FormatKronbetegsList(GetKronbetegsList(parentForm.RootID))
                Case "Diagnózisok beillesztése a vizsgálati lapról"
                    insertText = FormatDiagList(GetAktualisDiagList(formRecID))
                Case "Allergiák listája"
                    insertText = FormatAllergiakList(GetAllergiakList(parentForm.RootID))
                Case "Terápia beillesztése a vizsgálati lapról"
                    ' Only this entry fills both outputs: the prescribed drugs as RTF and the
                    ' therapy text as plain text. Both are read through ParentID rather than the
                    ' form record key.
                    insertText = Gyogyszereles.FormatAktGyszerList(VizsgalatiLap.FelirtGyogyszerList(parentForm.ParentID), True)
                    selectedText = VizsgalatiLap.GetTerapia(parentForm.ParentID, False)
            End Select
        End If
        ' The RTF goes in first and the plain text is written into whatever selection remains. The
        ' order of the two assignments therefore decides where the therapy text lands relative to
        ' the drug list.
        If Not String.IsNullOrEmpty(insertText) Then rtf.SelectedRtf = insertText
        If Not String.IsNullOrEmpty(selectedText) Then rtf.SelectedText = selectedText
        ' A non-empty list opens a child popup that replaces the selection and reports back here.
        ' newListMode is never set, so the child gets the enum's default value. An empty or
        ' missing list closes the popup instead.
        If Not newList Is Nothing AndAlso newList.Count > 0 Then
            SelectedPopup.ChildPopup(newListMode, newList, sender, nedPopup.SelectionAction.Replace, AddressOf ReportF2PopupCallback)
        Else
            SelectedPopup.Close()
        End If
    End Sub

    ''' <summary>
    ''' Uses the application's default RTF font, unlike the other formatters, which use Times New
    ''' Roman at 11 points. A Nothing table still returns a rendered, empty document.
    ''' </summary>
    Private Function FormatAllergiakList(DTS As DataTable) As String
        ' CInt rounds half to even, so a 10.5-point default font gives a document size of 10 and
        ' an 11.5-point one gives 12.
        Dim NewDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
        If DTS Is Nothing Then Return NewDoc.render()

        Dim Para As RtfWriter.RtfParagraph = NewDoc.addParagraph
        Dim Sty As RtfWriter.FontDescriptor = NewDoc.createFont(NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name)

        Para.AddText("A beteg ismert allergiái:" & vbNewLine, Sty, NucleusApp.GUI.RTFDocDefaultFont.Size, RtfWriter.FontStyleFlag.Bold)

        For Each dr As DataRow In DTS.Rows
            Dim line As String
            ' Column 0 wins and column 1 is the fallback when column 0 is DBNull. Rows ("Pollen")
            ' and (DBNull, "Penicillin") yield "Pollen, Penicillin, ", trailing separator
            ' included.
            If IsDBNull(dr.Item(0)) Then
                line = dr.Item(1).ToString
            Else
                line = dr.Item(0).ToString
            End If
            Para.AddText(line & ", ")
        Next

        Para.AddText(vbNewLine)
        ' The caller's table is emptied and disposed here, so it cannot be reused after this call.
        DTS.Clear()
        DTS.Dispose()

        Return NewDoc.render()
    End Function

    Private Function FormatExpozList(DTS As DataTable, addtitle As Boolean) As String
        Dim NewDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
        Dim first As Boolean = True

        If Not DTS Is Nothing Then
            Dim Para As RtfWriter.RtfParagraph = NewDoc.addParagraph
            Dim Sty As RtfWriter.FontDescriptor = NewDoc.createFont("Times New Roman")

            ' The title ends without a line break, so the first exposure follows it directly.
            If addtitle Then Para.AddText("A dolgozót érő ismert munkahelyi kóroki tényezők, expozíciók:", Sty, 11, RtfWriter.FontStyleFlag.Bold)

            For Each Kapcs As DataRow In DTS.Rows
                ' Column 5 is an optional description, column 3 a label and column 4 its value. A
                ' row ("Zaj", "85 dB", "") becomes "Zaj: 85 dB", and a non-empty description adds
                ' " - " plus the text.
                Dim leiras As String = Kapcs.Item(5)
                Para.AddText(IIf(first, "", vbNewLine) & Kapcs.Item(3) & ": " & Kapcs.Item(4) & IIf(String.IsNullOrEmpty(leiras), "", " - " & leiras))
                first = False
            Next
            DTS.Clear()
            DTS.Dispose()
        End If
        Return NewDoc.render
    End Function

    Private Function FormatKronbetegsList(DTS As DataTable) As String
        Dim NewDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
        If Not DTS Is Nothing Then
            Dim Para As RtfWriter.RtfParagraph = NewDoc.addParagraph
            Dim Sty As RtfWriter.FontDescriptor = NewDoc.createFont("Times New Roman")

            Para.AddText("Krónikus betegségek:", Sty, 11, RtfWriter.FontStyleFlag.Bold)

            For Each Kapcs As DataRow In DTS.Rows
                ' Each row starts with a line break, so every disease sits on its own line under
                ' the heading: column 1, a dash, then column 0.
                Para.AddText(vbNewLine & Kapcs.Item(1) & " - " & Kapcs.Item(0))
            Next
            DTS.Clear()
            DTS.Dispose()
        End If
        Return NewDoc.render
    End Function
    Private Function FormatRendszGyszerek(DTS As DataTable) As String
        Dim NewDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
        If Not DTS Is Nothing Then
            Dim Para As RtfWriter.RtfParagraph = NewDoc.addParagraph
            Dim Sty As RtfWriter.FontDescriptor = NewDoc.createFont("Times New Roman")

            Para.AddText("Rendszeresen szedett gyógyszerek:", Sty, 11, RtfWriter.FontStyleFlag.Bold)

            For Each Kapcs As DataRow In DTS.Rows
                ' Produces lines such as "Aspirin- 100 mg  (napi 1)" from columns 0, 1 and 2, each
                ' on a new line after the heading.
                Para.AddText(String.Format("{0}{1}- {2}  ({3})", vbNewLine, Kapcs.Item(0), Kapcs.Item(1), Kapcs.Item(2)))
            Next
            DTS.Clear()
            DTS.Dispose()
        End If
        Return NewDoc.render
    End Function
    Private Function FormatKorbetegsList(DTS As DataTable) As String
        Dim NewDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
        If Not DTS Is Nothing Then
            Dim Para As RtfWriter.RtfParagraph = NewDoc.addParagraph
            Dim Sty As RtfWriter.FontDescriptor = NewDoc.createFont("Times New Roman")

            Para.AddText("Fontosabb korábbi megbetegedések:", Sty, 11, RtfWriter.FontStyleFlag.Bold)

            For Each Kapcs As DataRow In DTS.Rows
                ' Column order is 3, 2, 1: the value before the colon comes first, then the two
                ' remaining columns joined by " - ".
                Para.AddText(vbNewLine & Kapcs.Item(3) & ": " & Kapcs.Item(2) & " - " & Kapcs.Item(1))
            Next
            DTS.Clear()
            DTS.Dispose()
        End If
        Return NewDoc.render
    End Function
    ''' <summary>
    ''' Each diagnosis string is followed by a line break. The caller's list is cleared afterwards,
    ''' so the caller sees it empty.
    ''' </summary>
    Private Function FormatDiagList(LST As List(Of String)) As String
        Dim NewDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)
        If Not LST Is Nothing Then
            Dim Para As RtfWriter.RtfParagraph = NewDoc.addParagraph
            Dim Sty As RtfWriter.FontDescriptor = NewDoc.createFont("Times New Roman")

            Para.AddText("Aktuális diagnózisok:" & vbNewLine, Sty, 11, RtfWriter.FontStyleFlag.Bold)

            For Each Kapcs As String In LST
                Para.AddText(Kapcs & vbNewLine)
            Next
            LST.Clear()
        End If
        Return NewDoc.render
    End Function
    ''' <summary>
    ''' The record is selected by its type and its Root key. Only the ORVOSIVELEMENY attribute is
    ''' returned, and an empty string comes back when no XML is found.
    ''' </summary>
    Private Function GetOrvosiVelemenyRTF(RecID As Long) As String
        Dim XML As String = NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID)
        Dim retval As String = ""

        If Not String.IsNullOrEmpty(XML) Then
            retval = XmlFunctions.GetXMLAttribute(XML, "ORVOSIVELEMENY")
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Same lookup pattern as the medical opinion, for the complaint record and its PANASZOK
    ''' attribute.
    ''' </summary>
    Private Function GetPanaszokRTF(RecID As Long) As String
        Dim XML As String = NucleusApp.DBConn.GetDataXML("RecordType='Panasz' and Root = " & RecID)
        Dim retval As String = ""

        If Not String.IsNullOrEmpty(XML) Then
            retval = XmlFunctions.GetXMLAttribute(XML, "PANASZOK")
        End If
        Return retval
    End Function
    ''' <summary>
    ''' RootID is untyped and turned into text with CStr, and the result is declared as Object
    ''' though it always holds a String.
    ''' </summary>
    Private Function GetKorelozmenyRTF(RootID) As Object
        Dim XML As String = NucleusApp.DBConn.GetDataXML("RecordType='Korelozm' and Root = " & CStr(RootID))
        Dim retval As String = ""

        If Not String.IsNullOrEmpty(XML) Then
            retval = XmlFunctions.GetXMLAttribute(XML, "KORELOZMENYEK")
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Finds the base-status record by root ID and hands its whole XML to FormatAlapstatuszRTF. No
    ''' XML gives an empty string.
    ''' </summary>
    Private Function GetAlapstatuszRTF(RootID) As Object
        Dim XML As String = NucleusApp.DBConn.GetDataXML("RecordType='Alapstat' and Root = " & CStr(RootID))
        Dim retval As String = ""

        If Not String.IsNullOrEmpty(XML) Then
            retval = FormatAlapstatuszRTF(XML)
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Each attribute of the Record element becomes a labelled line in a fixed order. An absent key
    ''' yields Nothing, which Visual Basic compares equal to "", so missing and blank fields are
    ''' both skipped.
    ''' </summary>
    Private Function FormatAlapstatuszRTF(XML As String) As String
        Dim RecordAttributes As Hashtable = XmlFunctions.GetXMLAttributes(XML, "Record")
        Dim NewDoc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian)

        ' With no attributes at all, an empty rendered document is returned instead of a heading
        ' with no lines.
        If RecordAttributes.Count > 0 Then
            Dim Para As RtfWriter.RtfParagraph = NewDoc.addParagraph
            Dim Sty As RtfWriter.FontDescriptor = NewDoc.createFont("Times New Roman")

            Para.AddText("Alapstátusz:" & vbNewLine, Sty, 11, RtfWriter.FontStyleFlag.Bold)

            If RecordAttributes("STATUS_BOR") <> "" Then Para.AddText("Bőr: " & RecordAttributes("STATUS_BOR") & vbNewLine)
            If RecordAttributes("STATUS_NYHARTYA") <> "" Then Para.AddText("Nyálkahártya: " & RecordAttributes("STATUS_NYHARTYA") & vbNewLine)
            If RecordAttributes("STATUS_GARAT") <> "" Then Para.AddText("Garat: " & RecordAttributes("STATUS_GARAT") & vbNewLine)
            If RecordAttributes("STATUS_FOGAZAT") <> "" Then Para.AddText("Fogazat: " & RecordAttributes("STATUS_FOGAZAT") & vbNewLine)
            If RecordAttributes("STATUS_EMLO") <> "" Then Para.AddText("Emlő: " & RecordAttributes("STATUS_EMLO") & vbNewLine)
            If RecordAttributes("STATUS_MELLKAS") <> "" Then Para.AddText("Mellkas: " & RecordAttributes("STATUS_MELLKAS") & vbNewLine)

            If RecordAttributes("STATUS_SZIV") <> "" Then Para.AddText("Szív: " & RecordAttributes("STATUS_SZIV") & vbNewLine)
            If RecordAttributes("STATUS_TUDO") <> "" Then Para.AddText("Tüdő: " & RecordAttributes("STATUS_TUDO") & vbNewLine)
            If RecordAttributes("STATUS_HAS") <> "" Then Para.AddText("Has: " & RecordAttributes("STATUS_HAS") & vbNewLine)
            If RecordAttributes("STATUS_EREK") <> "" Then Para.AddText("Erek: " & RecordAttributes("STATUS_EREK") & vbNewLine)

            If RecordAttributes("STATUS_ERZEKSZ") <> "" Then Para.AddText("Érzékszervek: " & RecordAttributes("STATUS_ERZEKSZ") & vbNewLine)
            If RecordAttributes("STATUS_MOZGASSZ") <> "" Then Para.AddText("Mozgásszervek: " & RecordAttributes("STATUS_MOZGASSZ") & vbNewLine)
            Para.AddText(vbNewLine)

            RecordAttributes.Clear()
        End If
        Return NewDoc.render
    End Function
#End Region

End Class
