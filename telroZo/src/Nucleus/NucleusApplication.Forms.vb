Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "Forms and panels"

        ''' <summary>The cache of the panel definitions (Resources 'nedPanel').</summary>
        Public ReadOnly Property ResMgr As New ResourceMgr

        ''' <summary>The XML of a Resources row; "" when there is none.</summary>
        Private Function ResourceXml(type As String, name As String, version As Integer) As String
            Dim v = DBConn.DBClient.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType=@Type AND ResourceName=@Name AND Version=@Ver",
                                                         "@Type", type, "@Name", name, "@Ver", version)
            Return If(v Is Nothing OrElse IsDBNull(v), "", CStr(v))
        End Function

        ''' <summary>
        ''' Opens a card: builds the form of the definition (Resources 'nedForm', see
        ''' <see cref="nedForm"/>), has the front-end's callback prepare each panel ("PanelCreated")
        ''' or else gives it its definition from <see cref="ResMgr"/>, fills the panels from the saved
        ''' records when recID is given, and shows it. Nothing when the definition is missing or wrong.
        ''' </summary>
        ''' <param name="resource">The form definition's name.</param>
        ''' <param name="version">Its version.</param>
        ''' <param name="root">The root the card belongs to (the patient); the form's ExtraID.</param>
        ''' <param name="recID">The root panel's record; 0 opens a new card.</param>
        ''' <param name="editMode">Open a saved card for editing (a new card is always editable).</param>
        Public Function LaunchForm(resource As String, version As Integer, Optional root As Long = 0, Optional recID As Long = 0, Optional editMode As Boolean = False) As nedForm
            If DBConn Is Nothing OrElse String.IsNullOrEmpty(resource) Then Return Nothing
            Dim xml = ResourceXml("nedForm", resource, version)
            Dim form As nedForm
            Try
                form = New nedForm(resource, version, xml, root, recID, editMode OrElse recID <= 0, ExtCallBackHandler)
            Catch ex As Exception When TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is ArgumentException
                ShowError("Űrlap megnyitása", $"A(z) {resource} ({version}) űrlap nem található vagy hibás.")
                Return Nothing
            End Try
            For Each p As nedFormPanel In form.Panels
                ExtCallBackHandler?.Invoke(p, New oEventArgs("PanelCreated", p, p.Name))
                ' CO's front-end builds its panels itself (PanelCreated) and then prepares them (their tables' tool bars, the buttons' menus).
                If FrontEnd = FE.CO AndAlso p.IsInitialized Then ExtCallBackHandler?.Invoke(p, New nedEventArgs(EventTypes.onPanelLoad))
                If p.IsInitialized Then Continue For
                If Not ResMgr.GetPanel(p.PanelXMLName, p.PanelXMLVersion, p.Descriptor) Then
                    p.Descriptor = ResMgr.AddPanel(p.PanelXMLName, p.PanelXMLVersion, ResourceXml("nedPanel", p.PanelXMLName, p.PanelXMLVersion), GUI.Colors)
                End If
                p.Initialize(ExtCallBackHandler)
                ' MD's front-end prepares each built panel (its tables' tool bars, controls of its own).
                If FrontEnd = FE.MD Then ExtCallBackHandler?.Invoke(p, New nedEventArgs(EventTypes.CreatingDocument))
                ' GP's front-end prepares each built panel too (its tables' tool bars, the buttons' menus).
                If FrontEnd = FE.GP Then ExtCallBackHandler?.Invoke(p, New nedEventArgs(EventTypes.FormCustomControl))
            Next
            If recID > 0 Then LoadFormRecords(form, recID)
            FormMgr.Add(form)
            form.Show()
            Return form
        End Function

        ''' <summary>
        ''' Fills the panels of a saved card: the root panel from the record recID (or, when recID is
        ''' a record of another type, as a master card's Kartonok row names it, from the card's root
        ''' record), every other panel that has a RecordType from the first record of that type
        ''' under the root panel's record whose parent is its parent panel's record (the way
        ''' <see cref="SavePanelToDB"/> stores them; parents come first in the definition).
        ''' </summary>
        Private Sub LoadFormRecords(form As nedForm, recID As Long)
            Dim rootPnl = form.FindPanel(form.RootPanel)
            If rootPnl Is Nothing Then Return
            Const cols = "SELECT ID, Root, Parent, Version, XML, RecordType FROM Data WHERE "
            Dim card = DBConn.DBClient.RunSqlToRow(cols & "ID=@ID", "@ID", recID)
            ' A card record of another type than the root panel's (an employee's master card, kept
            ' under the root record form.ExtraID) fills the panel of its type; the root panel and
            ' the others are read under that root.
            Dim rootID = recID
            If card IsNot Nothing AndAlso form.ExtraID > 0 AndAlso rootPnl.RecordType <> "" AndAlso CStr(card(5)) <> rootPnl.RecordType Then rootID = form.ExtraID
            ShowRecord(rootPnl, If(rootID = recID, card, DBConn.DBClient.RunSqlToRow(cols & "ID=@ID", "@ID", rootID)))
            For Each p As nedFormPanel In form.Panels
                If p Is rootPnl OrElse p.RecordType = "" Then Continue For
                If rootID <> recID AndAlso p.RecordType = CStr(card(5)) Then ShowRecord(p, card) : Continue For
                Dim parent = If(p.ParentPanel = "", rootPnl, form.FindPanel(p.ParentPanel))
                If parent Is Nothing OrElse parent.RecordID <= 0 Then Continue For
                ' A panel's Param names the RecordKey of its record where several of one type hang there.
                ShowRecord(p, DBConn.DBClient.RunSqlToRow(cols & "Root=@Root AND Parent=@Parent AND RecordType=@Type AND (@Key='' OR RecordKey=@Key) ORDER BY ID",
                                                          "@Root", rootID, "@Parent", parent.RecordID, "@Type", p.RecordType, "@Key", p.Param))
            Next
        End Sub

        Private Shared Sub ShowRecord(p As nedFormPanel, row As Object())
            If row Is Nothing Then Return
            Dim num = Function(v As Object) If(IsDBNull(v), 0L, Convert.ToInt64(v))
            p.RecordID = num(row(0))
            p.RecordRoot = num(row(1))
            p.RecordParent = num(row(2))
            p.RecordVersion = CInt(If(num(row(3)) = 0, 1, num(row(3))))
            p.PopulatePanel(If(IsDBNull(row(4)), "", CStr(row(4))))
        End Sub

        ''' <summary>
        ''' Saves the values of a panel as its Data record (RecordType, RecordKey and XML from the
        ''' panel): a saved record is overwritten, a new one is added and its ID kept in the panel.
        ''' Returns the record's ID, 0 when nothing was saved.
        ''' </summary>
        ''' <param name="panel">The panel.</param>
        ''' <param name="root">The record's Root (0 = the panel's own RecordRoot).</param>
        ''' <param name="parent">The record's Parent (0 = the panel's own RecordParent).</param>
        Public Function SavePanelToDB(panel As nedFormPanel, root As Long, parent As Long) As Long
            If DBConn Is Nothing OrElse panel Is Nothing OrElse panel.RecordType = "" Then Return 0
            ' A panel the card keeps hidden (not shown for input yet) or left empty makes no new record.
            If panel.RecordID = 0 AndAlso (Not panel.Enabled OrElse panel.IsEmpty) Then Return 0
            ' A mandatory input left empty stops the panel's save; the input gets the focus.
            If Not PanelFilled(panel) Then Return 0
            If root > 0 Then panel.RecordRoot = root
            If parent > 0 Then panel.RecordParent = parent
            Dim key = panel.GetRecordKey()
            If key = "" AndAlso panel.RecordID > 0 Then key = DBConn.GetRecordKey(panel.RecordID)
            If panel.RecordID > 0 Then
                If DBConn.RunSqlUpdtRecord(panel.RecordID, panel.RecordType, panel.RecordVersion, key, panel.RecordRoot, panel.RecordParent, panel.CreateXML()) <= 0 Then Return SaveFailed(panel)
            Else
                Dim id = DBConn.RunSqlAddRecord(panel.RecordType, panel.RecordVersion, key, panel.RecordRoot, panel.RecordParent, panel.CreateXML())
                If id <= 0 Then Return SaveFailed(panel)
                panel.RecordID = id
            End If
            Return panel.RecordID
        End Function

        ''' <summary>False, with a warning, when a mandatory input of the panel is left empty (the input gets the focus).</summary>
        Public Shared Function PanelFilled(panel As nedFormPanel) As Boolean
            If panel.Validate() Then Return True
            ShowWarrning("Mentés", $"A(z) {panel.Name} kötelező adatai nincsenek kitöltve, ezért nem menthetők!", panel.FindForm())
            Return False
        End Function

        Private Function SaveFailed(panel As nedFormPanel) As Long
            ShowError("Mentés", $"A(z) {panel.Name} adatai nem menthetők: {DBConn.LastError}", panel.FindForm())
            Return 0
        End Function

        ''' <summary>
        ''' The record key of the card a window belongs to: a card's RecID; for a document window
        ''' the card it was written from (its ParentID), else its own RecordID; 0 when it has none.
        ''' </summary>
        Public Shared Function GetFormRecKey(form As Form) As Long
            If form Is Nothing Then Return 0
            If TypeOf form Is nedForm Then Return CType(form, nedForm).RecID
            For Each name In {"ParentID", "RecordID"}
                Dim p = form.GetType().GetProperty(name)
                If p Is Nothing Then Continue For
                Dim v = Convert.ToInt64(p.GetValue(form))
                If v > 0 Then Return v
            Next
            Return 0
        End Function

#End Region

#Region "Document fields"

        ''' <summary>
        ''' The values of a document's form fields that every front-end fills alike (dates, the
        ''' provider's town, the patient's data, and "X&lt;-Y" panel fields: "&lt;-Y" gives control Y's
        ''' value, "X&lt;-Y" writes Y into control X and gives ""). A field is "KEY[,width]"; only KEY
        ''' counts here. Other keys take the value of the card the document was written from (its
        ''' record and its panels' records, as a sheet's print), else "" for the front-end to fill.
        ''' Nothing without fields.
        ''' </summary>
        ''' <param name="reportPanel">The document's panel.</param>
        ''' <param name="formFields">The fields, in document order.</param>
        ''' <param name="title">The document's title (TITLE).</param>
        ''' <param name="recordID">The document's record.</param>
        ''' <param name="rootID">The patient.</param>
        ''' <param name="parentID">The card the document was written from (NAPLOSSZ).</param>
        ''' <param name="p">Returns the patient read (empty when the patient has no personal data).</param>
        Public Function CollectFormData(reportPanel As nedFormPanel, formFields As List(Of String), title As String, recordID As Long, rootID As Long, parentID As Long, ByRef p As Person) As String()
            If formFields Is Nothing OrElse formFields.Count = 0 Then Return Nothing
            p = If(Person.GetPerson(rootID, True), New Person)
            Dim crlf = vbCrLf
            Dim lines = Function(s As String) s.Split({crlf}, StringSplitOptions.None)
            Dim r(formFields.Count - 1) As String
            Dim card As Dictionary(Of String, String) = Nothing
            For i = 0 To formFields.Count - 1
                Dim key = formFields(i).Split(","c)(0)
                Select Case key
                    Case "TITLE" : r(i) = title
                    Case "NAPLOSSZ" : r(i) = If(DBConn?.GetRecordKey(parentID), "")
                    Case "MAI_DATUM" : r(i) = Today.ToString("yyyy.MM.dd")
                    Case "MAI_DATUM_IDO" : r(i) = Now.ToString("yyyy.MM.dd HH:mm")
                    Case "ERV90N" : r(i) = "Érvényes: " & Today.AddDays(90).ToString("yyyy.MM.dd") & " -ig."
                    Case "KELT_TELEP" : r(i) = SzolgaltatoAdatok.Telepules
                    Case "KELTEZES" : r(i) = SzolgaltatoAdatok.Telepules & ", " & Today.ToString("yyyy.MM.dd")
                    Case "BETEG_NEVE", "NEVE" : r(i) = p.Nev
                    Case "CSAL_NEV" : r(i) = p.CsaladiNev
                    Case "KER_NEV" : r(i) = p.KeresztNev
                    Case "SZUL_NEVE" : r(i) = p.SzulNev
                    Case "SZUL_HELY" : r(i) = p.SzulHely
                    Case "SZUL_IDO" : r(i) = p.SzulIdo
                    Case "SZ_EV" : r(i) = Mid(p.SzulIdo, 1, 4)
                    Case "SZ_HONAP"
                        Dim m As Integer
                        r(i) = If(Integer.TryParse(Mid(p.SzulIdo, 6, 2), m) AndAlso m >= 1 AndAlso m <= 12, Lists.Honapok(m), "")
                    Case "SZ_NAP" : r(i) = If(p.SzulIdo.Length >= 10, Mid(p.SzulIdo, 9, 2) & ".", "")
                    Case "ANYJA_NEVE" : r(i) = p.AnyjaNeve
                    Case "NEMZETISEG" : r(i) = p.Allampolg
                    Case "NEME" : r(i) = If(p.Nem = "", "", If(p.Nem = "1", "Férfi", "Nő"))
                    Case "ELETKOR" : r(i) = If(p.SzulIdo = "", "", p.Eletkor(DateIntervals.Year).ToString())
                    Case "TAJ_SZAM" : r(i) = Base.TAJ.ToTaj11(p.TAJ)
                    Case "FOGLALKOZASA", "BEOSZTAS" : r(i) = If(p.Foglalkozas, "")
                    Case "LAKCIM" : r(i) = p.Lakcim.Replace(crlf, " ")
                    Case "LAKCIM_L1" : r(i) = If(p.Lakcim.Length > 3, lines(p.Lakcim)(0), "")
                    Case "LAKCIM_L2" : r(i) = If(p.Lakcim.Length > 3 AndAlso p.Lakcim.Contains(crlf), lines(p.Lakcim)(1), "")
                    Case "ALL_LAKCIM" : r(i) = p.AllLakcim.Replace(crlf, " ")
                    Case "IDG_LAKCIM" : r(i) = p.TartozkHely.Replace(crlf, " ")
                    Case Else
                        r(i) = ""
                        Dim pos = key.IndexOf("<-")
                        If pos < 0 AndAlso parentID > 0 Then
                            If card Is Nothing Then card = SheetValues(parentID, Nothing)
                            card.TryGetValue(key, r(i))
                            r(i) = If(r(i), "")
                        End If
                        If pos < 0 OrElse reportPanel Is Nothing Then Continue For
                        If pos = 0 Then
                            r(i) = reportPanel.GetControlValue(key.Substring(2))
                        Else
                            reportPanel.SetControlValue(key.Substring(0, pos), key.Substring(pos + 2))
                        End If
                End Select
            Next
            Return r
        End Function

#End Region

#Region "Lists"

        ''' <summary>The dictionary table a list is read from: the user's own for PrivateLists, else Lists.</summary>
        Private Function ListTable(listName As String) As String
            Return If(Array.IndexOf(PrivateLists, listName) >= 0, SzotarTable, "Lists")
        End Function

        ''' <summary>
        ''' Opens a list popup under the target; its Name is the target's name + "_P".
        ''' </summary>
        Public Shared Sub ShowPopup(mode As nedPopup.ListMode, items As List(Of String), target As Control, Optional action As nedPopup.SelectionAction = nedPopup.SelectionAction.Any, Optional callback As EventHandler = Nothing)
            ShowPopup(mode, items, If(target?.Name, "") & "_P", target, action, callback)
        End Sub

        ''' <summary>
        ''' Opens a list popup under the target whose pick replaces the target's text as the action
        ''' says (<paramref name="applyPick"/> True) or is only shown (False).
        ''' </summary>
        Public Shared Sub ShowPopup(mode As nedPopup.ListMode, items As List(Of String), target As Control, action As nedPopup.SelectionAction, applyPick As Boolean)
            ShowPopup(If(applyPick, mode, nedPopup.ListMode.ShowList), items, target, action)
        End Sub

        ''' <summary>
        ''' Opens a list popup (<see cref="nedPopup"/>) named name under the target; nothing
        ''' happens for an empty list.
        ''' </summary>
        Public Shared Sub ShowPopup(mode As nedPopup.ListMode, items As List(Of String), name As String, target As Control, action As nedPopup.SelectionAction, Optional callback As EventHandler = Nothing)
            If items Is Nothing OrElse items.Count = 0 Then Return
            ShowPopup(New nedPopup(mode, items.ToList(), name, target, action, callback), target)
        End Sub

        ''' <summary>
        ''' The callback of the F2 (two-level) lists. The popup's Name is the list's name with a
        ''' "_P" for each level. A pick that has a next level opens it in the same popup: a county
        ''' (INTEZMENY) its institutions, a BNO main group its subgroups (or codes), a subgroup its
        ''' codes, a FOGL_MEGBET group its items, a BNO_V option (BNOOpciok, ExtBNOOpciok on
        ''' ORVOSIVELEMENY) or a code of a two-level dictionary its values. Any other pick is put
        ''' into the field as the popup's action says, and the popup closes.
        ''' </summary>
        Public Sub F2PopupCallback(sender As Object, e As EventArgs)
            Dim popup = TryCast(sender, nedPopup)
            Dim ne = TryCast(e, nedEventArgs)
            If popup Is Nothing OrElse ne Is Nothing Then Return
            Dim d = CType(ne.Details, Object())
            Dim children = If(DBConn Is Nothing, Nothing, F2NextLevel(CStr(d(1)), CStr(d(2)), TryCast(d(0), Control)))
            If children IsNot Nothing AndAlso children.Count > 0 Then
                popup.ChildPopup(popup.Mode, children, popup, popup.Action, AddressOf F2PopupCallback)
            Else
                popup.ApplySelection(CStr(d(2)))
                popup.SetProcessed()
            End If
        End Sub

        ''' <summary>The next level of an F2 list for a pick; Nothing when the pick is final.</summary>
        Private Function F2NextLevel(popupName As String, picked As String, target As Control) As List(Of String)
            Dim list = popupName, level = 0
            While list.EndsWith("_P")
                list = list.Substring(0, list.Length - 2)
                level += 1
            End While
            Dim code = picked.Split({" - "}, 2, StringSplitOptions.None)(0).Trim()
            Dim db = DBConn.DBClient
            Select Case list
                Case "BNO", "BNO_NEV"
                    Const bno = "SELECT BNO + ' - ' + NEV FROM BNO WHERE "
                    Select Case Convert.ToString(db.RunParametricScalar("SELECT JEL FROM BNO WHERE BNO=@B", "@B", code))
                        Case "FCS"
                            Dim l = db.RunSqlToList(bno & "FCS=@B AND JEL='ACS' ORDER BY BNO", "@B", code)
                            Return If(l IsNot Nothing AndAlso l.Count > 0, l, db.RunSqlToList(bno & "FCS=@B AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO", "@B", code))
                        Case "ACS"
                            Return db.RunSqlToList(bno & "ACS=@B AND JEL<>'FCS' AND JEL<>'ACS' ORDER BY BNO", "@B", code)
                    End Select
                    Return Nothing
            End Select
            If level <> 1 Then Return Nothing
            Select Case list
                Case "INTEZMENY"
                    Return db.RunSqlToList("SELECT KGY_KOD + ' - ' + INTEZMENY + ', ' + KGY_NEV FROM INTEZMENYEK WHERE MEGYE=@M ORDER BY KGY_KOD", "@M", picked)
                Case "FOGL_MEGBET"
                    Return db.RunSqlToList("SELECT FOGLBET_KOD + ' - ' + FOGLMEGBET FROM FOGLMEGBET WHERE FOGLBET_KOD LIKE @K AND LEN(FOGLBET_KOD)>1 ORDER BY FOGLBET_KOD", "@K", code & "%")
                Case "BNO_V"
                    Dim opts = If(TryCast(target?.Parent, nedFormPanel)?.Name = "ORVOSIVELEMENY", "ExtBNOOpciok", "BNOOpciok")
                    Return db.RunSqlToList("SELECT Value FROM Lists WHERE Name=@N AND Code=@C ORDER BY Value", "@N", opts, "@C", picked)
                Case ""
                    Return Nothing
                Case Else
                    Return db.RunSqlToList($"SELECT Value FROM {ListTable(list)} WHERE Name=@N AND Code=@C AND Value IS NOT NULL ORDER BY Value", "@N", list, "@C", picked)
            End Select
        End Function

        ''' <summary>
        ''' Alt+F1: adds the text selected in a field to the field's F1 dictionary (the list named
        ''' after the field, in Lists or the user's own table), after asking; a text already in the
        ''' list is not added again. The entry's Code and Value are both the text, so every kind of
        ''' F1 list shows it.
        ''' </summary>
        ''' <param name="listName">The dictionary (the field's name).</param>
        ''' <param name="text">The selected text.</param>
        Public Sub ExpandF1Lists(listName As String, text As String)
            If DBConn Is Nothing OrElse String.IsNullOrWhiteSpace(listName) OrElse String.IsNullOrWhiteSpace(text) Then Return
            text = text.Trim()
            Dim table = ListTable(listName), db = DBConn.DBClient
            If db.RunParametricScalar($"SELECT TOP(1) 1 FROM {table} WHERE Name=@N AND (Code=@T OR Value=@T)", "@N", listName, "@T", text) IsNot Nothing Then
                ShowInfo("Szótár bővítése", $"'{text}' már szerepel a(z) {listName} listában.", Nothing)
                Return
            End If
            If Not ShowYesNoQuestion("Szótár bővítése", $"Felveszi a(z) '{text}' szöveget a(z) {listName} listába?") Then Return
            Dim listType = db.RunParametricScalar($"SELECT TOP(1) ListType FROM {table} WHERE Name=@N", "@N", listName)
            db.RunParametricSql($"INSERT INTO {table} (Name, ListType, Code, Value) VALUES (@N, @LT, @T, @T)",
                                "@N", listName, "@LT", If(listType Is Nothing, CObj(DBNull.Value), listType), "@T", text)
        End Sub

        ''' <summary>
        ''' An institution code field (KGY_KOD …) changed or was left: a pick "code - name" is split
        ''' into the code and the name field (the field's name with KOD → NEV); a nine-character code
        ''' gets its name from INTEZMENYEK ("institution,  department"). An unknown code (or, when
        ''' verifying, a code that is not nine characters) is reported and both fields are cleared.
        ''' </summary>
        ''' <param name="panel">The panel of the field.</param>
        ''' <param name="target">The code field.</param>
        ''' <param name="verify">The field was left (check it whatever its length).</param>
        Public Sub ProcessTextBoxINT(panel As nedFormPanel, target As Control, verify As Boolean)
            If panel Is Nothing OrElse target Is Nothing OrElse DBConn Is Nothing Then Return
            Dim nameField = target.Name.Replace("KOD", "NEV")
            Dim s = target.Text
            If Mid(s, 10, 3) = " - " Then
                panel.SetControlValue(nameField, Mid(s, 13))
                target.Text = Mid(s, 1, 9)
                Return
            End If
            If s = "" OrElse Not verify AndAlso s.Length < 9 Then Return
            Dim n = If(s.Length = 9, DBConn.DBClient.RunParametricScalar("SELECT INTEZMENY + ',  ' + KGY_NEV FROM INTEZMENYEK WHERE KGY_KOD=@K", "@K", s), Nothing)
            If n IsNot Nothing AndAlso Not IsDBNull(n) Then
                panel.SetControlValue(nameField, n)
            Else
                ShowWarrning("Intézmény kód hiba", "A beírt intézmény kód hibás!", panel.FindForm())
                panel.SetControlValue(nameField, "")
                target.Text = ""
            End If
        End Sub

        ''' <summary>
        ''' The items of a document field's context menu: for a diagnosis field (DIAG…, …BNO…)
        ''' the patient's chronic diseases ("BNO - name"), for any other field the values of the
        ''' dictionary named after it.
        ''' </summary>
        ''' <param name="refer">The field's name.</param>
        ''' <param name="root">The patient.</param>
        ''' <param name="title">Returns the menu's title.</param>
        Public Function ContextMenus(refer As String, root As Long, ByRef title As String) As List(Of String)
            If DBConn Is Nothing OrElse String.IsNullOrEmpty(refer) Then Return Nothing
            If refer.StartsWith("DIAG") OrElse refer.Contains("BNO") Then
                title = "Krónikus betegségek"
                Return Person.GetKronbetegsList(root)
            End If
            title = refer
            Return DBConn.DBClient.RunSqlToList($"SELECT Value FROM {ListTable(refer)} WHERE Name=@N AND Value IS NOT NULL ORDER BY Value", "@N", refer)
        End Function

#End Region

        ''' <summary>
        ''' Handler of the windows' SearchForPatient event: opens the patient finder. The chosen
        ''' patient's root goes back in the event's Id (Content: the patient, Cancel when none was
        ''' chosen) and in <see cref="TempRef"/>.
        ''' </summary>
        Public Sub PatientSearch(sender As Object, e As EventArgs)
            If AppForms.BetegKereso Is Nothing Then AppForms.BetegKereso = New Betegkereso
            Dim id = CLng(AppForms.BetegKereso.ShowDlg(False))
            If id > 0 Then TempRef = id
            Dim ne = TryCast(e, nedEventArgs)
            If ne Is Nothing Then Return
            ne.Id = Math.Max(id, 0)
            ne.Cancel = id <= 0
            If id > 0 Then ne.Content = Person.GetPerson(id, True)
        End Sub

    End Class

End Namespace
