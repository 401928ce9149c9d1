' Supports form and list-view editing in a clinical record app. It looks up typed codes (BNO
' diagnoses, institution codes, postal codes, screening codes) in database tables and fills the
' matching name fields. When the host form is a report or RTF document, it also copies the result
' into that document's field. Other helpers save prescription text as named templates in the Lists
' table, delete referral documents together with their data rows, and open calendar popups seeded
' from form values. All queries go through NucleusApp.DBConn, and text values placed inside SQL
' quotes have apostrophes doubled first.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports

Partial Public Class NucleusCO

    ''' <summary>
    ''' Offers to save Rtf as a template under the code Nev. The user is asked only when no template
    ''' with that code exists or its stored text differs from Rtf. Returns the name used for saving,
    ''' or an empty string when nothing was saved (text unchanged, user declined, or empty name
    ''' entered).
    ''' </summary>
    Private Function SaveMagisztr(ByVal Nev As String, ByVal Rtf As String) As String

        Dim vResult As String
        Dim vSQL As String
        Dim dlg As telroZo.Nucleus.Common.TextBoxDlg
        Dim vNewName As String
        Dim vRet As MsgBoxResult

        'ELLENőRIZZÜK, hogy van e már ilyen nevű magisztrális
        vSQL = String.Format("SELECT Value FROM Lists WHERE Name='Magisztrális' AND Code='{0}'", Replace(Nev, "'", "''"))
        vResult = NucleusApp.DBConn.RunScalarQry(vSQL)

        vNewName = ""
        ' VB's Or evaluates both sides, but a Nothing string compares as empty, so the inequality
        ' test does not fail when the template is missing.
        If (vResult Is Nothing) Or (vResult <> Rtf) Then
            vRet = MsgBox("Elmenti a magisztrális készítményt a sablonok közé?", MsgBoxStyle.YesNo, "Kérdés")
            If vRet = MsgBoxResult.Yes Then
                dlg = New telroZo.Nucleus.Common.TextBoxDlg
                vNewName = dlg.ShowDialog("Magisztrális készítmény neve", String.Format("Kérem adja meg a készítmény rövid nevét,{0}amivel a sablonok között megtalálható lesz:", vbCrLf), "CCCCCCCCCCCCCCCCCCCCCCCCC", Nev)
                If vNewName <> "" Then
                    ' Overwrites in place only when the user kept the original name and that row
                    ' was found. A renamed template or a brand-new one is inserted as a new row,
                    ' so the old row under Nev stays as it was.
                    If (Nev = vNewName) And (vResult IsNot Nothing) Then
                        vSQL = String.Format("UPDATE Lists SET Value='{0}' WHERE Name='Magisztrális' AND Code='{1}'", Rtf.Replace("'", "''"), Replace(Nev, "'", "''"))
                        NucleusApp.DBConn.RunSqlCmd(vSQL)
                    Else
                        vSQL = String.Format("INSERT INTO Lists (Name,ListType,Code,Value) Values ('Magisztrális','CodedItem','{0}','{1}')", Replace(vNewName, "'", "''"), Rtf.Replace("'", "''"))
                        NucleusApp.DBConn.RunSqlCmd(vSQL)
                    End If
                End If
            End If
        End If

        Return vNewName
    End Function

    ''' <summary>
    ''' F2 key handler. It shows the stored prescription BNO options, sorted by code, as a selection
    ''' popup anchored to the sender control. The chosen entry goes back through
    ''' NucleusApp.F2PopupCallback, and nothing is shown when the list is empty.
    ''' </summary>
    Private Sub Recept_BNO_F2(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim vList As List(Of String)

        vList = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ReceptBNOOpciok' ORDER BY Code")
        If vList IsNot Nothing AndAlso vList.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.Selection, vList, sender, nedPopup.SelectionAction.SelChange, AddressOf NucleusApp.F2PopupCallback)
            vList.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Loads the Diagnozis records under RecID and formats each DIAGNOZIS item as "code - name".
    ''' That is the combined form ProcessTextBoxBNO splits apart again at position 6.
    ''' </summary>
    Private Function GetAktualisDiagList(ByVal RecID As Int64) As System.Collections.Generic.List(Of String)
        Dim vList As System.Collections.Generic.List(Of String)
        Dim vXml As XMLData

        vXml = NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID)
        vList = telroZo.Nucleus.Common.XmlFunctions.GetXMLAllListItemsFormatted(vXml, "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"})

        Return vList
    End Function

    ''' <summary>
    ''' Same query and format as GetAktualisDiagList, but only the first diagnosis is returned.
    ''' </summary>
    Private Function GetAktualisFirstDiag(ByVal RecID As Int64) As String
        Dim vName As String

        Dim vXml As XMLData
        vXml = NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID)
        vName = telroZo.Nucleus.Common.XmlFunctions.GetXMLListFirstItemFormatted(vXml, "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"})

        Return vName
    End Function

    ''' <summary>
    ''' Deletes the referral in the first selected row after confirmation. Column 0 holds the
    ''' document ID.
    ''' </summary>
    Private Sub DeleteTovKuldes(ByVal NLV As nedListView)
        Dim vRes As MsgBoxResult
        Dim vDataID As Integer
        Dim vReportID As Integer
        Dim vDocID As Int64


        vRes = MsgBox("Biztos, hogy törölni akarja a beutalót?", MsgBoxStyle.YesNo, "Kérdés")
        If vRes = vbYes Then
            vDocID = NLV.SelectedItems(0).SubItems(0).Text
            ' Both linked record IDs are read before the document row is deleted, because
            ' afterwards they could no longer be looked up.
            vReportID = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ReportRecordID FROM Dokumentumok WHERE ID={0}", vDocID))
            vDataID = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT FormDataRecID FROM Dokumentumok WHERE ID={0}", vDocID))
            ' Removes the report record and the form data record in one statement. The document
            ' itself is deleted next through the data model, and finally the row is removed from
            ' the list view.
            NucleusApp.DBConn.RunSqlCmd(String.Format("DELETE FROM [Data] WHERE ID in ({0},{1})", vReportID, vDataID))
            telroZo.Nucleus.Common.DataModel.Document.Delete(vDocID)

            NLV.Items.Remove(NLV.SelectedItems(0))
        End If

    End Sub

    ''' <summary>
    ''' Handles three input shapes. Example: "J0690 - name" is split at the separator (positions
    ''' 6–8) into code and name without a query. "J069" is padded to "J0690" and looked up. Any
    ''' length checked under Verify other than 5 shows an error and clears both fields. Verify with
    ''' empty text leaves everything untouched.
    ''' </summary>
    Private Sub ProcessTextBoxBNO(ByVal Panel As nedFormPanel, ByVal Ctl As nedTextInput, ByVal Verify As Boolean)
        Dim Text As String
        Dim vNev As String = Nothing

        Text = Ctl.Text
        If Verify And Text = "" Then
            Return
        End If

        If Mid(Text, 6, 3) = " - " Then
            vNev = Mid(Text, 9)
            Text = Mid(Text, 1, 5)
            Ctl.Text = Text
            Panel.SetControlValue("BNO_NEV", vNev)
        Else
            ' Four characters get a trailing 0. The padded length of 5 then passes the length test
            ' below, so a four-character entry is always looked up.
            If Text.Length = 4 Then
                Text = Text & "0"
            End If

            If Verify Or (Len(Text) > 4) Then
                If Len(Text) = 5 Then
                    vNev = NucleusApp.DBConn.RunScalarQry("SELECT NEV FROM BNO WHERE BNO='" & Replace(Text, "'", "''") & "'")
                End If

                If vNev IsNot Nothing Then
                    ' Ctl.Text still holds the typed four characters here. The padded code is
                    ' written back in upper case and the added fifth character is selected so the
                    ' user can type over it.
                    If Ctl.Text.Length = 4 Then
                        Ctl.Text = Text.ToUpper
                        Ctl.SelectionStart = 4
                        Ctl.SelectionLength = 1
                    End If
                    Panel.SetControlValue("BNO_NEV", vNev)
                Else
                    MsgBox("A beírt BNO szám hibás!", MsgBoxStyle.Exclamation, "BNO hiba")
                    Ctl.Text = ""
                    Panel.SetControlValue("BNO_NEV", "")
                    ' Clearing Text makes the report and RTF fields below be emptied as well.
                    Text = Nothing
                End If
            End If
        End If

        ' The diagnosis is mirrored into the host document. A report element gets the name cut to
        ' 70 characters, while an RTF field gets the full name. Both are emptied whenever no name
        ' was found.
        If TypeOf Panel.FindForm Is nedReportForm Then
            If (CType(Panel.FindForm, nedReportForm).GetReportElement("DIAG") IsNot Nothing) Then
                If vNev IsNot Nothing Then
                    CType(Panel.FindForm, nedReportForm).GetReportElement("DIAG").Text = Text & " - " & Left(vNev, 70)
                Else
                    CType(Panel.FindForm, nedReportForm).GetReportElement("DIAG").Text = ""
                End If
            End If
        End If
        If TypeOf Panel.FindForm Is RTFDocument Then
            If vNev IsNot Nothing Then
                CType(Panel.FindForm, RTFDocument).SetTextField("DIAG", Text & " - " & vNev)
            Else
                CType(Panel.FindForm, RTFDocument).SetTextField("DIAG", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same flow as ProcessTextBoxBNO for the 9-character institution code KGY_KOD. The pasted
    ''' "code - name" form is split at position 10 with the name starting at 13, and there is no
    ''' padding or upper-casing.
    ''' </summary>
    Private Sub ProcessTextBoxINT(ByVal Panel As nedFormPanel, ByVal Verify As Boolean)
        Dim Text As String
        Dim vNev As String = Nothing

        Text = Panel.GetControlValue("KGY_KOD")
        If Verify And Text = "" Then
            Return
        End If

        If Mid(Text, 10, 3) = " - " Then
            vNev = Mid(Text, 13)
            Text = Mid(Text, 1, 9)
            Panel.SetControlValue("KGY_KOD", Text)
            Panel.SetControlValue("KGY_NEV", vNev)
        Else
            ' More than nine characters without a separator skips the query, so vNev stays Nothing
            ' and the code is reported as wrong.
            If Verify Or (Len(Text) > 8) Then
                If Len(Text) = 9 Then
                    ' The stored name is built from the institution and department columns, joined
                    ' by a comma and two spaces.
                    vNev = NucleusApp.DBConn.RunScalarQry("SELECT INTEZMENY + ',  ' + KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(Text, "'", "''") & "'")
                End If
                If vNev IsNot Nothing Then
                    Panel.SetControlValue("KGY_NEV", vNev)
                Else
                    MsgBox("A beírt intézmény kód hibás!", MsgBoxStyle.Exclamation, "Intézmény kód hiba")
                    Panel.SetControlValue("KGY_KOD", "")
                    Panel.SetControlValue("KGY_NEV", "")
                End If
            End If
        End If
        If TypeOf Panel.FindForm Is nedReportForm Then
            If (CType(Panel.FindForm, nedReportForm).GetReportElement("TOV_IR") IsNot Nothing) Then
                If vNev IsNot Nothing Then
                    CType(Panel.FindForm, nedReportForm).GetReportElement("TOV_IR").Text = Text & " - " & vNev
                Else
                    CType(Panel.FindForm, nedReportForm).GetReportElement("TOV_IR").Text = ""
                End If
            End If
        End If
        If TypeOf Panel.FindForm Is RTFDocument Then
            If vNev IsNot Nothing Then
                CType(Panel.FindForm, RTFDocument).SetTextField("TOV_IR", Text & " - " & vNev)
            Else
                CType(Panel.FindForm, RTFDocument).SetTextField("TOV_IR", "")
            End If
        End If

    End Sub

    ''' <summary>
    ''' While the IR_SZAM cell is edited, a four-character postal code fills HELYSEG from the first
    ''' matching row. If nothing matches, the place column keeps its old text and no message
    ''' appears.
    ''' </summary>
    Private Sub ProcessListViewCimek(ByVal NLV As nedListView)
        Dim vCtl As nedTextInput
        Dim vHely As String

        vCtl = NLV.EditBox
        If vCtl.Name = "IR_SZAM" Then
            If Len(vCtl.Text) = 4 Then
                vHely = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT TOP(1) HELYSEG FROM IRSZAMJEGYZEK WHERE IRSZAM='{0}'", Replace(vCtl.Text, "'", "''")))
                If vHely IsNot Nothing Then
                    NLV.SetColumnText("HELYSEG", vHely)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' For S_KOD, a "ABC - name" entry is split into code and name. A bare three-character code is
    ''' looked up, and an unknown code clears both columns with a warning. Any other non-empty
    ''' length is rejected, and empty input clears both columns silently.
    ''' </summary>
    Private Sub ProcessListViewSzuresek(ByVal NLV As nedListView)
        Dim vCtl As nedTextInput
        Dim vNev As String

        vCtl = NLV.EditBox
        If vCtl.Name = "S_KOD" Then
            If Mid(vCtl.Text, 4, 3) = " - " Then
                'Kód helyben van
                NLV.SetColumnText("S_NEV", Mid(vCtl.Text, 7))
                vCtl.Text = Mid(vCtl.Text, 1, 3)
            ElseIf Len(vCtl.Text) = 3 Then
                vNev = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT S_NEV FROM SZURESEK WHERE S_KOD='{0}'", Replace(vCtl.Text, "'", "''")))
                If vNev IsNot Nothing Then
                    NLV.SetColumnText("S_NEV", vNev)
                Else
                    MsgBox("A beírt szűrés kód nem létezik!", MsgBoxStyle.Exclamation, "Szűrések")
                    NLV.SetColumnText("S_KOD", "")
                    NLV.SetColumnText("S_NEV", "")
                End If
            Else
                If vCtl.Text <> "" Then
                    MsgBox("A beírt szűrés kód hibás!", MsgBoxStyle.Exclamation, "Szűrések")
                End If
                NLV.SetColumnText("S_KOD", "")
                NLV.SetColumnText("S_NEV", "")
            End If
        ElseIf (vCtl.Name = "S_NEV") And (Mid(vCtl.Text, 4, 3) = " - ") Then
            'Kód helyben van
            NLV.SetColumnText("S_KOD", Mid(vCtl.Text, 1, 3))
            vCtl.Text = Mid(vCtl.Text, 7)
        End If
    End Sub

    Private Sub UpdateAllGyogyszerList(ByVal kart As telroZo.Nucleus.Common.DataModel.Kartonok.VizsgalatiLap, ByVal RefID As Int64)
        kart.LoadAllGyogyszerLista(Nothing, RefID)
    End Sub
    Private Sub UpdateAkutGyogyszerList(ByVal kart As telroZo.Nucleus.Common.DataModel.Kartonok.VizsgalatiLap)
        kart.LoadAkutGyogyszerLista(Nothing)
    End Sub

    ''' <summary>
    ''' Opens a calendar popup starting at VISSZA_DATUM when that value parses as a date, otherwise
    ''' at today. The VISSZA_DATUM control is given as the popup's target.
    ''' </summary>
    Private Sub SelectVisszRendTime(ByVal tPanel As nedFormPanel, ByVal tCtl As Control)
        Dim vCal As telroZo.Nucleus.Common.PraxisCalendar
        Dim vDateCtl As telroZo.Nucleus.Common.CalendarCtl
        Dim vDate As Date

        vCal = New telroZo.Nucleus.Common.PraxisCalendar(Nothing)
        vDateCtl = New telroZo.Nucleus.Common.CalendarCtl(vCal, 15)

        vDate = Today
        If IsDate(tPanel.GetControlValue("VISSZA_DATUM")) Then
            vDate = tPanel.GetControlValue("VISSZA_DATUM")
        End If
        vDateCtl.SetDate(vDate)

        vDateCtl.UpdateEventsList()
        vDateCtl.TargetCtr = tPanel.GetControl("VISSZA_DATUM", False)

        NucleusApplication.ShowPopup(vDateCtl, tCtl)
    End Sub

    ''' <summary>
    ''' Runs when the communication window closes. It unsubscribes both handlers before disposing
    ''' the form and clears the AppForms reference.
    ''' </summary>
    Private Sub EMedworksCommW_Closed(ByVal sender As Object, ByVal e As System.EventArgs)

        RemoveHandler NucleusApp.AppForms.EMedworksKomm.FormClosed, AddressOf EMedworksCommW_Closed
        RemoveHandler NucleusApp.AppForms.EMedworksKomm.SearchForPatient, AddressOf NucleusApp.PatientSearch
        NucleusApp.AppForms.EMedworksKomm.Dispose()
        NucleusApp.AppForms.EMedworksKomm = Nothing

    End Sub

    ''' <summary>
    ''' For a saved record (RecID &gt; 0), the calendar is built with the record's Created date. An
    ''' unsaved form gets the plain calendar and starts from today. A valid NEXTDATE value overrides
    ''' the starting date in both cases.
    ''' </summary>
    Private Sub SelectNextTime(ByVal tPanel As nedFormPanel, ByVal tCtl As Control)
        Dim vID As Int64
        Dim vCal As PraxisCalendar
        Dim vCreat As Date
        Dim vDateCtl As CalendarCtl


        vID = CType(tPanel.FindForm, nedForms.nedForm).RecID
        vCal = New PraxisCalendar(Nothing)
        If vID > 0 Then
            vCreat = NucleusApp.DBConn.RunScalarQry("SELECT Created FROM Data WHERE ID=" & vID)
            vDateCtl = New CalendarCtl(vCreat, vCal, 15)
        Else
            vCreat = Date.Today
            vDateCtl = New CalendarCtl(vCal, 15)
        End If

        If IsDate(tPanel.GetControlValue("NEXTDATE")) Then
            vCreat = tPanel.GetControlValue("NEXTDATE")
        End If
        vDateCtl.SetDate(vCreat)

        vDateCtl.UpdateEventsList()
        vDateCtl.TargetCtr = tPanel.GetControl("NEXTDATE", False)

        NucleusApplication.ShowPopup(vDateCtl, tCtl)
    End Sub

    ''' <summary>
    ''' Adds months to the record's creation date, or to today for an unsaved form, and writes the
    ''' result with a fixed 08:00 time. DateAdd clamps to month end, so a day-31 start plus one
    ''' month lands on the shorter month's last day.
    ''' </summary>
    Private Sub SetNextVizsgTime(ByVal tPanel As nedFormPanel, ByVal months As Integer)
        Dim vID As Int64
        Dim vCreat As Date

        vID = CType(tPanel.FindForm, nedForms.nedForm).RecID
        If vID > 0 Then
            vCreat = NucleusApp.DBConn.RunScalarQry("SELECT Created FROM Data WHERE ID=" & vID)
            vCreat = DateAdd(DateInterval.Month, months, vCreat)
        Else
            vCreat = DateAdd(DateInterval.Month, months, Today)
        End If

        tPanel.SetControlValue("NEXTDATE", vCreat.ToString("yyyy.MM.dd") & " 08:00")
    End Sub

    Private Function CreateMakroList(ByVal Type As String) As System.Collections.Generic.List(Of String)
        Dim vList As System.Collections.Generic.List(Of String)

        ' Type is embedded unquoted and used as a bitmask against Version. Example: Type "2"
        ' matches Version 3 (3 & 2 = 2) but not Version 4 (4 & 2 = 0).
        vList = NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='Makro' AND Version & " & Type & " = " & Type & " ORDER BY RecordKey")
        Return vList
    End Function

    ''' <summary>
    ''' Looks up the EUCard record under the panel's root record, with ID 0 when the root is unsaved
    ''' or has none. The dialog is shown modally and disposed once it closes.
    ''' </summary>
    Private Sub ShowEUCard(ByVal tPanel As nedFormPanel, ByVal tButton As Control)
        Dim vdialog As EUCard
        Dim vRoot As Int64
        Dim vID As Int64

        vRoot = tPanel.RecordRoot
        vID = 0
        If vRoot > 0 Then
            vID = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT ID FROM Data WHERE Root={0} AND RecordType='EUCard'", vRoot))
        End If

        If vID > 0 Then
            vdialog = New EUCard(tButton, vRoot, vID)
        Else
            vdialog = New EUCard(tButton, vRoot, 0)
        End If

        vdialog.ShowDialog()
        vdialog.Dispose()

    End Sub


End Class
