' Builds two printable RTF documents from a filled-in form and shows a trend chart for one
' measured value. PrintKomplexSzures fills the header of an embedded template. It then walks a
' fixed sequence of examination panels and writes each panel's finding, opinion and examiner into
' column 1 of table 3, using one running row counter, and ends with a separately stored summary
' record. PrintNoverNaplo fills a different template with patient data, nursing details and vital
' signs. In both print methods the document is registered with the form manager and shown before
' its template is loaded. ShowChart reads stored XML records for a root ID, takes one control's
' value from each, trims a fixed-length unit suffix, parses numbers and shows them as a bar or
' spline chart in a popup.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports DevComponents.DotNetBar
Imports telroZo.Nucleus.EESZT

Partial Public Class NucleusMD


    ''' <summary>
    ''' Returns Nothing when the document failed to load; otherwise the returned document is already
    ''' registered with the form manager and visible on screen.
    ''' </summary>
    Private Function PrintKomplexSzures(tForm As nedForm) As RTFDocument
        Dim DPIScale As Single = NucleusApp.GUI.DPIScale
        Dim HideToolbar As Boolean = False
        Dim HideMenu As Boolean = False

        ' RootID must be set in the initializer, because the person lookup on the next line reads
        ' it back from Lap.RootID.
        Dim Lap As New RTFDocument(DPIScale, HideToolbar, HideMenu, AddressOf CallBack) With {.RootID = tForm.ExtraID, .ParentID = tForm.RecID}
        Dim tPerson As Person = Person.GetPerson(Lap.RootID, True)
        Dim tPanel As nedFormPanel
        Dim tCtrl As nedFormattedTextBox
        ' RowPtr is the table 3 row that the next section writes into; sections start at row 2.
        ' Appended is 0 or 1 and records whether an opinion or examiner line went into the current
        ' row, so that row is advanced only once.
        Dim RowPtr As Integer = 2
        Dim Appended As Integer = 0

        ' The person has already been fetched, but nothing is registered or shown until the
        ' document reports it loaded; a failed document is disposed here.
        If Not Lap.Loaded Then
            Lap.Dispose()
            Return Nothing
        End If

        NucleusApp.FormMgr.Add(Lap)
        Lap.LogoFile = NucleusApp.AppConfig.Logo
        Lap.DocName = "AmbLap"
        ' The form content must be a Kartonok.VizsgalatiLap, or the DirectCast throws.
        Lap.EKatID = DirectCast(tForm.Content, Kartonok.VizsgalatiLap).EKATID

        Lap.EnableEESZT(False)
        Lap.Show()
        ' The template is loaded after Show. The cell coordinates used below refer to its tables,
        ' and the row is always the second argument.
        Lap.LoadTemplate(New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.SZLAP1.rtf")), False)
        Lap.SetToA4()
        Lap.ShowLogo()

        Lap.AddCellText(1, 1, 1, "Szűrővizsgálat összefoglaló")
        Lap.AddCellText(2, 1, 2, tPerson.Nev)
        Lap.AddCellText(2, 1, 4, NucleusApp.SzolgaltatoAdatok.Azonosito)
        Lap.AddCellText(2, 2, 2, tPerson.SzulIdo)
        ' Date and time are joined with a space, so when both are empty a single space is still
        ' written.
        Lap.AddCellText(2, 4, 2, tForm.GetControlValue("SZURNAPLO", "SZURDAT") & " " & tForm.GetControlValue("SZURNAPLO", "SZURTIME"))
        Lap.AddCellText(2, 4, 4, tForm.GetControlValue("SZURNAPLO", "SZURESSORSZAM"))

        ' Anamnézis állapot
        tPanel = tForm.FindPanel("ANAMNEZIS")
        If tPanel IsNot Nothing Then
            Dim Temp As String = tPanel.GetControlValue("BMI")
            ' The anthropometry line is printed only when BMI has a value. The other measurements
            ' go into the format as they are, even when empty.
            If Temp <> "" Then
                Temp = String.Format("Testmagasság: {0}, testsúly: {1} » BMI: {2}    Haskörfogat: {3} » testzsír: {4}{5}", tPanel.GetControlValue("MAGASSAG"), tPanel.GetControlValue("TESTSULY"), tPanel.GetControlValue("BMI"), tPanel.GetControlValue("DEREKKORF"), tPanel.GetControlValue("TESTZS"), vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, Temp, False, True)
                RowPtr += 1
            End If
        End If

        ' EKG
        tPanel = tForm.FindPanel("EKG")
        ' Each examination panel follows the same pattern. The heading is set bold in the cell,
        ' then the finding's RTF is appended, and the row advances. Opinion and examiner then
        ' share the following row.
        If tPanel IsNot Nothing Then
            tCtrl = tPanel.GetControl("EKG", False)
            If Not tCtrl.IsEmpty Then
                Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
                Lap.AddCellText(3, RowPtr, 1, "EKG vizsgálat:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tCtrl.Rtf, True, False)
                RowPtr += 1
            End If

            ' Worked example: finding, opinion and examiner all present. RowPtr goes from 2 to 3
            ' after the finding, opinion and examiner both land in row 3, and RowPtr ends at 4.
            If Not DirectCast(tPanel.GetControl("EKGDIAG", False), nedListView).IsEmpty Then
                Lap.AddCellText(3, RowPtr, 1, "Vélemény:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tPanel.GetListViewContentFormatted("EKGDIAG", "{0} - {1}", vbNewLine), False, False)
                Appended = 1
            End If

            Dim Temp As String = tPanel.GetControlValue("LELETEZO")
            If Not String.IsNullOrEmpty(Temp) Then
                ' The leading newline appears only when an opinion was already written in this
                ' row, which separates the two blocks.
                Lap.AddCellText(3, RowPtr, 1, IIf(Appended = 1, vbNewLine, "") & "Leletezte: " & Temp & vbNewLine, False, False)
                Appended = 1
            End If

            ' Advancing by Appended and then resetting it keeps a panel with no opinion and no
            ' examiner from leaving an empty row.
            RowPtr += Appended
            Appended = 0
        End If

        ' Szpirometria
        tPanel = tForm.FindPanel("SPIRO")
        ' The spirometry panel takes its examiner from VIZSGALO rather than LELETEZO.
        If tPanel IsNot Nothing Then
            tCtrl = tPanel.GetControl("SPIROLELET", False)
            If Not tCtrl.IsEmpty Then
                Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
                Lap.AddCellText(3, RowPtr, 1, "Légzésfunkció vizsgálat:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tCtrl.Rtf, True, False)
                RowPtr += 1
            End If

            If Not DirectCast(tPanel.GetControl("SPIRODIAG", False), nedListView).IsEmpty Then
                Lap.AddCellText(3, RowPtr, 1, "Vélemény:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tPanel.GetListViewContentFormatted("SPIRODIAG", "{0} - {1}", vbNewLine), False, False)
                Appended = 1
            End If

            Dim Temp As String = tPanel.GetControlValue("VIZSGALO")
            If Not String.IsNullOrEmpty(Temp) Then
                Lap.AddCellText(3, RowPtr, 1, IIf(Appended = 1, vbNewLine, "") & "Vizsgálatot végezte: " & Temp & vbNewLine, False, False)
                Appended = 1
            End If

            RowPtr += Appended
            Appended = 0
        End If

        ' UH
        tPanel = tForm.FindPanel("UH")
        ' The ultrasound panel uses the same LELETEZO field but labels it as the examining doctor.
        If tPanel IsNot Nothing Then
            tCtrl = tPanel.GetControl("UHLELET", False)
            If Not tCtrl.IsEmpty Then
                Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
                Lap.AddCellText(3, RowPtr, 1, "UH vizsgálat:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tCtrl.Rtf, True, False)
                RowPtr += 1
            End If

            If Not DirectCast(tPanel.GetControl("UHDIAG", False), nedListView).IsEmpty Then
                Lap.AddCellText(3, RowPtr, 1, "Vélemény:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tPanel.GetListViewContentFormatted("UHDIAG", "{0} - {1}", vbNewLine), False, False)
                Appended = 1
            End If

            Dim tmpstr As String = tPanel.GetControlValue("LELETEZO")
            If Not String.IsNullOrEmpty(tmpstr) Then
                Lap.AddCellText(3, RowPtr, 1, IIf(Appended = 1, vbNewLine, "") & "Vizsgáló orvos: " & tmpstr & vbNewLine, False, False)
                Appended = 1
            End If

            RowPtr += Appended
            Appended = 0
        End If

        ' RTG
        tPanel = tForm.FindPanel("RTG")
        If tPanel IsNot Nothing Then
            tCtrl = tPanel.GetControl("RTGLELET", False)
            If Not tCtrl.IsEmpty Then
                Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
                Lap.AddCellText(3, RowPtr, 1, "Mellkas röntgen vizsgálat:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tCtrl.Rtf, True, False)
                RowPtr += 1
            End If

            If Not DirectCast(tPanel.GetControl("RTGDIAG", False), nedListView).IsEmpty Then
                Lap.AddCellText(3, RowPtr, 1, "Vélemény:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tPanel.GetListViewContentFormatted("RTGDIAG", "{0} - {1}", vbNewLine), False, False)
                Appended = 1
            End If

            Dim tmpstr As String = tPanel.GetControlValue("LELETEZO")
            If Not String.IsNullOrEmpty(tmpstr) Then
                Lap.AddCellText(3, RowPtr, 1, IIf(Appended = 1, vbNewLine, "") & "Leletezte: " & tmpstr & vbNewLine, False, False)
                Appended = 1
            End If

            RowPtr += Appended
            Appended = 0
        End If

        ' CT
        tPanel = tForm.FindPanel("CT")
        If tPanel IsNot Nothing Then
            tCtrl = tPanel.GetControl("CTLELET", False)
            If Not tCtrl.IsEmpty Then
                Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
                Lap.AddCellText(3, RowPtr, 1, "CT vizsgálat:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tCtrl.Rtf, True, False)
                RowPtr += 1
            End If

            If Not DirectCast(tPanel.GetControl("CTDIAG", False), nedListView).IsEmpty Then
                Lap.AddCellText(3, RowPtr, 1, "Vélemény:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tPanel.GetListViewContentFormatted("CTDIAG", "{0} - {1}", vbNewLine), False, False)
                Appended = 1
            End If

            Dim tmpstr As String = tPanel.GetControlValue("LELETEZO")
            If Not String.IsNullOrEmpty(tmpstr) Then
                Lap.AddCellText(3, RowPtr, 1, IIf(Appended = 1, vbNewLine, "") & "Leletezte: " & tmpstr & vbNewLine, False, False)
                Appended = 1
            End If

            RowPtr += Appended
            Appended = 0
        End If

        ' Szemnyomás
        tPanel = tForm.FindPanel("SZEMNY")
        ' A non-empty eye-pressure finding uses two rows: the heading gets a row of its own, then
        ' both eye pressures and the finding share the next row. Pressures are printed only when
        ' the finding is present.
        If tPanel IsNot Nothing Then
            tCtrl = tPanel.GetControl("SZEMLELET", False)
            If Not tCtrl.IsEmpty Then
                Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
                Lap.AddCellText(3, RowPtr, 1, "Szemnyomás-vizsgálat:")
                RowPtr += 1
                Lap.AddCellText(3, RowPtr, 1, $"Jobb szem: {tPanel.GetControlValue("SZNYJOBB")}, ball szem: {tPanel.GetControlValue("SZNYBAL")}." & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tCtrl.Rtf, True, False)
                RowPtr += 1
            End If

            If Not DirectCast(tPanel.GetControl("SZEMDIAG", False), nedListView).IsEmpty Then
                Lap.AddCellText(3, RowPtr, 1, "Vélemény:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tPanel.GetListViewContentFormatted("SZEMDIAG", "{0} - {1}", vbNewLine), False, False)
                Appended = 1
            End If

            Dim Temp As String = tPanel.GetControlValue("VIZSGALO")
            If Not String.IsNullOrEmpty(Temp) Then
                Lap.AddCellText(3, RowPtr, 1, IIf(Appended = 1, vbNewLine, "") & "Vizsgálatot végezte: " & Temp & vbNewLine, False, False)
                Appended = 1
            End If

            RowPtr += Appended
            Appended = 0
        End If

        ' Audiometria
        tPanel = tForm.FindPanel("AUDIOMETR")
        ' Here the image, opinion and examiner are all nested under the finding check. An empty
        ' audiometry finding therefore prints nothing from this panel.
        If tPanel IsNot Nothing Then
            tCtrl = tPanel.GetControl("AUDIOMET", False)
            If Not tCtrl.IsEmpty Then
                Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
                Lap.AddCellText(3, RowPtr, 1, "Audiometria vizsgálat:" & vbNewLine)
                Lap.AddCellText(3, RowPtr, 1, tCtrl.Rtf, True, False)
                RowPtr += 1

                ' The audiogram bitmap comes from the Audiogramm control assigned to the AUDADAT
                ' list view. It is disposed as soon as it has been added and takes a row of its
                ' own.
                Dim AudImage As System.Drawing.Bitmap = DirectCast(DirectCast(tPanel.GetControl("AUDADAT", False), nedListView).AssignedCtl, Audiogramm).GetImage(1)
                Lap.AddCellImage(3, RowPtr, 1, AudImage, "AUDIGRAM")
                AudImage.Dispose()
                RowPtr += 1

                If Not DirectCast(tPanel.GetControl("AUDDIAG", False), nedListView).IsEmpty Then
                    Lap.AddCellText(3, RowPtr, 1, "Vélemény:" & vbNewLine)
                    Lap.AddCellText(3, RowPtr, 1, tPanel.GetListViewContentFormatted("AUDDIAG", "{0} - {1}", vbNewLine), False, False)
                    Appended = 1
                End If

                Dim Temp As String = tPanel.GetControlValue("VIZSGALO")
                If Not String.IsNullOrEmpty(Temp) Then
                    Lap.AddCellText(3, RowPtr, 1, IIf(Appended = 1, vbNewLine, "") & "Vizsgálatot végezte: " & Temp & vbNewLine, False, False)
                    Appended = 1
                End If

                ' Appended is not reset because no later section reads it.
                RowPtr += Appended
            End If
        End If

        ' Összefoglaló
        Dim oData As Object = NucleusApp.DBConn.GetDataXML("ROOT=" & tForm.RecID.ToString & " AND RecordType='SUMMARY'")
        If Not String.IsNullOrEmpty(CStr(oData)) Then
            Lap.FormatCellText(3, RowPtr, 1, RTFDocument.FontStyle.Bold)
            Lap.AddCellText(3, RowPtr, 1, "Összegzés:" & vbNewLine)
            Lap.AddCellText(3, RowPtr, 1, XmlFunctions.GetXMLAttribute(CStr(oData), "SUMMARY"), True, False)
            RowPtr += 1

            ' Diagnoses are read from SUMMDIAG list items, with the BNO and BNO_NEV attributes
            ' filling {0} and {1}.
            Lap.AddCellText(3, RowPtr, 1, FormatDiagList(XmlFunctions.GetXMLAllListItemsFormatted(CStr(oData), "SUMMDIAG", "{0} - {1}", {"BNO", "BNO_NEV"}), False), False, False)
            RowPtr += 1

            ' The evaluator goes into a fixed cell of table 4, outside the RowPtr flow.
            Lap.AddCellText(4, 1, 2, XmlFunctions.GetXMLAttribute(CStr(oData), "VELEMENYEZO"), False, False)
        End If
        Return Lap
    End Function

    ''' <summary>
    ''' Nothing is returned; on success the document is left shown and registered with the form
    ''' manager. This method reads the NOVERNAPLO panel directly, with no check for its absence.
    ''' </summary>
    Private Sub PrintNoverNaplo(tForm As nedForm)
        Dim DPIScale As Single = NucleusApp.GUI.DPIScale
        Dim HideToolbar As Boolean = False
        Dim HideMenu As Boolean = False

        Dim Lap As New RTFDocument(DPIScale, HideToolbar, HideMenu, AddressOf CallBack)
        Dim tPerson As Person = Person.GetPerson(tForm.ExtraID, True)
        Dim tPanel As nedFormPanel
        Dim tmpstr As String

        tPanel = tForm.FindPanel("NOVERNAPLO")
        ' The activity description starts the free-text block, and vital signs are appended below
        ' it.
        tmpstr = tPanel.GetControlValue("NOV_TEV_LEIRAS") & vbNewLine

        If Not Lap.Loaded Then
            Lap.Dispose()
            Exit Sub
        End If

        NucleusApp.FormMgr.Add(Lap)
        Lap.LogoFile = NucleusApp.AppConfig.Logo
        ' RootID is set only after the load check here, unlike PrintKomplexSzures, which sets it
        ' in the initializer.
        Lap.RootID = tForm.ExtraID
        Lap.Show()
        ' These settings are applied after Show and hide the menu even though the constructor
        ' received HideMenu = False.
        Lap.HideSaveButton = True
        Lap.HideMenu = True
        Lap.LoadTemplate(New IO.StreamReader(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("Nucleus.VLAP2.rtf")), False)
        Lap.ShowLogo()

        Lap.AddCellText(1, 1, 1, "Ápolási ellátási lap")
        Lap.AddCellText(2, 1, 2, tPerson.Nev)
        Lap.AddCellText(2, 1, 4, NucleusApp.SzolgaltatoAdatok.Azonosito)
        Lap.AddCellText(2, 2, 2, tPerson.SzulIdo)
        Lap.AddCellText(2, 2, 3, "")
        Lap.AddCellText(2, 3, 2, tPerson.AnyjaNeve)
        ' The null-conditional call passes Nothing through when there is no address; otherwise
        ' line breaks become spaces so the address fits one cell.
        Lap.AddCellText(3, 1, 2, tPerson.AllLakcim?.Replace(vbNewLine, " "))
        Lap.AddCellText(4, 1, 2, Base.TAJ.ToTaj11(tPerson.TAJ))

        ' Right returns the whole caption when it is shorter than 16 characters.
        Lap.AddCellText(6, 1, 2, Microsoft.VisualBasic.Right(tForm.Text, 16))
        Lap.AddCellText(6, 2, 1, "Az ápolás helye:")
        Lap.AddCellText(6, 2, 2, tPanel.GetControlValue("ELL_HELY"))
        Lap.AddCellText(6, 3, 1, "Az ápolás oka:")
        Lap.AddCellText(6, 3, 2, tPanel.GetControlValue("ELL_OK"))
        ' The format swaps the fields, so {1} is printed before {0}.
        Lap.AddCellText(7, 3, 1, tPanel.GetListViewContentFormatted("APDIAG", "{1} - {0}", vbNewLine))

        ' Each vital sign is added only when its input is not empty. With a description and a
        ' blood pressure the text reads: description, a blank line, then the "Vérnyomás:" line.
        If Not DirectCast(tPanel.GetControl("VERNYOMAS", False), nedTextInput).IsEmpty Then
            tmpstr = tmpstr & vbNewLine & "Vérnyomás: " & tPanel.GetControlValue("VERNYOMAS")
        End If
        If Not DirectCast(tPanel.GetControl("PULZUS", False), nedTextInput).IsEmpty Then
            tmpstr = tmpstr & vbNewLine & "Pulzus: " & tPanel.GetControlValue("PULZUS")
        End If
        Lap.AddCellText(7, 6, 1, tmpstr)

        ' The date printed is today's date, not a date taken from the form.
        Lap.AddCellText(7, 9, 1, NucleusApp.SzolgaltatoAdatok.Telepules & ", " & Date.Today.ToString("yyyy.MM.dd"))
        ' When Asszisztens is empty, a generic signature caption is printed instead of a name.
        If Asszisztens = "" Then
            Lap.AddCellText(8, 1, 3, "Az ápoló aláírása")
        Else
            Lap.AddCellText(8, 1, 3, Asszisztens & vbNewLine & "ápoló")
        End If
    End Sub

    ''' <summary>
    ''' Target.Name does two jobs: it names the XML attribute read from every record, and it selects
    ''' the trimming, title and chart type.
    ''' </summary>
    Private Sub ShowChart(Root As Long, tPanel As nedFormPanel, Target As Control)
        Dim RecType As String = tPanel.RecordType
        Dim RecID As Long = tPanel.RecordID
        Dim CtrlID As String = Target.Name
        Dim tSql As String
        Dim tData As DataTable
        Dim Alapstat As Boolean = False

        ' Example: a panel named "AlapstatuszHO6" has the 11-character prefix "Alapstatusz", and
        ' Mid(…, 12, 3) yields "HO6", which occurs in the list string, so the Alapstat query is
        ' used.
        If Microsoft.VisualBasic.Left(tPanel.PanelXMLName, 11) = "Alapstatusz" AndAlso "USZ,HO1,HO6,HO1,EV1,EV2,_GY".Contains(Mid(tPanel.PanelXMLName, 12, 3)) Then
            ' Alapstat records are ordered by RecordKey, and their X labels come from the
            ' ALAPSTATUS_IDO attribute.
            tSql = "SELECT XML FROM Data WHERE Root=" & Root & " AND RecordType = 'Alapstat' ORDER BY RecordKey"
            Alapstat = True
        Else
            ' Outside the Alapstatusz case, the query joins the root's VizsgalatiLap cards with
            ' their Data records of the panel's type, ordered by creation time. Single quotes are
            ' doubled before the type is embedded in the SQL.
            If RecType = "Alapstat" Then RecType = "Vizsgalat"
            tSql = "SELECT D1.XML, D1.Created FROM Kartonok K INNER JOIN Data D1 ON K.RecordID=D1.Root AND D1.RecordType='" & If(RecType, "").Replace("'", "''") & "' WHERE K.ROOT=" & Root & " AND K.Type = 'VizsgalatiLap' ORDER BY D1.Created"
        End If

        tData = NucleusApp.DBConn.RunSqlToTable(tSql)
        If tData IsNot Nothing Then
            ' The arrays are sized to the row count, so an empty result gives zero-length arrays.
            ' The second column of dY is filled only for blood pressure.
            Dim sX As String() = New String(tData.Rows.Count - 1) {}
            Dim dY As Double(,) = New Double(tData.Rows.Count - 1, 1) {}
            Dim oName As String
            Dim inXml, cTitle As String
            Dim Chart As nedChart

            For i = 0 To tData.Rows.Count - 1
                If Alapstat Then
                    sX(i) = XmlFunctions.GetXMLAttribute(tData.Rows(i).Item("XML"), "ALAPSTATUS_IDO")
                Else
                    sX(i) = Format(tData.Rows(i).Item("Created"), "yyyy.MM.dd")
                End If
                inXml = XmlFunctions.GetXMLAttribute(tData.Rows(i).Item("XML"), CtrlID)

                ' A fixed number of trailing characters is cut off per control. For example, "175
                ' cm" for MAGASSAG loses 3 characters and becomes "175".
                If Not String.IsNullOrEmpty(inXml) Then
                    Select Case Target.Name
                        Case "TSULY"
                            inXml = inXml.Substring(0, inXml.Length - 2)
                        Case "MAGASSAG", "TESTSULY", "THOSSZ"
                            inXml = inXml.Substring(0, inXml.Length - 3)
                        Case "PULZUS", "VERNYOMAS"
                            inXml = inXml.Substring(0, inXml.Length - 4)
                    End Select
                End If

                ' Blood pressure is read at fixed positions. For example, "120/080 Hgmm" trimmed
                ' by 4 gives "120/080 "; characters 4–6 give 80 in column 0 and characters 0–2
                ' give 120 in column 1. A value above 300 becomes 0; if the column 0 value is over
                ' 300, both columns are zeroed.
                If Target.Name = "VERNYOMAS" Then
                    If inXml.Length > 6 AndAlso IsNumeric(inXml.Substring(0, 3)) AndAlso IsNumeric(inXml.Substring(4, 3)) Then
                        dY(i, 0) = CDbl(inXml.Substring(4, 3))
                        If dY(i, 0) > 300 Then
                            dY(i, 0) = 0
                            dY(i, 1) = 0
                        Else
                            dY(i, 1) = CDbl(inXml.Substring(0, 3))
                            If dY(i, 1) > 300 Then dY(i, 1) = 0
                        End If
                    Else
                        dY(i, 0) = 0
                        dY(i, 1) = 0
                    End If
                Else
                    ' Empty or non-numeric values are plotted as 0, so a record with a missing
                    ' measurement still keeps its X position.
                    If IsNumeric(inXml) Then
                        dY(i, 0) = CDbl(inXml)
                    Else
                        dY(i, 0) = 0
                    End If
                End If
            Next

            ' An unlisted control name still produces a chart, with an empty title and unit.
            Select Case Target.Name
                Case "TSULY"
                    cTitle = "Testsúly változása"
                    oName = "g"
                Case "MAGASSAG"
                    cTitle = "Magasság változása"
                    oName = "cm"
                Case "TESTSULY"
                    cTitle = "Testsúly változása"
                    oName = "kg"
                Case "THOSSZ"
                    cTitle = "Testhossz változása"
                    oName = "cm"
                Case "BMI"
                    cTitle = "Testtömegindex változása"
                    oName = "BMI"
                Case "PULZUS"
                    cTitle = "Nyugalmi pulzusszám alakulása"
                    oName = " / min"
                Case "VERNYOMAS"
                    cTitle = "Nyugalmi vérnyomás alakulása"
                    oName = "Hgmm"
                Case "HASKORF"
                    cTitle = "Derékkörfogat változása"
                    oName = "cm"
                Case Else
                    cTitle = ""
                    oName = ""
            End Select

            ' Blood pressure carries two values per point and is drawn as bars; every other
            ' control is drawn as a spline.
            If Target.Name = "VERNYOMAS" Then
                Chart = New nedChart(ChartMode.Bars, cTitle, oName, sX, dY)
            Else
                Chart = New nedChart(ChartMode.Spline, cTitle, oName, sX, dY)
            End If

            ' The chart opens as a popup anchored to the control that asked for it.
            telroZo.Nucleus.NucleusApplication.ShowPopup(Chart, Target)
        End If
    End Sub

End Class
