' Handles actions on the patient panels: picking an F2 popup list for the current field and panel,
' building daily journal sequence numbers from a stored counter, adding and deleting vaccination
' entries, and opening and saving prescriptions. All of one patient's vaccinations sit as an XML
' list inside a single Data record. Adding and deleting both read that XML (using LargeXML when
' XML is empty), edit it as a DataTable, write it back and reload the "_OLTASOK" list view.
' UjGyszer hooks SaveRecept and the BNO key handlers onto the prescription form only while
' ShowRecept runs. Option Strict Off lets untyped DataRow values be compared with strings through
' late binding.
Option Strict Off

Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Nucleus.Common
Imports DM = telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports telroZo.Nucleus.nedRecept
Imports NucleusApplication = telroZo.Nucleus.NucleusApplication

Partial Public Class NucleusCO

    ''' <summary>
    ''' Picks a list key from e.Source, or from e.Message for the three macro messages, and loads
    ''' the rows into dt. A non-empty dt is shown in a popup with callback CB, and an empty or
    ''' missing one is handed to F1Lists. The "KGY_KOD" case opens an institution search popup
    ''' instead and returns at once.
    ''' </summary>
    Private Sub F2Lists(ByVal tPanel As nedFormPanel, ByVal tForm As Object, e As oEventArgs)

        Dim dt As List(Of String) = Nothing
        ' mode is never assigned, so ShowPopup receives the enum's default value.
        Dim mode As nedPopup.ListMode
        ' This is the default callback for the popup; the three macro cases replace it with
        ' MacroFunctions.ProcessMakro.
        Dim CB As New EventHandler(AddressOf NucleusApp.F2PopupCallback)
        Dim s As String = e.Source

        ' The macro messages override the source so that the Select Case below can match them.
        If e.Message = "TorzsLapMakrok" Or e.Message = "VizsLapMakrok" Or e.Message = "AlkLapMakrok" Then s = e.Message

        ' BNO fields on panels named "Tovabbkuld…", ORVOSIVELEMENY or TAPPENZNAPLO get the short
        ' option list under "BNO_V" instead of the full BNO table.
        If (s = "BNO" Or s = "BNO_NEV") And (tPanel.Name.StartsWith("Tovabbkuld") Or tPanel.Name = "ORVOSIVELEMENY" Or tPanel.Name = "TAPPENZNAPLO") Then
            s = "BNO_V"
        End If


        Select Case s
            Case "INTEZMENY"
                dt = NucleusApp.DBConn.RunSqlToList("SELECT DISTINCT MEGYE FROM INTEZMENYEK ORDER BY MEGYE")
            Case "VIZSGALATOK"
                dt = NucleusApp.DBConn.RunSqlToList("SELECT Value FROM Lists WHERE Name='VIZSGALATOK_2' ORDER BY Value")
            Case "FOGL_MEGBET"
                ' Only rows with a single-character FOGLBET_KOD are offered, each shown as "code -
                ' name".
                dt = NucleusApp.DBConn.RunSqlToList("SELECT FOGLBET_KOD + ' - ' + FOGLMEGBET AS FBET FROM FOGLMEGBET WHERE LEN(FOGLBET_KOD)=1 ORDER BY FOGLBET_KOD")
            Case "BNO", "BNO_NEV"
                dt = NucleusApp.DBConn.RunSqlToList("SELECT BNO + ' - ' + NEV FROM BNO WHERE JEL='FCS' ORDER BY BNO")
            Case "BNO_V"
                ' ORVOSIVELEMENY reads the ExtBNOOpciok options, while the other redirected panels
                ' read BNOOpciok.
                If tPanel.Name = "ORVOSIVELEMENY" Then
                    dt = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='ExtBNOOpciok' ORDER BY Code")
                Else
                    dt = NucleusApp.DBConn.RunSqlToList("SELECT Code FROM Lists WHERE Name='BNOOpciok' ORDER BY Code")
                End If
            Case "TorzsLapMakrok"
                ' The argument picks the macro set: "1", "2" or "3" for the three sheet kinds.
                dt = CreateMakroList("1")
                CB = AddressOf MacroFunctions.ProcessMakro
            Case "VizsLapMakrok"
                dt = CreateMakroList("2")
                CB = AddressOf MacroFunctions.ProcessMakro
            Case "AlkLapMakrok"
                dt = CreateMakroList("3")
                CB = AddressOf MacroFunctions.ProcessMakro
            Case "KGY_KOD"

                ' The searcher is seeded with the provider's county and "JAR". Returning right
                ' after the popup skips both the list popup and the F1Lists fallback.
                Dim K1 = New IntezmenyKereso(e.Target, NucleusApp.SzolgaltatoAdatok.Megye, "JAR")

                NucleusApplication.ShowPopup(K1, e.Target)
                Return
            Case Else
                'ha a dictionary nem duplázódó elemeket tartalmaz, akkor nem kell popupot feldobni
                If CStr(NucleusApp.DBConn.RunScalarQry("SELECT ListType FROM LISTS WHERE Name='" & Replace(s, "'", "''") & "'")) = "TwoLevel" Then
                    Dim Distinct As Boolean = True
                    ' Distinct is always True, so this query always runs for TwoLevel lists.
                    If Distinct Then
                        dt = NucleusApp.DBConn.RunSqlToList("SELECT Distinct Code FROM LISTS WHERE Name='" & Replace(s, "'", "''") & "' ORDER BY Code")
                    End If
                End If
        End Select

        If dt IsNot Nothing AndAlso dt.Count > 0 Then
            ' The popup receives the list key with "_P" appended, so "BNO" becomes "BNO_P".
            s = s & "_P"
            NucleusApplication.ShowPopup(mode, dt, s, e.Target, nedPopup.SelectionAction.SelectValue, CB)
            ' dt is emptied only after ShowPopup has returned.
            dt.Clear()
        Else
            F1Lists(tPanel, tForm, e)
        End If

    End Sub

    ''' <summary>
    ''' Makes sure a Series row named NaploKey exists with counter 0, then takes the next number
    ''' from GetNewSerieNum. The result is "0", the key's last four characters, "1", then the
    ''' counter padded to three digits. For a key ending in "0315" and CC = 7 this gives "0" &amp;
    ''' "0315" &amp; "1" &amp; "007" = "003151007". Counters above 999 keep only their last three
    ''' digits.
    ''' </summary>
    Private Function NewNaploSorszam(ByVal NaploKey As String) As String

        If NucleusApp.DBConn.RunScalarQry($"SELECT 1 FROM Series WHERE SerieName='{Replace(NaploKey, "'", "''")}'") Is Nothing Then
            NucleusApp.DBConn.RunSqlCmd($"INSERT INTO Series (SerieName, Counter) Values('{Replace(NaploKey, "'", "''")}',0)")
        End If

        Dim CC As Integer = NucleusApp.DBConn.GetNewSerieNum(NaploKey)
        ' A counter that is zero or negative yields Nothing rather than a number.
        If CC > 0 Then
            Return "0" & Microsoft.VisualBasic.Strings.Right(NaploKey, 4) & "1" & Microsoft.VisualBasic.Strings.Right("00" & CC, 3)
        Else
            Return Nothing
        End If
    End Function

    Private Function NewNaploSorszam() As String
        ' The key is today's date, so each day gets its own Series row, and numbering begins again
        ' from 0 on the first call of each day.
        Dim NaploKey As String = Today.ToString("yyyyMMdd")
        Return NewNaploSorszam(NaploKey)
    End Function

    Private Sub BetegNaptar(Root As Long)

        ' Opens the calendar for patient Root modally and disposes it once the dialog closes.
        Dim CalendarForm = New BetegCalendar(Root, Nothing)
        CalendarForm.ShowDialog()
        CalendarForm.Dispose()
    End Sub

    Private Function GetEUCardNr(Root As Long) As String

        ' Returns the RecordKey of the patient's EUCard Data record.
        Dim RecKey As String = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey FROM Data WHERE RecordType='EUCard' AND Root={Root}"))

        Return RecKey
    End Function

    ''' <summary>
    ''' Removes the vaccination entry selected in "_OLTASOK" from its stored XML list. The whole
    ''' Data record is deleted when no entries remain. Only records whose Parent is 0 can be changed
    ''' here.
    ''' </summary>
    Private Sub TorlOltas(tPanel As nedFormPanel)

        Dim Oltasok As nedListView = DirectCast(tPanel.GetControl("_OLTASOK", False), nedListView)
        If Oltasok Is Nothing Then Return
        If Oltasok.SelectedItems.Count = 0 Then
            MsgBox("Nincs kiválasztotva oltás bejegyzés!", MsgBoxStyle.Exclamation, "Oltás törlése")
        Else
            ' The first column of the list view holds the Data record ID, and columns 1–3 hold the
            ' values used below to find the entry.
            Dim OltasID As Long = CLng(Oltasok.SelectedItems(0).SubItems(0).Text)
            Dim OT As Long = CLng(NucleusApp.DBConn.RunScalarQry($"SELECT Parent FROM Data WHERE ID={OltasID}"))
            If OT <> 0 Then
                MsgBox("Ezt a bejegyzést innét nem törölheti!", MsgBoxStyle.Exclamation, "Oltás törlése")
                Exit Sub
            End If
            If MsgBox("Biztos, hogy törli a bejegyzést?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM Data WHERE ID={OltasID}")
                If DT IsNot Nothing Then
                    Dim XMLDATA As String
                    ' The entries live in XML, or in LargeXML when XML is empty.
                    If DT.Rows(0).Item("XML") = "" Then
                        XMLDATA = CStr(DT.Rows(0).Item("LargeXML"))
                    Else
                        XMLDATA = CStr(DT.Rows(0).Item("XML"))
                    End If

                    Dim Napok As DataTable
                    Napok = XmlFunctions.GetXMLAllListItems(XMLDATA, "OLTASOK")
                    If Napok IsNot Nothing Then

                        For i As Integer = 0 To Napok.Rows.Count - 1
                            ' An entry matches on date, vaccine and OLT_A_SZ together. Only the
                            ' first match is removed, so an identical duplicate stays in the list.
                            If Napok.Rows(i).Item("DATUM") = Oltasok.SelectedItems(0).SubItems(1).Text And Napok.Rows(i).Item("Oltóanyag") = Oltasok.SelectedItems(0).SubItems(2).Text And Napok.Rows(i).Item("OLT_A_SZ") = Oltasok.SelectedItems(0).SubItems(3).Text Then
                                Napok.Rows.RemoveAt(i)
                                Exit For
                            End If
                        Next

                        ' Removing the last entry deletes the record. Otherwise the record is
                        ' rewritten with its ID, type, version, key, root and parent unchanged.
                        If Napok.Rows.Count = 0 Then
                            DataModel.Data.Delete(OltasID)
                        Else

                            XMLDATA = XmlFunctions.CreateXMLListFromDataTable(Napok, "OLTASOK")
                            NucleusApp.DBConn.RunSqlUpdtRecord(CLng(DT.Rows(0).Item("ID")), CStr(DT.Rows(0).Item("RecordType")), CInt(DT.Rows(0).Item("Version")), CStr(DT.Rows(0).Item("RecordKey")), CLng(DT.Rows(0).Item("Root")), CLng(DT.Rows(0).Item("Parent")), XMLDATA)
                        End If

                        Dim tForm As nedForm = DirectCast(tPanel.FindForm, nedForm)
                        ' The list is rebuilt from the database, newest date first, so it shows
                        ' what was actually stored.
                        tPanel.PopulateListview("_OLTASOK", NucleusApplication.CreateOltasokList(tForm.ExtraID), "[Dátum] Desc")

                        Napok.Clear()
                        Napok.Dispose()
                    End If
                    DT.Clear()
                    DT.Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' When the dialog closes with OK, appends one entry to the patient's Oltasok record (Root =
    ''' ExtraID, Parent = 0). The record is created first if none exists.
    ''' </summary>
    Private Sub UjOltas(tPanel As nedFormPanel)

        Dim d As New PanelDialog("Új oltás bejegyzés", "UjOltas", 0, New EventHandler(AddressOf CallBack), True, NucleusApp.GUI.KartScale, NucleusApp.GUI.DPIScale)
        If d.ShowDialog() = DialogResult.OK Then
            Dim tForm As nedForm = DirectCast(tPanel.FindForm, nedForm)

            Dim OID As Long = CLng(NucleusApp.DBConn.RunScalarQry($"SELECT ID FROM Data WHERE Root={tForm.ExtraID} AND RecordType='Oltasok' AND Parent=0"))
            Dim DT As DataTable = NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM Data WHERE ID={OID}")

            Dim XMLDATA As String
            Dim IsNew As Boolean = False
            Dim Napok As New DataTable

            ' With no stored record, an empty table is built. Its columns must follow the order of
            ' the Rows.Add call below.
            If DT Is Nothing Then
                DT = New DataTable

                Napok.Columns.Add("DATUM", GetType(String))
                Napok.Columns.Add("Oltóanyag", GetType(String))
                Napok.Columns.Add("OLT_A_SZ", GetType(String))
                Napok.Columns.Add("Megjegyzés", GetType(String))
                IsNew = True
            Else
                If DT.Rows(0).Item("XML") = "" Then
                    XMLDATA = CStr(DT.Rows(0).Item("LargeXML"))
                Else
                    XMLDATA = CStr(DT.Rows(0).Item("XML"))
                End If
                Napok = XmlFunctions.GetXMLAllListItems(XMLDATA, "OLTASOK")
            End If
            Dim P = d.GetDialogPanel

            ' The MEGJEGYZ control fills the "Megjegyzés" column.
            Napok.Rows.Add(P.GetControlValue("DATUM"), P.GetControlValue("Oltóanyag"), P.GetControlValue("OLT_A_SZ"), P.GetControlValue("MEGJEGYZ"))

            XMLDATA = XmlFunctions.CreateXMLListFromDataTable(Napok, "OLTASOK")

            If IsNew Then
                ' A new record is stored with type "Oltasok", version 1, key "Oltások", root
                ' ExtraID and parent 0. This matches the lookup above, so later additions find
                ' this record again.
                NucleusApp.DBConn.RunSqlAddRecord("Oltasok", 1, "Oltások", tForm.ExtraID, 0, XMLDATA)
            Else
                NucleusApp.DBConn.RunSqlUpdtRecord(CLng(DT.Rows(0).Item("ID")), CStr(DT.Rows(0).Item("RecordType")), CInt(DT.Rows(0).Item("Version")), CStr(DT.Rows(0).Item("RecordKey")), CLng(DT.Rows(0).Item("Root")), CLng(DT.Rows(0).Item("Parent")), XMLDATA)
            End If
            tPanel.PopulateListview("_OLTASOK", NucleusApplication.CreateOltasokList(tForm.ExtraID), "[Dátum] Desc")

            Napok.Clear()
            Napok.Dispose()
            DT.Clear()
            DT.Dispose()
        End If
        ' The dialog is disposed whether or not OK was chosen.
        d.Dispose()
    End Sub

    Private Sub UjGyszer(tPanel As nedFormPanel, RCPType As String)
        Dim tForm As nedForm = DirectCast(tPanel.FindForm, nedForm)
        Dim NaploKey As String = tForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
        ' A journal number starting with "_" marks a visit sheet that has not been saved yet, so
        ' no prescription can be written for it.
        If NaploKey.StartsWith("_") Then
            MsgBox("A gyógyszerek felírása előtt a vizsgálati lapot el kell menteni!", MsgBoxStyle.Exclamation, "Gyógyszerek felírása")
            Exit Sub
        End If
        Dim P As DM.Person = DirectCast(tForm.Content(), VizsgalatiLap).PersonalData
        Dim Recept As New nedRecept(0, tForm.ExtraID, tForm.RecID, Nothing, Nothing, Today.ToString("yyyyMMdd"), NaploKey, NucleusApp.PuphaDBDate)
        Recept.RCPT_TYPE = RCPType
        Recept.SetHeader(P, "1")

        Dim NRF = New nedReceptForm("Új gyógyszer felírása", NucleusApp.GUI.DPIScale, True, Recept, DirectCast(tPanel.FindForm, nedForm), True)

        ' For type "T", the BNO is taken from the first diagnosis row whose fourth column starts
        ' with "0", using that row's third column.
        If RCPType = "T" Then
            Dim NL As nedListView = DirectCast(tForm.FindPanel("ORVOSIVELEMENY").GetControl("DIAGNOZIS", False), nedListView)
            For Each i As ListViewItem In NL.Items
                If i.SubItems(3).Text <> "" Then
                    If i.SubItems(3).Text.StartsWith("0") Then
                        Recept.BNO = i.SubItems(2).Text
                        Exit For
                    End If
                End If
            Next
        End If

        NRF.PopulateData()
        ' The handlers are attached just before ShowRecept and detached right after it, so saving
        ' and BNO lookups are live only while the form is shown.
        AddHandler NRF.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
        AddHandler NRF.BNO_F1Pressed, AddressOf BNO_F1
        AddHandler NRF.BNO_F2Pressed, AddressOf Recept_BNO_F2
        AddHandler NRF.Save, AddressOf SaveRecept

        NRF.ShowRecept()

        ' After the prescription form closes, the drug search form's prescription button is hidden
        ' and its target text box is cleared.
        If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
            DirectCast(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).B_Receptre.Visible = False
            DirectCast(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).TargetTB = Nothing
        End If

        RemoveHandler NRF.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
        RemoveHandler NRF.BNO_F1Pressed, AddressOf BNO_F1
        RemoveHandler NRF.BNO_F2Pressed, AddressOf Recept_BNO_F2
        RemoveHandler NRF.Save, AddressOf SaveRecept

        NRF.Dispose()
    End Sub

    ''' <summary>
    ''' Saves the prescription behind the form that raised the event. It inserts when RecordID is
    ''' not positive and otherwise updates, but only if the XML changed. It then keeps the
    ''' prescription tables, the calendar event and the caller's medication lists in step with the
    ''' saved data.
    ''' </summary>
    Private Sub SaveRecept(sender As Object, e As EventArgs)

        Dim RF As nedReceptForm = DirectCast(DirectCast(sender, Control).FindForm, nedReceptForm)
        Dim R As String
        Dim MAG As String
        ' A magistral preparation without GYSECDE has its formula saved first, and a non-empty
        ' result replaces MAGISZT_NEV.
        If RF.Recept.TTT = nedRecept.MagisztralisTTT AndAlso RF.Recept.GYSECDE Is Nothing Then
            MAG = SaveMagisztr(RF.Recept.MAGISZT_NEV, RF.Recept.MAGISTR)
            If MAG <> "" Then
                RF.Recept.MAGISZT_NEV = MAG
            End If
        End If

        If RF.Recept.RecordID > 0 Then
            R = RF.Recept.CreateXML
            ' Nothing is written when the regenerated XML equals the stored DataXML. When it
            ' differs, the old entries for the record are removed before the update.
            If RF.Recept.DataXML <> R Then

                Dim s As Date = Gyogyszereles.TorolGyogyszFelir(RF.Recept.RecordID, RF.Recept.RecordRoot, RF.Recept.RecordParent)
                If NucleusApp.DBConn.RunSqlUpdtRecord(RF.Recept.RecordID, "Recept", 1, RF.Recept.CreateKey, RF.Recept.RecordRoot, RF.Recept.RecordParent, R) > 0 Then
                    RF.Recept.DataXML = R

                    If RF.Recept.RCPT_TYPE = "A" Then
                        ' For type "A", only the Nap value of rows with Status 0 is changed.
                        NucleusApp.DBConn.RunSqlCmd($"UPDATE Receptek SET Nap={RF.Recept.ELLATOTT_NAPOK.ToString()} WHERE RecordID={RF.Recept.RecordID.ToString} AND Status=0")
                    Else

                        ' Other types get a new coverage date and a new entry built from the
                        ' updated data.
                        s = Gyogyszereles.GetEllatottsag(RF.Recept.RecordRoot, RF.Recept.TTT)

                        Gyogyszereles.UjGyogyszFelir(True, RF.Recept.RecordID, RF.Recept.RecordRoot, RF.Recept.RecordParent, "T", RF.Recept.TTT, s, RF.Recept.ELLATOTT_NAPOK, RF.Recept.AR50K)

                    End If
                    MsgBox("A recept megváltozott tartalma elmentésre került.", MsgBoxStyle.Information, "Gyógyszer felírás")
                End If
            End If
        Else
            RF.Recept.DataXML = RF.Recept.CreateXML
            ' The new ID is stored in RecordID, so a second Save on the same form updates this
            ' record instead of inserting another one.
            Dim n As Integer = CInt(NucleusApp.DBConn.RunSqlAddRecord("Recept", 1, RF.Recept.CreateKey, RF.Recept.RecordRoot, RF.Recept.RecordParent, RF.Recept.DataXML))
            RF.Recept.RecordID = n

            If n > 0 Then
                If RF.Recept.RCPT_TYPE = "A" Then
                    Gyogyszereles.UjAllGyogyszer(n, RF.Recept.RecordRoot, RF.Recept.RecordParent, RF.Recept.ELLATOTT_NAPOK, Nothing)
                Else
                    Dim s As Date = Gyogyszereles.GetEllatottsag(RF.Recept.RecordRoot, RF.Recept.TTT)
                    Gyogyszereles.UjGyogyszFelir(True, n, RF.Recept.RecordRoot, RF.Recept.RecordParent, "T", RF.Recept.TTT, s, RF.Recept.ELLATOTT_NAPOK, RF.Recept.AR50K)

                End If
                ' The confirmation appears only when AskOnSave is set.
                If NucleusApp.AppConfig.AskOnSave Then
                    MsgBox("A recept tartalma elmentésre került.", MsgBoxStyle.Information, "Gyógyszer felírás")
                End If
            End If
        End If

        If RF.Recept.EXML IsNot Nothing Then
            RF.Recept.SaveEXml(RF.Recept.RecordID)
        End If

        ' A JAVERV in yyyyMMdd form adds or updates a "G" calendar event keyed by the record ID.
        ' Its text is the patient's SzemAdatok key plus the drug name. An empty JAVERV deletes the
        ' event, and a value that cannot be parsed leaves the calendar unchanged.
        If RF.Recept.JAVERV <> "" Then
            Dim JV As Date
            Dim Leiras As String
            If Date.TryParseExact(RF.Recept.JAVERV, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, JV) = True Then
                Leiras = CStr(NucleusApp.DBConn.RunScalarQry($"SELECT RecordKey From Data WHERE RecordType='SzemAdatok' AND Root={RF.Recept.RecordRoot}")) & ", gyógysz. javaslat lejár: " & RF.Recept.GYOGYSZER_NEV
                PraxisCalendar.AddOrUpdateCalendarEvent(JV, Leiras, "G", RF.Recept.RecordID, RF.Recept.RecordRoot, 0, False, True)
            End If
        Else
            PraxisCalendar.DelCalendarEventBySrc("G", RF.Recept.RecordID)
        End If

        ' Refreshes the caller's GYOGYSZERELES lists. Type "A" with Parent 0 passes 999999999, and
        ' any other parent is passed as it is.
        If RF.Caller IsNot Nothing Then
            Dim G = RF.Caller.FindPanel("GYOGYSZERELES")
            If G IsNot Nothing Then
                Dim GF As nedForm = DirectCast(G.FindForm, nedForm)
                If RF.Recept.RCPT_TYPE = "A" Then
                    If RF.Recept.RecordParent = 0 Then
                        UpdateAllGyogyszerList(DirectCast(GF.Content, VizsgalatiLap), 999999999)
                    Else
                        UpdateAllGyogyszerList(DirectCast(GF.Content, VizsgalatiLap), RF.Recept.RecordParent)
                    End If
                Else
                    UpdateAkutGyogyszerList(DirectCast(GF.Content, VizsgalatiLap))
                End If
            End If
        End If

    End Sub
End Class
