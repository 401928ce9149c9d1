' Handles these patient-record tasks in the NucleusGP form: allergy dialogs, new prescriptions and
' their saving, BNO code entry, lists of care diagnoses, deleting care entries, and adding
' sick-leave urgency text to documents. Allergy dialogs change the Torzskarton object behind the
' form in memory and only refresh its tables. Prescriptions run from UjGyszer, which opens an
' nedReceptForm and attaches SaveRecept, BNO_F1 and Recept_BNO_F2 for as long as the dialog is
' open. SaveRecept writes the record and then updates the drug tables, the calendar and any open
' forms that show drug lists. The other routines read the Data, Kartonok, Lists and BNO tables
' directly through NucleusApp.DBConn.
Imports System.Globalization
Imports DevComponents.DotNetBar
Imports telroZo.Common.Models
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports ItemEventArgs = DevComponents.DotNetBar.ItemEventArgs
Imports NucleusApplication = telroZo.Nucleus.NucleusApplication
#Disable Warning IDE1006 ' Naming Conventions
#Disable Warning IDE0044 ' Add readonly modifier
Partial Public Class NucleusGP


#Region " Allergiak "

    ''' <summary>
    ''' Opens the "UjAllerg" panel in mode 0 and adds a new AllergRec only when the user confirms.
    ''' csop "G" puts the record in GyAllergiak, and any other value puts it in Allergiak. The form
    ''' that hosts TBV must be an nedForm whose Content is a Torzskarton, or the cast fails.
    ''' </summary>
    Private Sub UjAllerg(ByVal TBV As nedTableView, ByVal csop As String)
        Dim Dialog As PanelDialog
        Dialog = New PanelDialog("Új allergia bejegyzés", "UjAllerg", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        Dim p As nedFormPanel = Dialog.GetDialogPanel()
        ' Only group "A" sets the CSOP control. For other groups the control keeps the panel's own
        ' value.
        If csop = "A" Then
            p.SetControlValue("CSOP", "Általános")
        End If


        ' Nothing is created on cancel. The dialog is disposed on both paths.
        If Dialog.ShowDialog() = DialogResult.OK Then
            Dim KRec As Torzskarton = CType(TBV.FindForm(), nedForm).Content
            Dim ARec As New AllergRec(csop, p.GetControlValue("ALLERG"), p.GetControlValue("ALLREAKC"), "", p.GetControlValue("MEGJEGYZ"))

            If csop = "G" Then
                ' The record takes its temporary ID from the target table before it is added.
                ' RefreshTable then redraws the table with the new row.
                ARec.SetTempID(KRec.GyAllergiak.Table.TempID)
                KRec.GyAllergiak.Records.Add(ARec)
                KRec.GyAllergiak.Table.RefreshTable()
            Else
                ARec.SetTempID(KRec.Allergiak.Table.TempID)
                KRec.Allergiak.Records.Add(ARec)
                KRec.Allergiak.Table.RefreshTable()
            End If
        End If
        Dialog.Dispose()

    End Sub

    ''' <summary>
    ''' Reuses the "UjAllerg" layout in mode 1 to edit the selected row. Nothing happens when
    ''' SelectedID is 0 or less.
    ''' </summary>
    Private Sub EditAllerg(ByVal TBV As nedTableView, ByVal csop As String)
        If TBV.SelectedID > 0 Then
            Dim Dialog As PanelDialog
            Dialog = New PanelDialog("Allergia", "UjAllerg", 1, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
            Dim p As nedFormPanel = Dialog.GetDialogPanel()


            ' The selected record is changed in place, so it is not added again. The table must
            ' hold AllergRec objects for this assignment to work.
            Dim ARec As AllergRec = TBV.SelectedRecord
            If csop = "A" Then
                p.SetControlValue("CSOP", "Általános")
            End If
            p.SetControlValue("ALLERG", ARec.Allergen)
            p.SetControlValue("ALLREAKC", ARec.Reakcio)
            p.SetControlValue("MEGJEGYZ", ARec.Megjegyzes)

            If Dialog.ShowDialog() = DialogResult.OK Then
                Dim KRec As Torzskarton = CType(TBV.FindForm(), nedForm).Content
                ' Each field is replaced with a new FieldView that wraps the value from the
                ' dialog.
                ARec.Allergen = New FieldView(p.GetControlValue("ALLERG"))
                ARec.Reakcio = New FieldView(p.GetControlValue("ALLREAKC"))
                ARec.Megjegyzes = New FieldView(p.GetControlValue("MEGJEGYZ"))

                ' csop must match the table the record came from, or the wrong table is redrawn.
                If csop = "G" Then
                    KRec.GyAllergiak.Table.RefreshTable()
                Else
                    KRec.Allergiak.Table.RefreshTable()
                End If
            End If
            Dialog.Dispose()
        End If
    End Sub

#End Region


#Region " Gyógyszerelés "

    ''' <summary>
    ''' Starts a new prescription for the examination sheet that contains tPanel. The Recept gets
    ''' today's date in yyyyMMdd form, the log number and PuphaDBDate, and its header comes from the
    ''' patient's personal data. The event handlers are attached only while the dialog is open, so
    ''' saving goes through SaveRecept.
    ''' </summary>
    Private Sub UjGyszer(ByVal tPanel As nedFormPanel, ByVal RCPType As String)
        Dim VForm As nedForm = tPanel.FindForm()
        Dim Naplosz As String = VForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
        ' A log number that starts with an underscore means the sheet has not been saved yet. In
        ' that case only a warning is shown.
        If Mid(Naplosz, 1, 1) <> "_" Then
            Dim vizsg As VizsgalatiLap = VForm.Content
            Dim Pers As Person = vizsg.PersonalData

            Dim Recept As New nedRecept(0, VForm.ExtraID, VForm.RecID, Nothing, Nothing,
                                           Today.ToString("yyyyMMdd"), Naplosz, NucleusApp.PuphaDBDate)
            Recept.RCPT_TYPE = RCPType
            Recept.SetHeader(Pers, "1")

            Dim Dialog As nedReceptForm
            Dialog = New nedReceptForm("Új gyógyszer felírása", NucleusApp.GUI.DPIScale, True, Recept, tPanel.FindForm, True)

            ' Only type "T" gets the sheet's first diagnosis as BNO. This is set before
            ' PopulateData so the dialog shows it.
            If RCPType = "T" Then
                Recept.BNO = VizsgalatiLap.Get1stDiag(VForm, "0")
            End If
            Dialog.PopulateData()

            AddHandler Dialog.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
            AddHandler Dialog.BNO_F1Pressed, AddressOf BNO_F1
            AddHandler Dialog.BNO_F2Pressed, AddressOf Recept_BNO_F2
            AddHandler Dialog.Save, AddressOf SaveRecept
            Dialog.ShowRecept()
            ' Once the dialog returns, the drug search form loses its "to prescription" button and
            ' its target box, so it does not point at a disposed dialog.
            If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
                CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).B_Receptre.Visible = False
                CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).TargetTB = Nothing
            End If

            ' The handlers are detached before Dispose so the dialog keeps no references to these
            ' methods.
            RemoveHandler Dialog.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
            RemoveHandler Dialog.BNO_F1Pressed, AddressOf BNO_F1
            RemoveHandler Dialog.BNO_F2Pressed, AddressOf Recept_BNO_F2
            RemoveHandler Dialog.Save, AddressOf SaveRecept

            Dialog.Dispose()
        Else
            NucleusApplication.ShowWarrning("Új recept", "Az új recept felírása előtt a vizsgálati lapot el kell menteni!", VForm)
        End If
    End Sub

    ''' <summary>
    ''' Save handler of nedReceptForm; the sender's parent form is the dialog itself. The order is:
    ''' optionally store a magistral template, insert or update the record, save the EXML, keep the
    ''' reminder event in step, and then reload the drug lists in the calling form and in the
    ''' patient's open card form.
    ''' </summary>
    Private Sub SaveRecept(sender As Object, e As EventArgs)
        Dim Dialog As nedReceptForm = CType(CType(sender, Control).FindForm(), nedReceptForm)

        ' Only magistral items without GYSECDE are offered as templates. A new name is stored
        ' before the XML is built, so the saved record carries that name.
        If Dialog.Recept.TTT = nedRecept.MagisztralisTTT AndAlso Dialog.Recept.GYSECDE Is Nothing Then
            Dim NName As String = SaveMagisztr(Dialog.Recept.MAGISZT_NEV, Dialog.Recept.MAGISTR)
            If NName.Length > 0 Then Dialog.Recept.MAGISZT_NEV = NName
        End If

        ' A positive RecordID means the record is already stored, so it is updated. When the
        ' rebuilt XML equals DataXML, nothing is written and no message appears.
        If Dialog.Recept.RecordID > 0 Then
            Dim newXML As String = Dialog.Recept.CreateXML
            If Dialog.Recept.DataXML <> newXML Then
                ' TorolGyogyszFelir runs for this record before the update. The drug tables are
                ' rebuilt only if the update reports at least one affected row.
                Dim FField As DateTime = Gyogyszereles.TorolGyogyszFelir(Dialog.Recept.RecordID, Dialog.Recept.RecordRoot, Dialog.Recept.RecordParent)

                If NucleusApp.DBConn.RunSqlUpdtRecord(Dialog.Recept.RecordID, "Recept", 1,
                                                             Dialog.Recept.CreateKey, Dialog.Recept.RecordRoot,
                                                             Dialog.Recept.RecordParent, newXML) > 0 Then
                    ' Type "A" only updates the day count on the record's Receptek rows that have
                    ' Status 0. The other types register the item again through UjGyogyszFelir,
                    ' with the supply date from GetEllatottsag.
                    If Dialog.Recept.RCPT_TYPE = "A" Then
                        NucleusApp.DBConn.RunSqlCmd($"UPDATE Receptek SET Nap={Dialog.Recept.ELLATOTT_NAPOK} WHERE RecordID={Dialog.Recept.RecordID} AND Status=0")
                    Else
                        FField = Gyogyszereles.GetEllatottsag(Dialog.Recept.RecordRoot, Dialog.Recept.TTT)
                        Gyogyszereles.UjGyogyszFelir(True, Dialog.Recept.RecordID, Dialog.Recept.RecordRoot,
                                                Dialog.Recept.RecordParent, "T",
                                                Dialog.Recept.TTT, FField, Dialog.Recept.ELLATOTT_NAPOK, Dialog.Recept.AR50K)
                    End If
                    MsgBox("A recept megváltozott tartalma elmentésre került.", MsgBoxStyle.Information, "Gyógyszer felírás")
                End If
            End If
        Else
            ' DataXML is set before the insert so that a later save in the same dialog compares
            ' against what was stored.
            Dialog.Recept.DataXML = Dialog.Recept.CreateXML
            Dim RecID As Integer = NucleusApp.DBConn.RunSqlAddRecord("Recept", 1,
                                                                       Dialog.Recept.CreateKey,
                                                                       Dialog.Recept.RecordRoot,
                                                                       Dialog.Recept.RecordParent,
                                                                       Dialog.Recept.DataXML)
            ' The ID is stored even when the insert fails. A value of 0 or less sends the next
            ' save down the insert path again.
            Dialog.Recept.RecordID = RecID
            If RecID > 0 Then
                Dim FField As DateTime
                If Dialog.Recept.RCPT_TYPE = "A" Then
                    Gyogyszereles.UjAllGyogyszer(RecID, Dialog.Recept.RecordRoot,
                                                Dialog.Recept.RecordParent, Dialog.Recept.ELLATOTT_NAPOK, Nothing)
                Else
                    FField = Gyogyszereles.GetEllatottsag(Dialog.Recept.RecordRoot, Dialog.Recept.TTT)
                    Gyogyszereles.UjGyogyszFelir(True, RecID, Dialog.Recept.RecordRoot,
                                                Dialog.Recept.RecordParent, "T",
                                                Dialog.Recept.TTT, FField, Dialog.Recept.ELLATOTT_NAPOK, Dialog.Recept.AR50K)
                End If
                ' After an insert, confirmation appears only with AskOnSave. After a changed
                ' update, it always appears.
                If NucleusApp.AppConfig.AskOnSave Then MsgBox("A recept tartalma elmentésre került.", MsgBoxStyle.Information, "Gyógyszer felírás")
            End If
        End If

        ' Runs after the insert or update so that a new record's ID is already set.
        If Dialog.Recept.EXML IsNot Nothing Then
            Dialog.Recept.SaveEXml(Dialog.Recept.RecordID)
        End If

        ' A JAVERV in yyyyMMdd form creates or updates a calendar event with source "G" keyed by
        ' RecordID. Its subject is the patient's SzemAdatok RecordKey plus the drug name. An empty
        ' JAVERV deletes that event. A non-empty value that does not parse leaves the calendar as
        ' it is.
        If Dialog.Recept.JAVERV <> "" Then
            Dim tDate As DateTime
            If DateTime.TryParseExact(Dialog.Recept.JAVERV, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, tDate) Then
                Dim Subj As String = DirectCast(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root=" & Dialog.Recept.RecordRoot),
                                          String) & ", gyógysz. javaslat lejár: " & Dialog.Recept.GYOGYSZER_NEV
                PraxisCalendar.AddOrUpdateCalendarEvent(tDate, Subj, "G", Dialog.Recept.RecordID, Dialog.Recept.RecordRoot, 0, True, True)
            End If
        Else
            PraxisCalendar.DelCalendarEventBySrc("G", Dialog.Recept.RecordID)
        End If

        ' Refreshes the GYOGYSZERELES panel of the calling form. Type "A" reloads the standing
        ' drug list and the others reload the acute list. A RecordParent of 0 is passed on as
        ' 999999999.
        If Dialog.Caller IsNot Nothing Then
            Dim LPanel As nedFormPanel = Dialog.Caller.FindPanel("GYOGYSZERELES")
            If LPanel IsNot Nothing Then
                Dim tForm As nedForm = LPanel.FindForm
                If Dialog.Recept.RCPT_TYPE = "A" Then
                    If Dialog.Recept.RecordParent = 0 Then
                        UpdateAllGyogyszerList(tForm.Content, 999999999)
                    Else
                        UpdateAllGyogyszerList(tForm.Content, Dialog.Recept.RecordParent)
                    End If
                Else
                    UpdateAkutGyogyszerList(tForm.Content)
                End If
            End If
        End If

        ' The patient's card form is found through the card ID that belongs to RecordRoot. Its
        ' list is reloaded only for type "A" and only when that form has an ALL.GYOGYSZEREK panel.
        Dim tfrm As nedForm = NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, GetTorzsKartonIDbyRoot(Dialog.Recept.RecordRoot))
        If tfrm IsNot Nothing Then
            Dim targetP As nedFormPanel = tfrm.FindPanel("ALL.GYOGYSZEREK")
            If targetP IsNot Nothing Then
                If Dialog.Recept.RCPT_TYPE = "A" Then
                    CType(tfrm.Content, Torzskarton).LoadAllGyogyszerLista(Nothing)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the template name the user entered, or "" when nothing was saved. The user is asked
    ''' only when no Lists row exists under Nev or when the stored text differs from Rtf. Keeping
    ''' the same name for an existing row updates it, and any other name inserts a new row.
    ''' Apostrophes are doubled in every value placed in the SQL.
    ''' </summary>
    Private Function SaveMagisztr(Nev As String, Rtf As String) As String
        SaveMagisztr = ""
        Dim SRTF As String = NucleusApp.DBConn.RunScalarQry("SELECT Value FROM Lists WHERE Name='Magisztrális' AND Code = '" & Replace(Nev, "'", "''") & "'")
        If SRTF Is Nothing Or SRTF <> Rtf Then
            If MsgBox("Elmenti a magisztrális készítményt a sablonok közé?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                SaveMagisztr = New TextBoxDlg().ShowDialog("Magisztrális készítmény neve",
                                                      "Kérem adja meg a készítmény rövid nevét," & vbCrLf _
                                                      & "amivel a sablonok között megtalálható lesz:",
                                                      "CCCCCCCCCCCCCCCCCCCCCCCCC", Nev)
                If SaveMagisztr <> "" Then
                    If Nev = SaveMagisztr And SRTF IsNot Nothing Then
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Lists SET Value = '" & Rtf.Replace("'", "''") &
                                                    "' WHERE Name='Magisztrális' AND Code = '" & Replace(Nev, "'", "''") & "'")
                    Else
                        NucleusApp.DBConn.RunSqlCmd("INSERT INTO Lists (Name, ListType, Code, Value) Values ('Magisztrális','CodedItem','" &
                                                    Replace(SaveMagisztr, "'", "''") & "','" & Rtf.Replace("'", "''") & "')")
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' F1 in the BNO box opens the BNO search popup attached to that box, with "BNO_Nev" passed as
    ''' its field name.
    ''' </summary>
    Private Sub BNO_F1(sender As Object, e As KeyEventArgs)
        NucleusApplication.ShowPopup(New BNOKeresoCtl(CType(sender, Control)), CType(sender, Control), "BNO_Nev")
    End Sub

    ''' <summary>
    ''' F2 lists the codes stored under ReceptBNOOpciok in code order. A selection is written into
    ''' the box through F2PopupCallback. No popup appears when the list is empty or missing.
    ''' </summary>
    Private Sub Recept_BNO_F2(sender As Object, e As KeyEventArgs)
        Dim lst As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ReceptBNOOpciok' ORDER BY Code")
        If lst IsNot Nothing AndAlso lst.Count > 0 Then
            NucleusApplication.ShowPopup(nedPopup.ListMode.SimpleList, lst, CType(sender, Control), nedPopup.SelectionAction.SetTextField, AddressOf NucleusApp.F2PopupCallback)
            lst.Clear()
        End If
    End Sub

#End Region
    ''' <summary>
    ''' Collects two kinds of care records, ordered by Created: those stored directly under the
    ''' patient root, with an empty RecordKey, and those under BetegNaplo records linked to the root
    ''' in Kartonok. Each "Gondozások" item becomes a row with an empty Flag, the name, the BNO and
    ''' the fixed reason "3 - Gondozás".
    ''' </summary>
    Private Function GetGondozDiagList2(Root As Long) As DataTable
        GetGondozDiagList2 = New DataTable
        Dim Sql As String = "SELECT ID, '' RecordKey, XML, Created FROM Data" _
                            & " WHERE RecordType='Gondozasok' AND ROOT = " & Root _
                            & " UNION" _
                            & " SELECT D2.ID, D1.RecordKey, D2.XML, D1.Created" _
                            & " FROM Data D1, Data D2 WHERE D1.ID = D2.Root AND D1.RecordType='BetegNaplo' AND D2.RecordType='Gondozasok'" _
                            & " AND D1.ID IN (SELECT RecordID FROM Kartonok WHERE ROOT = " & Root & ")"
        Sql &= " ORDER BY Created"
        Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable(Sql)
        If DT IsNot Nothing Then
            ' Columns are added only when the query returned a table. Otherwise the caller gets an
            ' empty table with no columns.
            GetGondozDiagList2.Columns.Add("Flag", GetType(String))
            GetGondozDiagList2.Columns.Add("Diagnózis", GetType(String))
            GetGondozDiagList2.Columns.Add("BNO", GetType(String))
            GetGondozDiagList2.Columns.Add("Az ellátás oka", GetType(String))
            For Each CRow As DataRow In DT.Rows
                Dim tmpTbl As DataTable = GetXMLAllListItems(CRow.Item("XML"), "Gondozások")
                If tmpTbl IsNot Nothing Then
                    For Each GRow As DataRow In tmpTbl.Rows
                        Dim nev As String = GRow("BNO_NEV").ToString
                        Dim bno As String = GRow("BNO").ToString
                        Dim cok As String = "3 - Gondozás"
                        GetGondozDiagList2.Rows.Add("", nev, bno, cok)
                    Next
                    tmpTbl.Clear()
                    tmpTbl.Dispose()
                End If
            Next
            DT.Clear()
            DT.Dispose()
        End If
    End Function
    ''' <summary>
    ''' Formats the first DIAGNOZIS item of the Diagnozis record under RecID as "BNO - name".
    ''' </summary>
    Private Function GetAktualisFirstDiag(RecID As Long) As String
        Dim DataXML As String = NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID)
        GetAktualisFirstDiag = GetXMLListFirstItemFormatted(DataXML, "DIAGNOZIS", "{0} - {1}", New String() {"BNO", "BNO_NEV"})
    End Function
    ''' <summary>
    ''' Same lookup as GetAktualisFirstDiag, but returns only the BNO code.
    ''' </summary>
    Private Function GetAktualisFirstBNO(RecID As Long) As String
        Dim DataXML As String = NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & RecID)
        GetAktualisFirstBNO = GetXMLListFirstItemFormatted(DataXML, "DIAGNOZIS", "{0}", New String() {"BNO"})
    End Function
    ''' <summary>
    ''' Deletes one care item from the Data record named in the first column of the selected list
    ''' row. Records with a Parent above 0 are refused here.
    ''' </summary>
    Private Sub DeleteGondozas(ByVal NLV As nedListView)
        ' CLng requires that column to hold a number, and the value is then used again as text in
        ' the SQL.
        Dim sKey As String = CLng(CType(NLV, ListView).SelectedItems.Item(0).SubItems(0).Text)
        Dim par As Long = DirectCast(NucleusApp.DBConn.RunScalarQry("SELECT Parent FROM Data WHERE ID=" & sKey), Long)
        If par > 0 Then
            MsgBox("Ezt a bejegyzést innét nem törölheti!", vbExclamation, "Gondozás törlése")
            Exit Sub
        End If
        If MsgBox("Biztos, hogy törli ezt a gondozás bejegyzést?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            Dim res As Object() = NucleusApp.DBConn.RunSqlToRow("SELECT * FROM Data WHERE ID=" & sKey)
            ' Index 6 of the row is read as XML, and indices 0 to 5 are written back unchanged.
            ' This depends on the column order of Data.
            Dim tmpTbl As DataTable = GetXMLAllListItems(res(6), "Gondozások")
            If tmpTbl IsNot Nothing Then
                For i As Integer = 0 To tmpTbl.Rows.Count - 1
                    ' An item matches when GOND_KEZD equals the second column and BNO equals the
                    ' first five characters of the sixth column. Only the first match is removed,
                    ' from both the table and the list.
                    If DirectCast(tmpTbl.Rows(i).Item("GOND_KEZD"), String) = CType(NLV, ListView).SelectedItems.Item(0).SubItems(1).Text And DirectCast(tmpTbl.Rows(i).Item("BNO"), String) = Left(CType(NLV, ListView).SelectedItems.Item(0).SubItems(5).Text, 5) Then
                        tmpTbl.Rows.RemoveAt(i)
                        CType(NLV, ListView).Items.Remove(CType(NLV, ListView).SelectedItems.Item(0))
                        Exit For
                    End If
                Next
                ' When the last item is removed, the whole Data record is deleted. Otherwise the
                ' remaining items are written back as XML.
                If tmpTbl.Rows.Count = 0 Then
                    Data.Delete(CLng(sKey))
                Else
                    Dim xml As String = CreateXMLListFromDataTable(tmpTbl, "Gondozások")
                    NucleusApp.DBConn.RunSqlUpdtRecord(CLng(res(0)), res(1), CInt(res(2)), res(3), CLng(res(4)), CLng(res(5)), xml)
                End If
                tmpTbl.Clear()
                tmpTbl.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the BNO typed into Ctl and fills BNO_NEV and the document's DIAG field. Empty text
    ''' with Verify set does nothing. Text such as "ABCD0 - name" is split into code and name
    ''' without a database lookup.
    ''' </summary>
    Private Sub ProcessTextBoxBNO(ByVal Panel As nedFormPanel, ByVal Ctl As nedTextInput, ByVal Verify As Boolean)
        Dim bno As String = Ctl.Text
        Dim bnonev As String = Nothing
        If Not (Verify And bno = "") Then
            ' a lehetséges szabad szöveges bevitel ellen, hogy ha a "da2 - Valami valami" formában kézzel beleírják, akkor is beirja a 'valami valami' rész a leírásba.
            If Mid(bno, 6, 3) = " - " Then
                Ctl.Text = Mid(bno, 1, 5)
                bnonev = Mid(bno, 9)
                bno = Mid(bno, 1, 5)
                Panel.SetControlValue("BNO_NEV", bnonev)
            Else
                ' A 4-character code gets a trailing "0", so "ABCD" becomes "ABCD0" and is looked
                ' up. Without Verify, shorter codes are not checked, bnonev stays Nothing and DIAG
                ' is cleared. With Verify, any length other than 5 skips the lookup and shows the
                ' error.
                If bno.Length = 4 Then bno = bno & "0"
                If Verify Or Len(bno) > 4 Then
                    If Len(bno) = 5 Then
                        bnonev = NucleusApp.DBConn.RunScalarQry("SELECT NEV FROM BNO WHERE BNO='" & Replace(bno, "'", "''") & "'")
                    End If
                    If bnonev IsNot Nothing Then
                        ' When the padding was added, the code is written back in upper case and
                        ' the added fifth character is selected so the user can type over it.
                        If Ctl.Text.Length = 4 Then
                            Ctl.Text = bno.ToUpper
                            Ctl.SelectionStart = 4
                            Ctl.SelectionLength = 1
                        End If
                        Panel.SetControlValue("BNO_NEV", bnonev)
                    Else
                        MsgBox("A beírt BNO szám hibás!", MsgBoxStyle.Exclamation, "BNO hiba")
                        Ctl.Text = ""
                        Panel.SetControlValue("BNO_NEV", "")
                        bno = Nothing
                    End If
                End If
            End If
            ' Report forms get the name cut to 70 characters. RTF documents, below, get the full
            ' name.
            If TypeOf Panel.FindForm Is nedReportForm Then
                If CType(Panel.FindForm, nedReportForm).GetReportElement("DIAG") IsNot Nothing Then
                    If bnonev IsNot Nothing Then
                        CType(Panel.FindForm, nedReportForm).GetReportElement("DIAG").Text = bno & " - " & Left(bnonev, 70)
                    Else
                        CType(Panel.FindForm, nedReportForm).GetReportElement("DIAG").Text = ""
                    End If
                End If
            End If
            If TypeOf Panel.FindForm Is RTFDocument Then
                If bnonev IsNot Nothing Then
                    CType(Panel.FindForm, RTFDocument).SetTextField("DIAG", bno & " - " & bnonev)
                Else
                    CType(Panel.FindForm, RTFDocument).SetTextField("DIAG", "")
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Finds the patient's running sick leave, a TáppénzesLap entry in Kartonok whose status bit 2
    ''' is clear. It then inserts an urgency paragraph with the day count and log number at the
    ''' start of the report's "Szöveg" box. It stops with a message when there is no sick leave or
    ''' no such box.
    ''' </summary>
    Private Sub AddSurgOkToDoc(Report As nedReportForm)
        Dim tpXML As String = NucleusApp.DBConn.RunScalarQry("SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.Root=" & Report.RootID & " AND K.RecordID=D.ID AND K.Type='TáppénzesLap' AND (K.Status & 2)=0")
        If String.IsNullOrEmpty(tpXML) Then
            MsgBox("A betegnek nincs futó táppénze!", MsgBoxStyle.Exclamation, "Sürgősségi továbbküldés")
            Exit Sub
        End If
        If Report.GetReportElement("Szöveg") Is Nothing Then
            MsgBox("Ezen a dokumentumon nincs megfelelő hely a sürgősség jelzésére!", MsgBoxStyle.Exclamation, "Sürgősségi továbbküldés")
            Exit Sub
        End If
        Dim naplo As String = GetXMLAttribute(tpXML, "TPNAPLOSORSZAM")
        Dim d1 As String = GetXMLAttribute(tpXML, "TP_DATUM")
        ' The day count includes the start day, so a leave that started three days ago gives 4.
        ' Convert.ToDateTime parses TP_DATUM with the current culture.
        Dim nap As Integer = DateDiff(DateInterval.Day, Convert.ToDateTime(d1), Today) + 1
        Dim RE As RichTextBox = Report.GetReportElement("Szöveg")
        Dim Doc As New RtfWriter.RtfDocument(RtfWriter.PaperSize.A4, RtfWriter.PaperOrientation.Portrait, RtfWriter.Lcid.Hungarian, "Arial", 9)
        Doc.addParagraph.AddText("A biztosított keresőképtelenségével összefüggő betegsége miatt soron kívüli ellátásra jogosult. A keresőképtelenség ugyanazon betegségből adódóan és folyamatosan " & nap.ToString & " napja áll fenn. Táppénzes naplószám: " & naplo & "." & vbCrLf)
        ' An empty selection at position 0 makes SelectedRtf insert the paragraph in front of the
        ' existing text instead of replacing it.
        RE.SelectionStart = 0
        RE.SelectionLength = 0
        RE.SelectedRtf = Doc.render()
    End Sub
    ''' <summary>
    ''' RTFDocument version of the same text, without the trailing line break, written to the
    ''' SURGTXT field. It does not check that the field exists first.
    ''' </summary>
    Private Sub AddSurgOkToDoc(doc As RTFDocument)
        Dim tpXML As String = NucleusApp.DBConn.RunScalarQry("SELECT D.XML FROM Kartonok K INNER JOIN Data D ON K.Root=" & doc.RootID & " AND K.RecordID=D.ID AND K.Type='TáppénzesLap' AND (K.Status & 2)=0")
        If String.IsNullOrEmpty(tpXML) Then
            MsgBox("A betegnek nincs futó táppénze!", MsgBoxStyle.Exclamation, "Sürgősségi továbbküldés")
            Exit Sub
        End If
        Dim naplo As String = GetXMLAttribute(tpXML, "TPNAPLOSORSZAM")
        Dim d1 As String = GetXMLAttribute(tpXML, "TP_DATUM")
        Dim nap As Integer = DateDiff(DateInterval.Day, Convert.ToDateTime(d1), Today) + 1
        doc.SetTextField("SURGTXT", "A biztosított keresőképtelenségével összefüggő betegsége miatt soron kívüli ellátásra jogosult. A keresőképtelenség ugyanazon betegségből adódóan és folyamatosan " & nap.ToString & " napja áll fenn. Táppénzes naplószám: " & naplo & ".")
    End Sub

End Class
