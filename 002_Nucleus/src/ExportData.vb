' A dialog where the user picks an employer from a combo box, checks workers of that employer in a
' ListView, and writes an RTF report about the checked workers. The constructor fills the employer
' combo and sets the date range to the whole previous calendar year. Changing the employer or
' either filter checkbox calls UpdateDolgozoList, which rebuilds the worker list from the database
' and drops any existing checks. Each list row keeps the worker's Root value in a zero-width
' second column, and CreateRtfDoc uses it for every per-worker lookup. The save path chosen in the
' dialog is kept in FileName, so the next export proposes the same path.
Imports System.Windows.Forms
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Common
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedForms

Public Class ExportData
    ''' <summary>
    ''' Shared application object; every database call in this form goes through its DBConn.
    ''' </summary>
    Private NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    Private SELECTED As Integer = 0
    Private SQLSTM As String = ""
    ''' <summary>
    ''' Path of the last saved report. It starts empty, which makes the save dialog propose
    ''' "Export.rtf", and after that it holds the last path the user accepted.
    ''' </summary>
    Private FileName As String = ""
    ''' <summary>
    ''' Set to True while UpdateDolgozoList refills the list, so that DolgozokList_ItemChecked does
    ''' not recount the checked rows for every added item.
    ''' </summary>
    Private SuppressCount = False

    ''' <summary>
    ''' Builds the employer combo and the list columns once. The worker list stays empty until an
    ''' employer is selected, because only the selection and checkbox handlers fill it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' *************************************************************
        Dim DT = NucleusApp.DBConn.RunSqlToTable("SELECT ID, RecordKey FROM Data WHERE ID in (SELECT RecordID FROM KARTONOK WHERE Type='Munkáltató' AND Status=0) ORDER BY RecordKey")
        ' RunSqlToTable can return Nothing, in which case the combo is left empty and the form
        ' still opens.
        If DT IsNot Nothing Then
            Munkaltatok.BeginUpdate()
            For Each drw As DataRow In DT.Rows
                ' Each employer is added as a ComboItem built from its Data ID and its RecordKey.
                ' UpdateDolgozoList later reads the selected item's Value for the Extraid filter.
                Munkaltatok.Items.Add(New nedFormPanel.ComboItem(drw(0).ToString, drw(1).ToString))
            Next
            Munkaltatok.EndUpdate()
            DT.Clear()
            DT.Dispose()
        End If
        ' The default range is January 1 to December 31 of the year before today. If today falls
        ' in year Y, both pickers point into Y−1.
        Me.DTFrom.Value = New DateTime(DateTime.Today.Year - 1, 1, 1)
        Me.DTTo.Value = New DateTime(DateTime.Today.Year - 1, 12, 31)
        ' *************************************************************
        DolgozokList.Columns.Add("", CInt(DolgozokList.Width * 0.06), HorizontalAlignment.Right)       ' Selected
        ' The zero width hides this column, but its text (SubItems(1)) is the worker's Root.
        ' CreateRtfDoc puts that text straight into every query, so the column order must stay the
        ' same.
        DolgozokList.Columns.Add("ID", 0, HorizontalAlignment.Right)                             ' ID
        DolgozokList.Columns.Add("Név (szül.idő)", CInt(DolgozokList.Width * 0.88), HorizontalAlignment.Left)   ' Dolgozó
    End Sub

    ''' <summary>
    ''' Rebuilds the worker list for the selected employer and does nothing when no employer is
    ''' selected. The whole list is cleared, so checks made earlier are lost every time a filter
    ''' changes. The date pickers are read only when this runs or when the report is built.
    ''' </summary>
    Private Sub UpdateDolgozoList()
        ' ******************************************************************************************************************
        If Munkaltatok.SelectedItem IsNot Nothing Then
            ' Each card in Kartonok is joined to its person's 'SzemAdatok' Data record through the
            ' shared Root. The query returns that Root, which goes into the hidden column, and the
            ' RecordKey, which is shown as the name.
            Dim SQLSTM As String = "SELECT D.Root, D.RecordKey from Kartonok K INNER JOIN Data D ON K.Root=D.Root AND D.RecordType='SzemAdatok'"
            If CB_Megjelent.Checked Then
                ' When checked, this keeps only people who have an 'Alkalmassagi' card opened
                ' inside the date range. Dates are compared as yyyyMMdd strings, so text order
                ' matches date order. DISTINCT keeps a person with several such cards from
                ' appearing more than once.
                SQLSTM &= " INNER JOIN (SELECT DISTINCT Root FROM Kartonok WHERE Type='Alkalmassagi' AND DateOpen BETWEEN '" & DTFrom.Value.ToString("yyyyMMdd") & "' AND '" & DTTo.Value.ToString("yyyyMMdd") & "') K2 ON K.Root=K2.Root "
            End If
            ' Limits the rows to cards whose Extraid equals the selected employer's Value.
            SQLSTM &= " WHERE K.Extraid=" & CType(Munkaltatok.SelectedItem, nedFormPanel.ComboItem).Value
            If CB_Aktualis.Checked Then
                ' When checked, this drops cards that already have a closing date, leaving only
                ' current ones.
                SQLSTM &= " AND K.DateClose is NULL"
            End If
            SQLSTM &= " ORDER BY D.RecordKey "
            Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(SQLSTM)
            If DT IsNot Nothing Then
                ' This holds three strings, indices 0 to 2, matching the three columns. The array
                ' is reused on each pass, and each new ListViewItem is built from its current
                ' contents.
                Dim newrow(2) As String
                ' Checking is suppressed for the whole rebuild, and the counter label is reset to
                ' 0 because the cleared list has no checked rows.
                SuppressCount = True
                DolgozokList.BeginUpdate()
                DolgozokList.Items.Clear()
                L_Kiv.Text = "Kiválasztva: 0"
                For Each drw As DataRow In DT.Rows
                    newrow(0) = ""
                    ' The Root goes into the hidden ID column, and RecordKey becomes the visible
                    ' name text.
                    newrow(1) = drw("Root")
                    newrow(2) = drw("RecordKey")
                    Dim newitem As New ListViewItem(newrow)
                    DolgozokList.Items.Add(newitem)
                Next
                DolgozokList.EndUpdate()
                SuppressCount = False
                DT.Clear()
                DT.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks every row. Each check raises ItemChecked, so the counter is recomputed once per row
    ''' and ends up equal to the row count.
    ''' </summary>
    Private Sub B_Mindenki_Click(sender As Object, e As EventArgs) Handles B_Mindenki.Click
        For Each x In DolgozokList.Items
            CType(x, ListViewItem).Checked = True
        Next
    End Sub
    Private Sub B_Export_Click(sender As Object, e As EventArgs) Handles DolgozokList.DoubleClick, B_Export.Click

    End Sub

    ''' <summary>
    ''' The checkbox and employer-selection handlers all just rebuild the worker list with the
    ''' current settings.
    ''' </summary>
    Private Sub CB_Aktualis_CheckedChanged(sender As Object, e As EventArgs) Handles CB_Aktualis.CheckedChanged
        UpdateDolgozoList()
    End Sub

    Private Sub CB_Megjelent_CheckedChanged(sender As Object, e As EventArgs) Handles CB_Megjelent.CheckedChanged
        UpdateDolgozoList()
    End Sub

    Private Sub Munkaltatok_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Munkaltatok.SelectedIndexChanged
        UpdateDolgozoList()
    End Sub

    ''' <summary>
    ''' Counts the checked rows by scanning the whole list on each event. For example, three checked
    ''' rows out of five set the label to "Kiválasztva: 3". The count is skipped while
    ''' UpdateDolgozoList is refilling the list.
    ''' </summary>
    Private Sub DolgozokList_ItemChecked(sender As Object, e As ItemCheckedEventArgs) Handles DolgozokList.ItemChecked
        If Not SuppressCount Then
            Dim Darab As Integer = 0
            For Each x In DolgozokList.Items
                If CType(x, ListViewItem).Checked Then Darab += 1
            Next
            L_Kiv.Text = "Kiválasztva: " & Darab.ToString
        End If
    End Sub

    Private Sub B_CreateDoc_Click(sender As Object, e As EventArgs) Handles B_CreateTevDoc.Click
        ' The dialog proposes the previous export path when there is one, otherwise "Export.rtf".
        If FileName = "" Then
            SaveFileDialog1.FileName = "Export.rtf"
        Else
            SaveFileDialog1.FileName = FileName
        End If
        SaveFileDialog1.Filter = "Rich text fájlok|*.rtf"
        ' The report is written only when the user confirms the dialog. The chosen path is stored
        ' first, because CreateRtfDoc saves to and opens FileName.
        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
            FileName = SaveFileDialog1.FileName
            CreateRtfDoc()
        End If
    End Sub

    ''' <summary>
    ''' Builds the report as a single RTF document and saves it to FileName. Nothing is written or
    ''' shown when the employer combo text is empty. The document is a centered title, the employer
    ''' line, then one paragraph per checked worker followed by a centered separator, and finally a
    ''' right-aligned creation timestamp.
    ''' </summary>
    Private Sub CreateRtfDoc()
        Dim RtfDoc As New nedReports.RtfWriter.RtfDocument(nedReports.RtfWriter.PaperSize.A4, nedReports.RtfWriter.PaperOrientation.Portrait, nedReports.RtfWriter.Lcid.Hungarian, NucleusApp.GUI.RTFDocDefaultFont.FontFamily.Name, CInt(NucleusApp.GUI.RTFDocDefaultFont.Size))
        Dim RtfPar As nedReports.RtfWriter.RtfParagraph
        Dim Fonts As nedReports.RtfWriter.FontDescriptor = RtfDoc.createFont("Courier New")
        Dim Record As Hashtable
        Dim Line As Object = "- - - - -"
        Dim XMLRecord As String
        Dim Ertek As String

        ' ***************************************************************************************************************************************************
        If Not String.IsNullOrEmpty(Munkaltatok.Text) Then
            ' The wait cursor stays on for all the per-worker queries and is reset only after the
            ' save.
            Cursor.Current = Cursors.WaitCursor
            RtfPar = RtfDoc.addParagraph
            RtfPar.Alignment = nedReports.RtfWriter.Align.Center
            RtfPar.AddText("Tevékenység kimutatás", Fonts, 13, nedReports.RtfWriter.FontStyleFlag.Bold)
            RtfPar = RtfDoc.addParagraph
            RtfPar.Alignment = nedReports.RtfWriter.Align.Justify
            RtfPar.AddText("Munkáltató: ", Fonts, 11, nedReports.RtfWriter.FontStyleFlag.Bold)
            RtfPar.AddText(Munkaltatok.Text & vbNewLine, Fonts, 11)
            ' Unchecked rows are skipped. If no row is checked, the document still gets the title,
            ' the employer line and the timestamp.
            For Each row As ListViewItem In DolgozokList.Items
                If row.Checked Then
                    ' ******************************************************************************************************
                    RtfPar = RtfDoc.addParagraph
                    ' Every lookup for this worker filters on the Root text from the hidden column
                    ' and on one RecordType. The XML's "Record" element attributes are read into a
                    ' Hashtable keyed by field name.
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='SzemAdatok'")
                    Record = XmlFunctions.GetXMLAttributes(XMLRecord, "Record")
                    ' ******************************************************************************************************
                    RtfPar.AddText("Név: ", Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                    ' Personal data is always printed, whatever the XML contains, and the values
                    ' are shown exactly as they are stored.
                    RtfPar.AddText(String.Format("{0} {1}", Record("CSALADI_NEV"), Record("KERESZTNEV")) & vbNewLine, Fonts, 10)
                    ' ******************************************************************************************************
                    RtfPar.AddText("Születési hely, idő: ", Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                    ' The birth-name line that follows is printed only when that attribute is
                    ' non-empty.
                    RtfPar.AddText(String.Format("{0}, {1}", Record("SZUL_HELY"), Record("SZUL_IDO")) & vbNewLine, Fonts, 10)
                    ' ******************************************************************************************************
                    If Record("SZULKORI_NEV") <> "" Then
                        RtfPar.AddText("Születéskori név: ", Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                        RtfPar.AddText(Record("SZULKORI_NEV") & vbNewLine, Fonts, 10)
                    End If
                    ' ******************************************************************************************************
                    RtfPar.AddText("Anyja neve: ", Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                    RtfPar.AddText(Record("ANYJA_NEVE") & vbNewLine, Fonts, 10)
                    ' ******************************************************************************************************
                    RtfPar.AddText("TAJ száma: ", Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                    RtfPar.AddText(Record("TAJSZAM") & vbNewLine & vbNewLine, Fonts, 10)
                    ' ******************************************************************************************************
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='Beosztas'")
                    ' The job record is read the same way. Its yes/no fields are stored as text,
                    ' so they are compared with the string "True".
                    Record = XmlFunctions.GetXMLAttributes(XMLRecord, "Record")
                    RtfPar.AddText("Munkaköri adatok:" & vbNewLine, Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold, nedReports.RtfWriter.FontStyleFlag.Underline)
                    RtfPar.AddText(String.Format("Munkakör: {0} (FEOR: {1})", Record("BEOSZTAS"), Record("FEOR")) & vbNewLine, Fonts, 10)
                    RtfPar.AddText(String.Format("Besorolás: {0}, napi óraszám: {1} ", Record("FIZTERH"), Record("NAPIORASZAM")) & vbNewLine, Fonts, 10)
                    RtfPar.AddText(String.Format("Fogl.eü.osztály: {0}", Record("FOGL_E_OSZT")) & vbNewLine, Fonts, 10)
                    If Record("JARV_KIEM") = "True" Then
                        RtfPar.AddText("Járványügyi szempontból kiemelt munkakör!" & vbNewLine, Fonts, 10)
                    End If
                    If Record("CSOK_MK") = "True" Then
                        RtfPar.AddText(String.Format("Csökkent munkaképessegű személy, a csökkenés mértéke: {0}", Record("CSOK_MERTEK")) & vbNewLine, Fonts, 10)
                    End If
                    RtfPar.AddText(vbNewLine)
                    ' ******************************************************************************************************
                    RtfPar.AddText("Kórelőzmények:" & vbNewLine, Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold, nedReports.RtfWriter.FontStyleFlag.Underline)
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='KronBetegs'")
                    ' Each optional history section is added only when GetDataXML returns
                    ' non-empty XML for that RecordType; otherwise its heading is left out too.
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        RtfPar.AddText("Krónikus megbetegedések:" & vbNewLine, Fonts, 10)
                        ' Each list entry is formatted by filling the placeholders with the named
                        ' attributes in order. For example, {0} takes "Felfedezve", {1} takes
                        ' "BNO" and {2} takes "BNO_NEV".
                        Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "KRON_BETEGSEGEK", "{0}: {1} - {2}", {"Felfedezve", "BNO", "BNO_NEV"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                    End If
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='KorBetegs'")
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        RtfPar.AddText("Egyéb megbetegedések:" & vbNewLine, Fonts, 10)
                        Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "KOR_BETEGSEGEK", "{0}: {1} - {2}", {"Felfedezve", "BNO", "BNO_NEV"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                    End If
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='Allergiak'")
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        RtfPar.AddText("Allergiák:" & vbNewLine, Fonts, 10)
                        ' The allergy record holds two lists, and both are printed under one
                        ' heading: general allergies first, then drug allergies.
                        Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "ALT_ALLERGIAK", "    - {0}", {"Ált_Allergiák"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                        Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "GYOGYSZ_ALLERGIAK", "    - {0}", {"Gyógyszerallergiák"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                    End If
                    ' ******************************************************************************************************
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='Gondozasok'")
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        RtfPar.AddText("Gondozások:" & vbNewLine, Fonts, 10)
                        ' This template spreads each entry over two lines. The period and type
                        ' come first, then an indented code, name and remark.
                        Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "Gondozasok", "{0} - {1}, {2}:" & vbNewLine & "    {3} - {4}, {5}",
                                                                           {"KEZD", "VEGE", "GOND_TIPUS", "BNO", "BNO_NEV", "MEGJ"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                    End If
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='Korelozm'")
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        ' This record supplies one free-text attribute rather than a list, and it
                        ' is printed as is.
                        Ertek = XmlFunctions.GetXMLAttribute(XMLRecord, "_KORELOZMENYEK")
                        RtfPar.AddText(Ertek & vbNewLine)
                    End If
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='FoglMegbet'")
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        RtfPar.AddText("Foglalkozási megbetegedések:" & vbNewLine, Fonts, 10)
                        Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "FoglMegbetegedesek", "{0}, {1}:" & vbNewLine & "    {2} - {3}, {4}",
                                                                           {"FELISM", "FOGL_MEGBET", "BNO", "BNO_NEV", "MEGJ"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                    End If
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='DolgExpoz'")
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        RtfPar.AddText("Expoziciók:" & vbNewLine, Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold, nedReports.RtfWriter.FontStyleFlag.Underline)
                        ' Unlike the other history lists, this heading is bold and underlined,
                        ' like the main section headings.
                        Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "DolgExpoziciok", "{0} - {1}, {2}: {3} ({4} {5})",
                                                                           {"FELISM", "MEGSZUNT", "EXPOZICIOK", "EXP_PARAM", "ERTEK", "MEGJ"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                    End If
                    ' ******************************************************************************************************
                    XMLRecord = NucleusApp.DBConn.GetDataXML("Root=" & row.SubItems(1).Text & " AND RecordType='Vedofelsz'")
                    If Not String.IsNullOrEmpty(XMLRecord) Then
                        RtfPar.AddText("Előírt védőfelszerelések:" & vbNewLine, Fonts, 10)
                        Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(XMLRecord, "Vedofelsz", "    {0} - {1}, {2}",
                                                                           {"VEDOFELSZ", "VEDOFELSZ_KSZ", "MEGJ"})
                        For Each x In Items
                            RtfPar.AddText(x & vbNewLine)
                        Next
                    End If
                    ' ******************************************************************************************************
                    RtfPar.AddText(vbNewLine)
                    ' ******************************************************************************************************
                    RtfPar.AddText("Alkalmassági vizsgálatok:" & vbNewLine, Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold, nedReports.RtfWriter.FontStyleFlag.Underline)
                    ' Exams come from 'Alkalmassagi' cards of this worker opened inside the date
                    ' range, oldest first. The inner joins drop any exam missing either its
                    ' 'Alkvel' or its 'Vizsgalat' child record. The columns are 0 = exam ID, 1 =
                    ' open date, 2 = card XML, 3 = Alkvel XML, 4 = Vizsgalat XML.
                    Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT D1.ID,K.DATEOPEN,D1.XML,D2.XML,D3.XML" &
                                                                          " FROM Kartonok K" &
                                                                          " INNER JOIN Data D1 ON K.RecordID=D1.Id AND K.Type='Alkalmassagi'" &
                                                                          " INNER JOIN Data D2 ON D1.ID=D2.Root AND D2.RecordType='Alkvel'" &
                                                                          " INNER JOIN Data D3 ON D1.ID=D3.Root AND D3.RecordType='Vizsgalat'" &
                                                                          " WHERE K.Root=" & row.SubItems(1).Text & " AND K.DATEOPEN BETWEEN '" & DTFrom.Value.ToString("yyyyMMdd") & "' AND '" & DTTo.Value.ToString("yyyyMMdd") & "'" &
                                                                          " ORDER BY K.DATEOPEN")
                    ' With no matching exams, only the section heading is printed.
                    If DT IsNot Nothing Then
                        For Each drw As DataRow In DT.Rows
                            ' ******************************************************************************************************
                            Record = XmlFunctions.GetXMLAttributes(drw(2), "Record")
                            ' DATEOPEN is stored as yyyyMMdd. The substrings at 0–3, 4–5 and 6–7
                            ' are joined with dots, so the heading reads YYYY.MM.DD followed by
                            ' the log number from the card XML.
                            Ertek = drw(1)
                            RtfPar.AddText(String.Format("{0}.{1}.{2} {3}:", Ertek.Substring(0, 4), Ertek.Substring(4, 2), Ertek.Substring(6, 2), Record("NAPLOSORSZAM")) & vbNewLine, Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                            RtfPar.AddText(String.Format("Alkalmassági típusa: {0}", Record("ELL_TIP")) & vbNewLine, Fonts, 10)
                            RtfPar.AddText(String.Format("Alkalmassági oka: {0}", Record("ELL_OK")) & vbNewLine, Fonts, 10)
                            ' ******************************************************************************************************
                            RtfPar.AddText("Vizsgálatok:" & vbNewLine, Fonts, 10)
                            ' Column 4 is the examination record, holding pulse, blood pressure,
                            ' findings and sense checks. It is read before column 3.
                            Record = XmlFunctions.GetXMLAttributes(drw(4), "Record")
                            RtfPar.AddText(String.Format("Vérnyomás: {0}, pulzus: {1}", Record("VERNYOMAS"), Record("PULZUS")) & vbNewLine, Fonts, 10)
                            RtfPar.AddText(Record("_VIZSGALATOK") & vbNewLine, Fonts, 10)
                            RtfPar.AddText(String.Format("Látás: {0}; hallás: {1}", Record("STATUS_LATAS"), Record("STATUS_HALLAS")) & vbNewLine, Fonts, 10)
                            ' ******************************************************************************************************
                            Record = XmlFunctions.GetXMLAttributes(drw(3), "Record")
                            ' Column 3 is the opinion record. The header, job, verdict,
                            ' restrictions and justification below all come from it.
                            RtfPar.AddText(String.Format("{0} {1} alkalmasság vélemény:", Record("VIZSG_FOK"), Record("VIZSG_TIPUS")) & vbNewLine, Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Underline)
                            RtfPar.AddText(String.Format("A dolgozó ""{0}"" munkakörben ", Record("BEOSZTAS")), Fonts, 10)
                            RtfPar.AddText(Record("ALK_VEL"), Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                            ' ******************************************************************************************************
                            Dim Items = XmlFunctions.GetXMLAllListItemsFormatted(CStr(drw(3)), "ALK_KORL", "    {0},{1}", {"FOGL_KORL", "MEGJ"})
                            ' The restrictions heading is printed only when the opinion XML
                            ' contains at least one list entry.
                            If Items IsNot Nothing AndAlso Items.Count > 0 Then
                                RtfPar.AddText("Alkalmassági korlátozások:" & vbNewLine, Fonts, 10)
                                For Each x In Items
                                    RtfPar.AddText(x & vbNewLine)
                                Next
                            End If
                            ' ******************************************************************************************************
                            RtfPar.AddText(Record("INDOK") & vbNewLine, Fonts, 10)
                            ' ******************************************************************************************************

                            Items = NucleusApp.DBConn.RunSqlToList(String.Format("SELECT XML FROM DATA WHERE Root={0} AND Parent={1} AND RecordType = 'FormData' and RecordKey like 'Tovabbkuld%'", row.SubItems(1).Text, drw(0)))
                            ' Referrals are 'FormData' records whose Parent is this exam's ID and
                            ' whose RecordKey starts with 'Tovabbkuld'. Each returned XML string
                            ' is parsed separately into one line.
                            If Items IsNot Nothing AndAlso Items.Count > 0 Then
                                RtfPar.AddText("Beutalások:" & vbNewLine, Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
                                For Each x In Items
                                    Record = XmlFunctions.GetXMLAttributes(x, "Record")
                                    RtfPar.AddText(String.Format("{0}: {1} - {2}", Record("TOV_OK"), Record("KGY_KOD"), Record("KGY_NEV")) & vbNewLine, Fonts, 10)
                                Next
                            End If

                            ' A blank line separates consecutive exams of the same worker.
                            RtfPar.AddText(vbNewLine)
                        Next
                        DT.Clear()
                        DT.Dispose()
                    End If
                    ' ******************************************************************************************************
                    RtfPar = RtfDoc.addParagraph
                    ' The separator closes each worker's block, so it appears once per checked
                    ' row.
                    RtfPar.Alignment = nedReports.RtfWriter.Align.Center
                    RtfPar.AddText(Line)
                End If
            Next
            ' The timestamp paragraph is added after all workers, using the current local time.
            RtfPar = RtfDoc.addParagraph
            RtfPar.Alignment = nedReports.RtfWriter.Align.Right
            RtfPar.AddText("Készült: " & Now.ToString("yyyy.MM.dd HH:mm"), Fonts, 10, nedReports.RtfWriter.FontStyleFlag.Bold)
            ' The document is saved to the path chosen in the dialog. The cursor is reset and the
            ' message is shown only after the save returns.
            RtfDoc.save(FileName)
            Cursor.Current = Cursors.Arrow
            MsgBox("A dokumentum elkészült")
            ' Opens the saved file with whatever program the system associates with .rtf files.
            Diagnostics.Process.Start(FileName)
        End If
        ' ***************************************************************************************************************************************************
    End Sub

End Class
