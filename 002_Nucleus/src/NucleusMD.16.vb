' Handles several examination-sheet actions: it adds vaccination rows, opens and saves
' prescriptions, stores magistral templates, checks typed codes against lookup tables and saves
' RTF documents. UjGyszer opens the prescription dialog and attaches SaveRecept to its Save event,
' so saving happens while that dialog is open. SaveRecept writes the Recept record, adjusts the
' related prescription rows and calendar entry, and then reloads the drug lists on the calling
' form and on the main card form. The three ProcessTextBox methods share one rule: text shaped as
' "CODE - Name" is split into the code and its name, and otherwise a five-character code is looked
' up in its table.
Imports telroZo
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedForms.nedPopup
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedReports.RptCtl
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports telroZo.Nucleus.nedRecept.Gyogyszereles
Imports telroZo.Nucleus.Common.nedGYIR
Imports System.Security.Cryptography.X509Certificates

Partial Public Class NucleusMD

#Region "Vizsgálati Lap"
#Region "Oltások"

    ''' <summary>
    ''' All vaccinations of a card are kept as one XML list in a single Data record (RecordType
    ''' 'Oltasok', Parent 0, Root = form ExtraID). Each new entry reads that list, appends one row
    ''' and writes the whole list back.
    ''' </summary>
    Private Sub UjOltas(ByVal tPanel As nedFormPanel)
        Dim Dlg As New PanelDialog("Új oltás bejegyzés", "UjOltas", 0, AddressOf CallBack, True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)

        If Dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Dim tForm As nedForm = tPanel.FindForm
            Dim CRoot As Long = NucleusApp.DBConn.RunScalarQry("SELECT ID FROM Data WHERE Root=" & tForm.ExtraID & " AND RecordType='Oltasok' AND Parent=0")
            Dim dt As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & CRoot)
            Dim NewXML As String
            Dim Add As Boolean = False
            Dim OltasTbl As New DataTable

            ' With no existing record, an empty table with four columns is built and Add switches
            ' the write below from update to insert. The column order here must match the
            ' positional values passed to Rows.Add.
            If dt Is Nothing Then
                dt = New DataTable
                OltasTbl.Columns.Add("DATUM", GetType(System.String))
                OltasTbl.Columns.Add("Oltóanyag", GetType(System.String))
                OltasTbl.Columns.Add("OLT_A_SZ", GetType(System.String))
                OltasTbl.Columns.Add("Megjegyzés", GetType(System.String))
                Add = True
            Else
                ' The list is read from the XML column, or from LargeXML when XML is empty.
                If dt.Rows(0).Item("XML") = "" Then
                    NewXML = CStr(dt.Rows(0).Item("LargeXML"))
                Else
                    NewXML = CStr(dt.Rows(0).Item("XML"))
                End If
                OltasTbl = XmlFunctions.GetXMLAllListItems(NewXML, "OLTASOK")
            End If

            Dim Pnl As nedFormPanel = Dlg.GetDialogPanel
            ' Values go in by position, so the dialog's MEGJEGYZ control fills the "Megjegyzés"
            ' column.
            OltasTbl.Rows.Add(Pnl.GetControlValue("DATUM"), Pnl.GetControlValue("Oltóanyag"), Pnl.GetControlValue("OLT_A_SZ"), Pnl.GetControlValue("MEGJEGYZ"))

            NewXML = XmlFunctions.CreateXMLListFromDataTable(OltasTbl, "OLTASOK")

            If Add Then
                ' Inserted with Parent 0 and Root = ExtraID, the same keys the lookup above uses,
                ' so the next entry finds and updates this record.
                NucleusApp.DBConn.RunSqlAddRecord("Oltasok", 1, "Oltások", tForm.ExtraID, 0, NewXML)
            Else
                ' Every stored field but the XML is passed back unchanged, so only the list
                ' content is replaced.
                NucleusApp.DBConn.RunSqlUpdtRecord(CLng(dt.Rows(0).Item("ID")), CStr(dt.Rows(0).Item("RecordType")),
                                             CInt(dt.Rows(0).Item("Version")), CStr(dt.Rows(0).Item("RecordKey")),
                                             CLng(dt.Rows(0).Item("Root")), CLng(dt.Rows(0).Item("Parent")), NewXML)
            End If

            ' Rebuilds the on-screen list from the database, newest date first.
            tPanel.PopulateListview("_OLTASOK", NucleusApplication.CreateOltasokList(tForm.ExtraID), "[Dátum] Desc")

            OltasTbl.Clear()
            OltasTbl.Dispose()
            dt.Clear()
            dt.Dispose()
        End If
        ' Runs whether the dialog was confirmed or cancelled.
        Dlg.Dispose()
    End Sub

#End Region
#Region "Gyógyszerek"
    ''' <summary>
    ''' The journal number comes from the ELLATASNAPLO panel, or from BETEGFORGNAPLO when the first
    ''' panel has none. Only in that fallback case is the ORVOSIVELEMENY diagnosis list used to
    ''' preset the BNO code.
    ''' </summary>
    Private Sub UjGyszer(ByVal tPanel As nedFormPanel, ByVal RCPType As String)
        Dim tForm As nedForm = tPanel.FindForm
        Dim BejelPuphaDate As String = NucleusApp.DBConn.RunScalarQry("SELECT DateOpen FROM Kartonok WHERE RecordID=" & tForm.RecID.ToString)
        Dim BejelForgNapID As String
        Dim tListView As nedListView = Nothing

        BejelForgNapID = tForm.GetControlValue("ELLATASNAPLO", "NAPLOSORSZAM")
        If BejelForgNapID Is Nothing Then
            BejelForgNapID = tForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
            tListView = CType(tForm.FindPanel("ORVOSIVELEMENY").GetControl("DIAGNOZIS", False), nedListView)
        End If

        ' A journal number that starts with "_" blocks prescribing, and the user is told to save
        ' the sheet first.
        If Mid(BejelForgNapID, 1, 1) <> "_" Then
            Dim Person As Person = CType(tForm.Content, Kartonok.VizsgalatiLap).PersonalData
            Dim Recept As New telroZo.Nucleus.nedRecept.nedRecept(0, tForm.ExtraID, tForm.RecID, Nothing, Nothing, BejelPuphaDate, BejelForgNapID, NucleusApp.PuphaDBDate) With {
                .RCPT_TYPE = RCPType
            }
            ' The third column of the first diagnosis row supplies the BNO code for the new
            ' prescription.
            If tListView IsNot Nothing AndAlso tListView.Items.Count > 0 Then
                Recept.SetBNO(tListView.Items(0).SubItems(2).Text)
            End If
            Recept.SetHeader(Person, "1")

            Dim Dlg As New nedReceptForm("Új gyógyszer felírása", NucleusApp.GUI.DPIScale, True, Recept, CType(tPanel.FindForm, nedForm), True)
            Dlg.PopulateData()
            ' The handlers are attached before ShowRecept and removed after it returns, so F-keys
            ' and Save act only while this dialog is shown.
            AddHandler Dlg.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
            AddHandler Dlg.BNO_F1Pressed, AddressOf BNO_F1
            AddHandler Dlg.BNO_F2Pressed, AddressOf Recept_BNO_F2
            AddHandler Dlg.Save, AddressOf SaveRecept
            Dlg.ShowRecept()
            ' Once the dialog has returned, the drug finder loses its button for passing a choice
            ' to the prescription and its target text box.
            If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
                CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).B_Receptre.Visible = False
                CType(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).TargetTB = Nothing
            End If
            RemoveHandler Dlg.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
            RemoveHandler Dlg.BNO_F1Pressed, AddressOf BNO_F1
            RemoveHandler Dlg.BNO_F2Pressed, AddressOf Recept_BNO_F2
            RemoveHandler Dlg.Save, AddressOf SaveRecept
            Dlg.Dispose()
            Exit Sub
        Else
            MsgBox("A gyógyszerek felírása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
        End If
    End Sub

    Private Sub UpdateAkutGyogyszerList(VK As Kartonok.VizsgalatiLap)
        VK.LoadAkutGyogyszerLista(Nothing)
    End Sub
#End Region

    ''' <summary>
    ''' Raised by the prescription dialog's Save event. An existing record (RecordID &gt; 0) is
    ''' updated only if its XML changed, otherwise a new record is added. Calendar, EXML and list
    ''' refreshes follow in both cases.
    ''' </summary>
    Private Sub SaveRecept(sender As Object, e As EventArgs)
        Dim tmpForm As nedReceptForm = CType(CType(sender, Control).FindForm, nedReceptForm)
        Dim NewXml As String
        Dim ID As Integer
        Dim NewPanel As String
        Dim EgyebElNapok As DateTime

        ' Only magistral preparations without GYSECDE offer to save a template. A new template
        ' name is written into MAGISZT_NEV before CreateXML, so the saved XML carries it.
        If tmpForm.Recept.TTT = nedRecept.MagisztralisTTT AndAlso tmpForm.Recept.GYSECDE Is Nothing Then
            NewPanel = SaveMagisztr(tmpForm.Recept.MAGISZT_NEV, tmpForm.Recept.MAGISTR)
            If NewPanel <> "" Then
                tmpForm.Recept.MAGISZT_NEV = NewPanel
            End If
        End If
        If tmpForm.Recept.RecordID > 0 Then
            NewXml = tmpForm.Recept.CreateXML()
            ' An unchanged prescription skips the database write, the prescription-row handling
            ' and the confirmation message.
            If tmpForm.Recept.DataXML <> NewXml Then
                EgyebElNapok = TorolGyogyszFelir(tmpForm.Recept.RecordID, tmpForm.Recept.RecordRoot, tmpForm.Recept.RecordParent)
                ' The update always uses version 1 and a freshly built key. The follow-up steps
                ' run only when the call returns a value above zero.
                If NucleusApp.DBConn.RunSqlUpdtRecord(tmpForm.Recept.RecordID, "Recept", 1, tmpForm.Recept.CreateKey(), tmpForm.Recept.RecordRoot, tmpForm.Recept.RecordParent, NewXml) > 0 Then

                    If tmpForm.Recept.RCPT_TYPE = "A" Then
                        ' RCPT_TYPE = "A" esetén nincs receptazonos ezért a recept sor státusza csak a gyogyszer_felir sor létrehozásával változik meg
                        ' Ezért ami történik a gomb megnyomásával azt itt kell lekezelni
                        NucleusApp.DBConn.RunSqlCmd("UPDATE Receptek SET Nap=" & tmpForm.Recept.ELLATOTT_NAPOK.ToString & " WHERE RecordID=" & tmpForm.Recept.RecordID.ToString & " AND Status=0")
                    Else
                        ' For types other than "A", the supply value for the patient root and TTT
                        ' is read here and passed to UjGyogyszFelir with the dialog's supplied
                        ' days and AR50K.
                        EgyebElNapok = GetEllatottsag(tmpForm.Recept.RecordRoot, tmpForm.Recept.TTT)
                        UjGyogyszFelir(True, tmpForm.Recept.RecordID, tmpForm.Recept.RecordRoot,
                                       tmpForm.Recept.RecordParent, "T", tmpForm.Recept.TTT, EgyebElNapok, tmpForm.Recept.ELLATOTT_NAPOK, tmpForm.Recept.AR50K)
                    End If

                    MsgBox("A recept megváltozott tartalma elmentésre került.", MsgBoxStyle.Information, "Gyógyszer felírás")
                End If
            End If
        Else
            ' DataXML is set before the insert and RecordID right after it. A second Save in the
            ' same dialog therefore takes the update branch and compares against what was stored.
            tmpForm.Recept.DataXML = tmpForm.Recept.CreateXML()
            ID = CInt(NucleusApp.DBConn.RunSqlAddRecord("Recept", 1, tmpForm.Recept.CreateKey, tmpForm.Recept.RecordRoot, tmpForm.Recept.RecordParent, tmpForm.Recept.DataXML))
            tmpForm.Recept.RecordID = ID
            If ID > 0 Then
                If tmpForm.Recept.RCPT_TYPE = "A" Then
                    ' Type "A" prescriptions go through UjAllGyogyszer instead of UjGyogyszFelir.
                    UjAllGyogyszer(ID, tmpForm.Recept.RecordRoot, tmpForm.Recept.RecordParent, tmpForm.Recept.ELLATOTT_NAPOK, Nothing)
                Else
                    EgyebElNapok = GetEllatottsag(tmpForm.Recept.RecordRoot, tmpForm.Recept.TTT)
                    UjGyogyszFelir(True, ID, tmpForm.Recept.RecordRoot,
                                   tmpForm.Recept.RecordParent, "T", tmpForm.Recept.TTT, EgyebElNapok, tmpForm.Recept.ELLATOTT_NAPOK, tmpForm.Recept.AR50K)
                End If
                ' A new record is confirmed only when AskOnSave is on, while a changed record is
                ' always confirmed above.
                If NucleusApp.AppConfig.AskOnSave Then
                    MsgBox("A recept tartalma elmentésre került.", MsgBoxStyle.Information, "Gyógyszer felírás")
                End If
            End If
        End If
        If tmpForm.Recept.EXML IsNot Nothing Then
            tmpForm.Recept.SaveEXml(tmpForm.Recept.RecordID)
        End If

        'Naptárbejegyzések kezelése
        If tmpForm.Recept.JAVERV <> "" Then
            'Van vagy módosult javaslati idő - Csak a helyes dátumformátumú javaslattás esetén lépünk akcióba
            Dim Lejar As DateTime
            Dim Title As String

            ' JAVERV must be exactly yyyyMMdd. A non-empty value in any other format neither adds
            ' nor removes a calendar entry.
            If Date.TryParseExact(tmpForm.Recept.JAVERV, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture,
                                  Globalization.DateTimeStyles.None, Lejar) Then
                ' The title is the patient's SzemAdatok RecordKey followed by the drug name.
                ' Source "G" plus RecordID keys the event, so later saves update it and an empty
                ' JAVERV deletes it.
                Title = NucleusApp.DBConn.RunScalarQry("SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root=" & tmpForm.Recept.RecordRoot) & ", gyógysz. javaslat lejár: " & tmpForm.Recept.GYOGYSZER_NEV
                PraxisCalendar.AddOrUpdateCalendarEvent(Lejar, Title, "G", tmpForm.Recept.RecordID, tmpForm.Recept.RecordRoot, 0, False, True)
            End If
        Else
            PraxisCalendar.DelCalendarEventBySrc("G", tmpForm.Recept.RecordID)
        End If

        ' Refreshes the GYOGYSZERELES panel of the form that opened the dialog, if it has one.
        ' Type "A" reloads the full drug list and other types reload the acute list.
        If tmpForm.Caller IsNot Nothing Then
            Dim Panel As nedFormPanel = tmpForm.Caller.FindPanel("GYOGYSZERELES")

            If Panel IsNot Nothing Then
                Dim ParentForm As nedForm = CType(Panel.FindForm(), nedForm)
                If tmpForm.Recept.RCPT_TYPE = "A" Then
                    ' When RecordParent is 0, the fixed value 999999999 is passed in place of the
                    ' parent ID.
                    If tmpForm.Recept.RecordParent = 0 Then
                        UpdateAllGyogyszerList(CType(ParentForm.Content, Kartonok.VizsgalatiLap), 999999999)
                    Else
                        UpdateAllGyogyszerList(CType(ParentForm.Content, Kartonok.VizsgalatiLap), tmpForm.Recept.RecordParent)
                    End If
                Else
                    UpdateAkutGyogyszerList(CType(ParentForm.Content, Kartonok.VizsgalatiLap))
                End If
            End If
        End If

        ' The main card form is located through the card ID resolved from the prescription's root.
        ' Its full drug list is reloaded only for type "A" and only when that form has the
        ' ALL.GYOGYSZEREK panel.
        Dim TKKForm As nedForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, GetTorzsKartonIDbyRoot(tmpForm.Recept.RecordRoot)), nedForm)
        If TKKForm IsNot Nothing Then
            Dim GyogyszerPanel As nedFormPanel = TKKForm.FindPanel("ALL.GYOGYSZEREK")

            If GyogyszerPanel IsNot Nothing AndAlso tmpForm.Recept.RCPT_TYPE = "A" Then
                CType(TKKForm.Content, Kartonok.Torzskarton).LoadAllGyogyszerLista(Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the template name that was saved. It returns "" when the stored template already
    ''' matches, when the user declines, or when the user leaves the name empty, and the caller then
    ''' keeps the old name.
    ''' </summary>
    Private Function SaveMagisztr(Nev As String, Rtf As String) As String
        Dim Res As String
        Dim NewName As String = ""
        Res = NucleusApp.DBConn.RunScalarQry("SELECT Value FROM " & NucleusApp.SzotarTable & " WHERE Name='Magisztrális' AND Code = '" & Replace(Nev, "'", "''") & "'")
        ' A template is offered when no entry named Nev exists, or when its stored RTF differs
        ' from the current one.
        If Res Is Nothing Or Res <> Rtf Then
            If MsgBox("Elmenti a magisztrális készítményt a sablonok közé?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                Dim TBDlg As New TextBoxDlg

                NewName = TBDlg.ShowDialog("Magisztrális készítmény neve", "Kérem adja meg a készítmény rövid nevét," & vbNewLine &
                                           "amivel a sablonok között megtalálható lesz:", "CCCCCCCCCCCCCCCCCCCCCCCCC", Nev)
                If NewName <> "" Then
                    ' Keeping the same name overwrites an existing template. A new or changed name
                    ' inserts a new row, so renaming "A" to "B" adds "B" and leaves "A" in place.
                    If Nev = NewName And Res IsNot Nothing Then
                        NucleusApp.DBConn.RunSqlCmd("UPDATE " & NucleusApp.SzotarTable & " SET Value = '" & Rtf.Replace("'", "''") & "' WHERE Name='Magisztrális' AND Code = '" & Replace(Nev, "'", "''") & "'")
                    Else
                        NucleusApp.DBConn.RunSqlCmd("INSERT INTO " & NucleusApp.SzotarTable & " (Name, ListType, Code, Value) Values ('Magisztrális','CodedItem','" & Replace(NewName, "'", "''") & "','" & Rtf.Replace("'", "''") & "')")
                    End If
                End If
            End If
        End If
        Return NewName
    End Function

    Private Sub BNO_F1(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' F1 opens the BNO search popup anchored to the field, with "BNO_Nev" as the third
        ' argument.
        NucleusApplication.ShowPopup(New BNOKeresoCtl(CType(sender, Control)), CType(sender, Control), "BNO_Nev")
    End Sub

    Private Sub Recept_BNO_F2(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Dim Lst As List(Of String)

        ' F2 offers the fixed options from the ReceptBNOOpciok list and replaces the field text
        ' with the chosen one. An empty list shows nothing.
        Lst = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ReceptBNOOpciok' ORDER BY Code")
        If Lst IsNot Nothing AndAlso Lst.Count > 0 Then
            NucleusApplication.ShowPopup(ListMode.Genereric, Lst, CType(sender, Control), SelectionAction.Replace, AddressOf NucleusApp.F2PopupCallback)
            Lst.Clear()
        End If
        Lst = Nothing
    End Sub

    Private Function GetAktualisDiagList(RecID As Long) As List(Of String)

        ' Each diagnosis becomes "BNO - BNO_NEV", for example "J0690 - name". With a
        ' five-character code, ProcessTextBoxBNO can split this shape at positions 6 to 8.
        Return XmlFunctions.GetXMLAllListItemsFormatted(NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & CStr(RecID)), "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"})

    End Function

    Private Function GetAktualisFirstDiag(RecID As Long) As String

        ' Same format as the full list, but only the first diagnosis item is returned.
        Return XmlFunctions.GetXMLListFirstItemFormatted(NucleusApp.DBConn.GetDataXML("RecordType='Diagnozis' and Root = " & CStr(RecID)), "DIAGNOZIS", "{0} - {1}", {"BNO", "BNO_NEV"})

    End Function

    ''' <summary>
    ''' With Verify set, an empty field is left alone. Text like "12345 - Name" is split into the
    ''' code "12345" and the name from position 9 on.
    ''' </summary>
    Private Sub ProcessTextBoxOENO(Panel As nedFormPanel, Ctl As nedTextInput, Verify As Boolean)
        Dim OENOText As String = Ctl.Text
        Dim NevText As String = Nothing
        If Not (Verify And OENOText = "") Then
            If Mid(OENOText, 6, 3) = " - " Then
                Ctl.Text = Mid(OENOText, 1, 5)
                Panel.SetControlValue("OENO_NEV", Mid(OENOText, 9))
            Else
                ' Only a code of exactly five characters is looked up. With Verify, a shorter code
                ' such as "123" fails the lookup and is cleared with a warning, while without
                ' Verify it is ignored until a fifth character is typed.
                If Verify Or Len(OENOText) > 4 Then
                    If Len(OENOText) = 5 Then
                        NevText = NucleusApp.DBConn.RunScalarQry("SELECT OENO_NEV FROM OENO WHERE OENO_KOD='" & Replace(OENOText, "'", "''") & "'")
                    End If
                    If NevText IsNot Nothing Then
                        If Ctl.Text.Length = 4 Then
                            Ctl.Text = OENOText.ToUpper
                            Ctl.SelectionStart = 4
                            Ctl.SelectionLength = 1
                        End If
                        Panel.SetControlValue("OENO_NEV", NevText)
                    Else
                        NucleusApplication.ShowWarrning("A beírt WHO szám hibás!", Panel.FindForm)
                        Ctl.Text = ""
                        Panel.SetControlValue("OENO_NEV", "")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the OENO and BNO checks, a missing or short doctor code gives no warning. The name
    ''' field is simply cleared, so typing "123" blanks KEROORV_NEV.
    ''' </summary>
    Private Sub ProcessTextBoxOrv(Panel As nedFormPanel, Ctl As nedTextInput, Verify As Boolean)
        Dim OrvText As String = Ctl.Text
        Dim NevText As String = Nothing
        If Not (Verify And OrvText = "") Then
            If Mid(OrvText, 6, 3) = " - " Then
                Ctl.Text = Mid(OrvText, 1, 5)
                Panel.SetControlValue("KEROORV_NEV", Mid(OrvText, 9))

            Else
                If Verify Or Len(OrvText) > 4 Then
                    If Len(OrvText) = 5 Then
                        ' The "Dr. " prefix is added in the query itself.
                        NevText = NucleusApp.DBConn.RunScalarQry(String.Format("SELECT 'Dr. '+EGNEV FROM ORVOS WHERE ALAPSZAM='{0}'", Replace(OrvText, "'", "''")))
                    End If
                End If
                If NevText Is Nothing Then
                    NevText = ""
                End If
                Panel.SetControlValue("KEROORV_NEV", NevText)
            End If
        End If
    End Sub

    Private Sub ProcessTextBoxBNO(Panel As nedFormPanel, Ctl As nedTextInput, Verify As Boolean)
        Dim BNOText As String = Ctl.Text
        Dim NevText As String = Nothing
        If Not (Verify And BNOText = "") Then
            If Mid(BNOText, 6, 3) = " - " Then
                Ctl.Text = Mid(BNOText, 1, 5)
                NevText = Mid(BNOText, 9)
                BNOText = Ctl.Text
                Panel.SetControlValue("BNO_NEV", NevText)
            Else
                ' A four-character code is padded with "0" before lookup, so "J069" is looked up
                ' as "J0690".
                If BNOText.Length = 4 Then BNOText = BNOText & "0"
                If Verify Or Len(BNOText) > 4 Then
                    If Len(BNOText) = 5 Then
                        NevText = NucleusApp.DBConn.RunScalarQry("SELECT NEV FROM BNO WHERE BNO='" & Replace(BNOText, "'", "''") & "'")
                    End If
                    If NevText IsNot Nothing Then
                        ' After a padded match, the field shows the uppercased five-character
                        ' code, and the added fifth character is selected so the next keystroke
                        ' overwrites it.
                        If Ctl.Text.Length = 4 Then
                            Ctl.Text = BNOText.ToUpper
                            Ctl.SelectionStart = 4
                            Ctl.SelectionLength = 1
                        End If
                        Panel.SetControlValue("BNO_NEV", NevText)
                    Else
                        MsgBox("A beírt BNO szám hibás!", MsgBoxStyle.Exclamation, "BNO hiba")
                        Ctl.Text = ""
                        Panel.SetControlValue("BNO_NEV", "")
                    End If
                End If
            End If

            ' A code starting with "C" only unhides C14SZAB. Any other code hides it together with
            ' _CT3, BEUTDAT and brdBEUTDAT.
            If Ctl.Text.StartsWith("C") Then
                Panel.HideControl("C14SZAB", False)

            Else
                Panel.HideControl("C14SZAB", True)
                Panel.HideControl("_CT3", True)
                Panel.HideControl("BEUTDAT", True)
                Panel.HideControl("brdBEUTDAT", True)
            End If

            ' A report form's DIAG element gets the code and at most the first 70 characters of
            ' the name. An RTF document below gets the full name, and both are cleared when no
            ' name was found.
            If TypeOf (Panel.FindForm()) Is nedReportForm AndAlso CType(Panel.FindForm(), nedReportForm).GetReportElement("DIAG") IsNot Nothing Then
                If NevText IsNot Nothing Then
                    CType(Panel.FindForm(), nedReportForm).GetReportElement("DIAG").Text = BNOText & " - " & Strings.Left(NevText, 70)
                Else
                    CType(Panel.FindForm(), nedReportForm).GetReportElement("DIAG").Text = ""
                End If
            End If

            If TypeOf (Panel.FindForm()) Is RTFDocument Then
                If NevText IsNot Nothing Then
                    CType(Panel.FindForm(), RTFDocument).SetTextField("DIAG", BNOText & " - " & NevText)
                Else
                    CType(Panel.FindForm(), RTFDocument).SetTextField("DIAG", "")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' The mandatory-field check runs only for documents bound to a panel. Empty type and title are
    ''' then filled with defaults before the document is saved.
    ''' </summary>
    Private Function SaveDoc(doc As RTFDocument) As Boolean
        Dim ret As Boolean
        Dim TKKForm As nedForm

        If doc.GetPanelName <> "" Then
            If Not doc.CheckPanel() Then
                MsgBox("A dokumentumhoz nincs minden kötelező adat megadva ezért nem lehet elmenteni" & vbNewLine &
                       "Pótolja a hiányzó adatokat, és próbálja újra!", MsgBoxStyle.Exclamation, "Hiányos kitöltés")
                Return False
            End If
        End If

        ' Referral documents default to "Beutaló". Their title is taken from the institution named
        ' by KGY_KOD when it is empty or still the generic "Orvosi beutaló".
        If doc.GetPanelName.StartsWith("Tovabbkuld") Then
            If doc.DocumentType = "" Then doc.DocumentType = "Beutaló"
            If doc.DocumentTitle = "" OrElse doc.DocumentTitle = "Orvosi beutaló" Then
                doc.DocumentTitle = NucleusApp.DBConn.RunScalarQry("SELECT KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD='" & Replace(doc.GetReportPanel.GetControlValue("KGY_KOD"), "'", "''") & "'")
            End If
        End If

        If doc.DocumentType = "" Then doc.DocumentType = "Egyéb dokumentum"
        If doc.DocumentTitle = "" Then doc.DocumentTitle = doc.Title
        ret = NucleusApp.SaveRTFDocToDB(doc, Nothing)
        If ret AndAlso doc.GetPanelName.StartsWith("Tovabbkuld") Then
            ' After a successful save of a referral, the card form is found by the document's
            ' ParentID, and its referral list is reloaded so it shows the new document.
            TKKForm = CType(NucleusApp.FormMgr.FindForm(FormManager.FormTypes.Kartonok, doc.ParentID), nedForm)

            If TKKForm IsNot Nothing Then
                ' TKK-hoz hozzáadjuk a BNO_t, ha autAddBNO be van kapcsolva
                If NucleusApp.GlobalOptions.AutAddBno Then
                    NucleusApplication.AddBNOToDiagList(TKKForm, CStr(doc.GetReportPanel.GetControlValue("BNO")), Nothing)
                End If

                CType(TKKForm.Content, Kartonok.VizsgalatiLap).LoadTovkuldLista(Nothing)
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' The shared handler does the list processing, and OENO points are recalculated only when it
    ''' reports a changed record.
    ''' </summary>
    Private Sub ProcessListViewOENO(NLV As nedListView, e As nedEventArgs)

        Dim recChanged As Boolean = NucleusApp.ProcessListViewOENO(NLV, e)

        If recChanged = True Then
            Me.UpdateOenoPontok(NLV)
        End If

    End Sub

#End Region
End Class
