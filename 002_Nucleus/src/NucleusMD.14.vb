' Builds the text that the report editor's F2 popup inserts into a report's rich text box.
' ReportF2PopupCallback is the single entry point: it either fills in a chosen text template, or
' matches the menu caption and calls one of the Get/Format helpers below. Each helper reads an XML
' record (GetDataXML) or a table or list, and returns either RTF rendered through RtfDocument or
' plain text. The Format helpers clear, and for tables dispose, the collection they are given, so
' callers must not reuse it afterwards.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.NucleusApplication
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.Common.Functions
Imports telroZo.Nucleus.Common.XmlFunctions
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports DevComponents.DotNetBar
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus.Common.Database

Partial Public Class NucleusMD

#Region "Report Popup menu stuff ..."

    ''' <summary>
    ''' Popup callback. e.Details must hold the target RichTextBox, a key string and the chosen
    ''' action caption at indexes 0 to 2. Only one of RTF, STR or LST is normally filled, except in
    ''' the therapy case, and the shared tail below decides what happens to the box and to the
    ''' popup.
    ''' </summary>
    Private Sub ReportF2PopupCallback(ByVal sender As Object, ByVal e As nedEventArgs)
        Dim LST As List(Of String) = Nothing
        Dim LM As nedPopup.ListMode
        Dim RTF As String = ""
        Dim STR As String = ""

        Dim Popup As nedPopup = sender
        Dim Components() As Object = e.Details
        Dim RTB As RichTextBox = Components(0)
        Dim keyInfo As String = Components(1)
        Dim ActionInfo As String = Components(2)

        Dim KartonKey As Long = GetFormRecKey(RTB.FindForm)
        Dim rptForm As nedReportForm = RTB.FindForm
        ' A key ending in "_P_P" means ActionInfo is a template Code rather than a menu caption.
        ' Single quotes are doubled so that a code containing an apostrophe stays inside the SQL
        ' literal.
        If Right(keyInfo, 4) = "_P_P" Then
            RTB.SelectedRtf = NucleusApp.DBConn.RunScalarQry("SELECT Value FROM " & NucleusApp.SzotarTable &
                                                " WHERE Name like 'RTFSablonok%' AND Code='" & Replace(ActionInfo, "'", "''") & "'")

            ' Placeholders are scanned across the whole box text after the insert, so fields
            ' anywhere in the report are filled from the form data, not only those in the new
            ' template.
            Dim FullText As String = RTB.Text
            Dim Fields As List(Of String) = nedReportForm.GetFormFields(FullText)
            Dim FieldData() As String = CollectFormData(rptForm.GetReportPanel, Fields, "", rptForm.ParentID, rptForm.RootID, rptForm.ParentID)
            nedReportForm.ProcessFormFields(RTB, Fields, FieldData)
            Fields.Clear()
            Popup.SetProcessed()
        Else
            Select Case ActionInfo
                Case "Mai dátum"
                    STR = GetTodayDateString()
                ' Only this case fills LST. The tail then opens a child popup listing the template
                ' codes, with this same method as its callback, so the chosen entry is handled by
                ' another call here.
                Case "Szöveg sablonok ..."
                    LST = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM " & NucleusApp.SzotarTable &
                                                " WHERE Name like 'RTFSablonok%' ORDER BY Code")
                Case "Állandó gyógyszerek listája"
                    RTF = GyszerLists.CreateAllGyListRTF(Nothing, NucleusApp.CreateAllGyogyszerList(rptForm.RootID, False))
                Case "Rendszeresen rendelt segédeszközök listája"
                    RTF = GyszerLists.CreateAllSegEszkListRTF(Nothing, Person.AllSegedeszkList(rptForm.RootID))
                Case "Panaszok beillesztése a vizsgálati lapról"
                    RTF = GetPanaszok(KartonKey, True)
                Case "Vizsgálatok beillesztése a vizsgálati lapról"
                    RTF = VizsgalatiLap.GetVizsgalatokFormatted(KartonKey, True)
                Case "Orvosi vélemény beillesztése a vizsgálati lapról"
                    RTF = GetOrvosiVelemeny(KartonKey, True)
                Case "Vizsgálati lap összefoglaló beillesztése"
                    RTF = GetVizsgLapRtf(KartonKey, "Tahoma", 10)
                Case "Alapstátusz beillesztése"
                    RTF = GetAlapstatuszRTF(rptForm.RootID)
                Case "Kórelőzmények"
                    RTF = GetKorelozmenyRTF(rptForm.RootID)
                Case "Krónikus betegségek listája"
                    RTF = FormatKronbetegsList(GetKronbetegsList(rptForm.RootID), True)
                Case "Diagnózisok beillesztése a vizsgálati lapról"
                    RTF = FormatDiagList(GetAktualisDiagList(KartonKey), True)
                Case "Allergiák listája"
                    RTF = FormatAllergiakList(GetAllergiakList(rptForm.RootID), True)
                ' Sets both RTF and STR, so the formatted drug list is inserted first and the
                ' therapy text goes in after it.
                Case "Terápia beillesztése a vizsgálati lapról"
                    RTF = Gyogyszereles.FormatAktGyszerList(VizsgalatiLap.FelirtGyogyszerList(rptForm.ParentID), True)
                    STR = VizsgalatiLap.GetTerapia(KartonKey, False)
            End Select
        End If

        ' RTF is inserted before plain text. Setting SelectedRtf replaces the selection and leaves
        ' the caret after the insert, which is where STR then lands.
        If Not IsNothing(RTF) AndAlso RTF <> "" Then
            RTB.SelectedRtf = RTF
        End If

        If Not IsNothing(STR) AndAlso STR <> "" Then
            RTB.SelectedText = STR
        End If

        ' A non-empty LST keeps the popup chain open. Everything else, including an empty template
        ' list and the "_P_P" branch, closes the popup.
        If Not IsNothing(LST) AndAlso LST.Count > 0 Then
            Popup.ChildPopup(LM, LST, sender, nedPopup.SelectionAction.ReplaceListModeField, AddressOf ReportF2PopupCallback)
        Else
            Popup.Close()
        End If
    End Sub

    ''' <summary>
    ''' Column 0 holds the allergy name. Column 1 is used only when column 0 is DBNull. In RTF mode
    ''' each entry is followed by ", ", so rows ("Penicillin", x) and (DBNull, "Pollen") give
    ''' "Penicillin, Pollen, " under a bold heading. A Nothing table yields an empty rendered
    ''' document in RTF mode and "" in text mode.
    ''' </summary>
    Private Function FormatAllergiakList(DTS As DataTable, ByVal ReturnAsRtf As Boolean) As String

        If ReturnAsRtf Then
            Dim RTFdoc As New RtfDocument(PaperSize.A4Paper, PaperOrientation.Portrait, Lcid.Hungarian)
            If Not IsNothing(DTS) Then
                Dim allergia As String
                Dim rtfPar As RtfParagraph = RTFdoc.addParagraph
                Dim rtfFont = RTFdoc.createFont("Times New Roman")
                rtfPar.AddText("A beteg ismert allergiái:" & vbNewLine, rtfFont, 11, FontStyleFlag.Bold)

                For Each DRW As DataRow In DTS.Rows
                    If IsDBNull(DRW(0)) Then allergia = DRW(1).ToString Else allergia = DRW(0).ToString
                    rtfPar.AddText(allergia & ", ")
                Next
                rtfPar.AddText(vbNewLine)
                ' The table is consumed here. Callers pass a table they no longer need.
                DTS.Clear()
                DTS.Dispose()
            End If
            FormatAllergiakList = RTFdoc.render
        Else
            Dim alergies As String = ""
            If Not IsNothing(DTS) Then
                Dim allergia As String

                For Each DRW As DataRow In DTS.Rows
                    If IsDBNull(DRW(0)) Then allergia = DRW(1).ToString Else allergia = DRW(0).ToString
                    alergies &= allergia & vbNewLine
                Next
                DTS.Clear()
                DTS.Dispose()
            End If
            FormatAllergiakList = alergies
        End If
    End Function

    ''' <summary>
    ''' RTF mode writes each row as column 1, " - ", column 0, one row per line. For example,
    ''' ("Asthma", "J45") gives "J45 - Asthma". Text mode writes only column 0. The table is cleared
    ''' and disposed in both modes.
    ''' </summary>
    Private Function FormatKronbetegsList(DTS As DataTable, ByVal ReturnAsRtf As Boolean) As String

        If ReturnAsRtf Then
            Dim RTFdoc As New RtfDocument(PaperSize.A4Paper, PaperOrientation.Portrait, Lcid.Hungarian)
            If Not IsNothing(DTS) Then
                Dim rtfPar As RtfParagraph = RTFdoc.addParagraph
                Dim rtfFont = RTFdoc.createFont("Times New Roman")
                rtfPar.AddText("Krónikus betegségek:" & vbNewLine, rtfFont, 11, FontStyleFlag.Bold)

                For Each DRW As DataRow In DTS.Rows
                    rtfPar.AddText(DRW(1) & " - " & DRW(0) & vbNewLine)
                Next
                DTS.Clear()
                DTS.Dispose()
            End If
            FormatKronbetegsList = RTFdoc.render
        Else
            Dim TXT As String = ""
            If Not IsNothing(DTS) Then
                For Each DRW As DataRow In DTS.Rows
                    TXT = TXT & DRW(0) & vbNewLine
                Next
                DTS.Clear()
                DTS.Dispose()
            End If
            FormatKronbetegsList = TXT
        End If
    End Function

    ''' <summary>
    ''' Writes one diagnosis per line, under a heading in RTF mode. The caller's list is emptied
    ''' afterwards, but not disposed.
    ''' </summary>
    Private Function FormatDiagList(LST As List(Of String), ByVal ReturnAsRtf As Boolean) As String

        If ReturnAsRtf Then
            Dim RTFdoc As New RtfDocument(PaperSize.A4Paper, PaperOrientation.Portrait, Lcid.Hungarian)
            If Not IsNothing(LST) Then
                Dim TXT As String
                Dim rtfPar As RtfParagraph = RTFdoc.addParagraph
                Dim rtfFont = RTFdoc.createFont("Times New Roman")
                rtfPar.AddText("Aktuális diagnózisok:" & vbNewLine, rtfFont, 11, FontStyleFlag.Bold)

                For Each TXT In LST
                    rtfPar.AddText(TXT & vbNewLine)
                Next
                LST.Clear()
            End If
            FormatDiagList = RTFdoc.render
        Else
            Dim TXT As String = ""
            If Not IsNothing(LST) Then
                For Each TMP As String In LST
                    TXT &= TMP & vbNewLine
                Next
                LST.Clear()
            End If
            FormatDiagList = TXT
        End If
    End Function

    ''' <summary>
    ''' Loads the 'Diagnozis' record whose Root is the given karton key. The RTF variant is stored
    ''' in the ORVOSIVELEMENY attribute and the plain-text variant in _ORVOSIVELEMENY. A missing or
    ''' empty record gives "".
    ''' </summary>
    Private Function GetOrvosiVelemeny(RecID As Long, ByVal ReturnAsRtf As Boolean) As String

        Dim RTF As String = NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID)
        Dim TMP As String
        If Not IsNothing(RTF) AndAlso RTF <> "" Then
            If ReturnAsRtf Then
                TMP = GetXMLAttribute(RTF, "ORVOSIVELEMENY")
            Else
                TMP = GetXMLAttribute(RTF, "_ORVOSIVELEMENY")
            End If

        Else
            TMP = ""
        End If
        GetOrvosiVelemeny = TMP
    End Function

    ''' <summary>
    ''' Same lookup as GetOrvosiVelemeny, for the 'Panasz' record, with PANASZOK holding RTF and
    ''' _PANASZOK holding plain text.
    ''' </summary>
    Private Function GetPanaszok(RecID As Long, ByVal ReturnAsRtf As Boolean) As String

        Dim RTF As String = NucleusApp.DBConn.GetDataXML("RecordType='Panasz' and Root = " & RecID)
        Dim TMP As String
        If Not IsNothing(RTF) AndAlso RTF <> "" Then
            If ReturnAsRtf Then
                TMP = GetXMLAttribute(RTF, "PANASZOK")
            Else
                TMP = GetXMLAttribute(RTF, "_PANASZOK")
            End If

        Else
            TMP = ""
        End If
        GetPanaszok = TMP
    End Function

    ''' <summary>
    ''' Returns the KORELOZMENYEK attribute of the patient's 'Korelozm' record as stored, or "" when
    ''' there is no record. The declared type is Object, but the value is always a String.
    ''' </summary>
    Private Function GetKorelozmenyRTF(RootID) As Object

        Dim TXT As String
        Dim KRZ As String = NucleusApp.DBConn.GetDataXML("RecordType='Korelozm' and Root = " & RootID)

        TXT = ""
        If Not IsNothing(KRZ) AndAlso KRZ <> "" Then
            TXT = GetXMLAttribute(KRZ, "KORELOZMENYEK")
        End If
        GetKorelozmenyRTF = TXT
    End Function

    ''' <summary>
    ''' Looks up the 'Alapstat' record by root ID and passes it to FormatAlapstatuszRTF only when
    ''' the XML is non-empty. Otherwise it returns "".
    ''' </summary>
    Private Function GetAlapstatuszRTF(RootID) As Object
        Dim TXT As String
        Dim ALP As String = NucleusApp.DBConn.GetDataXML("RecordType='Alapstat' and Root = " & RootID)

        TXT = ""
        If Not IsNothing(ALP) AndAlso ALP <> "" Then
            TXT = FormatAlapstatuszRTF(ALP)
        End If

        GetAlapstatuszRTF = TXT
    End Function

    ''' <summary>
    ''' Reads the attributes of the Record element into a hashtable and writes one line per
    ''' non-empty STATUS_ field, in this fixed order.
    ''' </summary>
    Private Function FormatAlapstatuszRTF(XML As String) As String
        Dim HT As Hashtable = GetXMLAttributes(XML, "Record")
        Dim RTFdoc As New RtfDocument(PaperSize.A4Paper, PaperOrientation.Portrait, Lcid.Hungarian)

        ' An empty hashtable still returns a rendered, empty RTF document, not "", so the caller's
        ' non-empty check will insert it.
        If HT.Count > 0 Then
            Dim rtfPar As RtfParagraph = RTFdoc.addParagraph
            Dim rtfFont = RTFdoc.createFont("Times New Roman")
            rtfPar.AddText("Alapstátusz:" & vbNewLine, rtfFont, 11, FontStyleFlag.Bold)

            ' A key missing from the hashtable yields Nothing. VB string comparison treats Nothing
            ' as equal to "", so absent fields are skipped just like blank ones. For example, only
            ' STATUS_SZIV="ok" produces the heading plus "Szív: ok".
            If HT("STATUS_BOR") <> "" Then rtfPar.AddText("Bőr: " & HT("STATUS_BOR") & vbNewLine)
            If HT("STATUS_NYHARTYA") <> "" Then rtfPar.AddText("Nyálkahártya: " & HT("STATUS_NYHARTYA") & vbNewLine)
            If HT("STATUS_GARAT") <> "" Then rtfPar.AddText("Garat: " & HT("STATUS_GARAT") & vbNewLine)
            If HT("STATUS_FOGAZAT") <> "" Then rtfPar.AddText("Fogazat: " & HT("STATUS_FOGAZAT") & vbNewLine)
            If HT("STATUS_EMLO") <> "" Then rtfPar.AddText("Emlő: " & HT("STATUS_EMLO") & vbNewLine)
            If HT("STATUS_MELLKAS") <> "" Then rtfPar.AddText("Mellkas: " & HT("STATUS_MELLKAS") & vbNewLine)
            If HT("STATUS_SZIV") <> "" Then rtfPar.AddText("Szív: " & HT("STATUS_SZIV") & vbNewLine)
            If HT("STATUS_TUDO") <> "" Then rtfPar.AddText("Tüdő: " & HT("STATUS_TUDO") & vbNewLine)
            If HT("STATUS_HAS") <> "" Then rtfPar.AddText("Has: " & HT("STATUS_HAS") & vbNewLine)
            If HT("STATUS_EREK") <> "" Then rtfPar.AddText("Erek: " & HT("STATUS_EREK") & vbNewLine)
            If HT("STATUS_ERZEKSZ") <> "" Then rtfPar.AddText("Érzékszervek: " & HT("STATUS_ERZEKSZ") & vbNewLine)
            If HT("STATUS_MOZGASSZ") <> "" Then rtfPar.AddText("Mozgásszervek: " & HT("STATUS_MOZGASSZ") & vbNewLine)
            rtfPar.AddText(vbNewLine)
            HT.Clear()
        End If
        Return RTFdoc.render
    End Function

#End Region

End Class
