' Loads stored records into form panels, builds lookup tables of a root record's child records,
' switches the active care provider, and drives the prescription and fitness-examination workflows
' of this partial class. Records live in the Data table: each has an ID, a Root and Parent link, a
' RecordType, a RecordKey and XML content, and most helpers select by Root plus RecordType. The
' two panel openers first offer to save pending edits, then reinitialize and repopulate the panel
' from one Data row. Prescription printing, opening and deletion go through ReceptPrintQueue,
' nedRecept and Gyogyszereles, and then refresh the form's medication lists. Starting a fitness
' examination checks the user's level and today's existing forms before launching and filling a
' new form.
Imports System.Convert
Imports telroZo.Common.nedForms
Imports telroZo.Common.Models
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept
Imports NucleusApplication = telroZo.Nucleus.NucleusApplication

Partial Public Class NucleusCO

    ''' <summary>
    ''' Shows Data record RecID in the MUNKAHELY_INFO panel. If the panel is missing, nothing is
    ''' shown and no prompt appears.
    ''' </summary>
    Private Sub OpenUzegysInfo(oForm As nedForm, RecID As Long)

        Dim Panel As nedFormPanel = oForm.FindPanel("MUNKAHELY_INFO")
        Dim datBal As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & RecID)

        If Not Panel Is Nothing Then

            ' The save prompt appears only when the panel is visible, has unsaved changes and
            ' holds a stored record (RecordID > 0). It comes before ReInitialize, so the user can
            ' keep edits to the previous record before the panel is reset. And does not
            ' short-circuit, so all three properties are read.
            If Panel.Visible And Panel.HasChanged And Panel.RecordID > 0 Then
                If MsgBox("A szerkesztés alatt álló üzemegység adatai megváltoztak." & vbNewLine _
                          & "El kívánja menteni a megváltozott adatokat?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                    Panel.SavePanel()
                End If
            End If

            Panel.ReInitialize()
            If Not datBal Is Nothing Then
                Dim XML As String
                Dim DataRow As DataRow = datBal.Rows(0)

                ' An empty XML column means the content is kept in LargeXML. A row with XML "" is
                ' therefore populated from LargeXML, and any other row from XML.
                If DataRow.Item("XML") = "" Then
                    XML = CType(DataRow.Item("LargeXML"), String)
                Else
                    XML = CType(DataRow.Item("XML"), String)
                End If
                Panel.PopulatePanel(CType(DataRow.Item("RecordType"), String),
                                    CType(DataRow.Item("Version"), Integer),
                                    CType(DataRow.Item("ID"), Long),
                                    CType(DataRow.Item("RecordKey"), String),
                                    CType(DataRow.Item("Root"), Long),
                                    CType(DataRow.Item("Parent"), Long),
                                    XML)

            End If
            oForm.HideControl("MUNKAHELY_INFO", False)
        End If

    End Sub

    ''' <summary>
    ''' Works the same way as the workplace-unit opener, but for the MUNKAKOR_INFO panel and its own
    ''' prompt text.
    ''' </summary>
    Private Sub OpenMkorInfo(oForm As nedForm, RecID As Long)

        Dim Panel As nedFormPanel = oForm.FindPanel("MUNKAKOR_INFO")
        Dim datBal As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & RecID)

        If Not Panel Is Nothing Then

            If Panel.Visible And Panel.HasChanged And Panel.RecordID > 0 Then
                If MsgBox("A szerkesztés alatt álló munkakör adatai megváltoztak." & vbNewLine _
                          & "El kívánja menteni a megváltozott adatokat?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                    Panel.SavePanel()
                End If
            End If

            Panel.ReInitialize()
            If Not datBal Is Nothing Then
                Dim XML As String
                Dim DataRow As DataRow = datBal.Rows(0)

                If DataRow.Item("XML") = "" Then
                    XML = CType(DataRow.Item("LargeXML"), String)
                Else
                    XML = CType(DataRow.Item("XML"), String)
                End If
                Panel.PopulatePanel(CType(DataRow.Item("RecordType"), String),
                                    CType(DataRow.Item("Version"), Integer),
                                    CType(DataRow.Item("ID"), Long),
                                    CType(DataRow.Item("RecordKey"), String),
                                    CType(DataRow.Item("Root"), Long),
                                    CType(DataRow.Item("Parent"), Long),
                                    XML)

            End If
            oForm.HideControl("MUNKAKOR_INFO", False)
        End If

    End Sub

    ''' <summary>
    ''' Builds a two-column string table (ID, Neve) of the Munkakor records under Root, sorted by
    ''' RecordKey, with Neve holding the RecordKey. If the query yields Nothing, the result has no
    ''' columns and no rows.
    ''' </summary>
    Private Function CreateMunkakorList(Root As Long) As DataTable

        Dim datMKor As New DataTable
        Dim datBal As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID, RecordKey FROM Data WHERE Root = " & Root & " AND RecordType='Munkakor' ORDER BY RecordKey")
        Dim ID As String
        Dim MKor As String

        If Not datBal Is Nothing Then
            datMKor.Columns.Add("ID", GetType(String))
            datMKor.Columns.Add("Neve", GetType(String))

            For Each DRT As DataRow In datBal.Rows
                ID = DRT.Item("ID").ToString
                MKor = DRT.Item("RecordKey").ToString
                datMKor.Rows.Add({ID, MKor})
            Next

            ' Only string copies are kept in the result, so the query table is cleared and
            ' disposed once the loop finishes.
            datBal.Clear()
            datBal.Dispose()
        End If

        Return datMKor

    End Function

    ''' <summary>
    ''' Switches the active provider ("rendelés") among the Szolgltato records. With no panel, the
    ''' switch applies to the whole application. With a panel, it applies only to that panel and the
    ''' record of its form. Both paths then resync EESZT and the title bar.
    ''' </summary>
    Private Sub RendelesValtas(panel As nedFormPanel)
        Dim xmlList As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT XML FROM Data WHERE RecordType='Szolgltato'")

        ' With no provider records at all, nothing changes, including the title.
        If xmlList.Count = 0 Then
            Return
        End If

        Dim displayList(xmlList.Count - 1) As String
        Dim selected As Integer

        For i As Integer = 0 To displayList.Length - 1
            ' Each entry reads the Azonosito, Rendeles, Telepules and Cimsor attributes of the
            ' Record element and formats them as "{0} - {1} ({2}, {3})". Index i of displayList
            ' matches index i of xmlList, and later steps rely on this.
            displayList(i) = XmlFunctions.GetXMLAttributesFormatted(xmlList(i), "Record", "{0} - {1} ({2}, {3})", {"Azonosito", "Rendeles", "Telepules", "Cimsor"})
        Next

        If xmlList.Count > 1 Then
            ' The dialog result is used as a one-based position. A result of 0 is mapped to the
            ' first entry, so a choice is always made. With only one provider, that provider is
            ' taken without asking.
            selected = New ValasztasDlg().ShowDialog("Válasszon rendelést", NucleusApp.GUI.DPIScale, displayList)

            If selected = 0 Then
                selected = 1
            End If
        Else
            selected = 1
        End If

        ' The first nine characters of the chosen display text, which begins with Azonosito, serve
        ' as the RecordKey for looking up the provider's Version. For example, text starting
        ' "123456789 - " gives the key "123456789". Apostrophes are doubled for the SQL literal.
        Dim version As Integer = CInt(NucleusApp.DBConn.RunScalarQry(String.Format("SELECT Version FROM Data WHERE RecordType='Szolgltato' And Recordkey='{0}'", displayList(selected - 1).Substring(0, 9).Replace("'", "''"))))

        ' The global switch stores the version as the user's Praxis and rebuilds SzolgaltatoAdatok
        ' from the chosen XML, with Megye from config. It also closes an open Szamlak form and
        ' cancels the NAV online tasks.
        If panel Is Nothing Then
            NucleusApp.LoggedInUser.Praxis = version

            NucleusApp.SzolgaltatoAdatok = New Szolgaltato(NucleusApp.LoggedInUser.Praxis, xmlList(selected - 1)) With {
                .Megye = NucleusApp.DBConn.GetConfig("Megye")}

            If NucleusApp.AppForms.Szamlak IsNot Nothing Then
                NucleusApp.AppForms.Szamlak.Close()
            End If

            NucleusApp.CancelNAVOnlineTasks()
        Else
            ' In the panel path, the version goes into the panel's Tag and _RENDELES shows
            ' GetEuSzolg(version). KARTONOK is updated only when the form already has a stored
            ' record (RecID > 0).
            panel.Tag = version

            panel.SetControlValue("_RENDELES", NucleusApp.GetEuSzolg(version))

            Dim karton As nedForm = panel.FindForm()
            Dim kartonId = karton.RecID

            If kartonId > 0 Then
                NucleusApp.DBConn.RunSqlCmd(String.Format("UPDATE KARTONOK SET EXTRAID={0} WHERE RECORDID={1}", version, kartonId))
            End If
        End If

        ' The check uses SzolgaltatoAdatok, which the panel path leaves unchanged. If the EESZT
        ' provider differs from "E" followed by OTHAzon, the session object is dropped, and EESZT
        ' is disabled in the menu when the provider has no OTH identifier. On a match, only the
        ' unit is switched to the provider's Azonosito.
        If Not EESZT Is Nothing Then
            If "E" & NucleusApp.SzolgaltatoAdatok.OTHAzon <> EESZT.Provider Then
                EESZT = Nothing

                If NucleusApp.SzolgaltatoAdatok.OTHAzon.Length = 0 Then
                    MainMenu.EnableEESZT(False)
                End If
            Else
                EESZT.SetNewUnit(NucleusApp.SzolgaltatoAdatok.Azonosito)
            End If
        End If

        ' The title reads "Nev  |  Azonosito", with two spaces on each side of the bar.
        MainMenu.SetPraxisTitle(String.Format("{0}  |  {1}", NucleusApp.SzolgaltatoAdatok.Nev, NucleusApp.SzolgaltatoAdatok.Azonosito), Drawing.Color.Empty)
    End Sub

    ''' <summary>
    ''' Works the same way as the job list builder, but for Uzemegyseg records under Root.
    ''' </summary>
    Private Function CreateUzemegysList(Root As Long) As DataTable

        Dim datUzemegys As New DataTable
        Dim datBal As DataTable = NucleusApp.DBConn.RunSqlToTable("SELECT ID, RecordKey FROM Data WHERE Root = " & Root & " AND RecordType='Uzemegyseg' ORDER BY RecordKey")
        Dim ID As String
        Dim Uzem As String

        If Not datBal Is Nothing Then
            datUzemegys.Columns.Add("ID", GetType(String))
            datUzemegys.Columns.Add("Neve", GetType(String))

            For Each DRT As DataRow In datBal.Rows
                ID = DRT.Item("ID").ToString
                Uzem = DRT.Item("RecordKey").ToString
                datUzemegys.Rows.Add({ID, Uzem})
            Next

            datBal.Clear()
            datBal.Dispose()
        End If

        Return datUzemegys
    End Function

    ''' <summary>
    ''' This reader and the next three follow one pattern: take the XML of the Data record with this
    ''' Root and RecordType, and return every item of the named list as a table.
    ''' </summary>
    Private Function GetExpozicioList(Root As Long) As DataTable
        Dim xml As String = NucleusApp.DBConn.GetDataXML($"Root={Root} AND RecordType='DolgExpoz'")

        Return XmlFunctions.GetXMLAllListItems(xml, "DolgExpoziciok")
    End Function

    Private Function GetKronbetegsList(Root As Long) As DataTable
        Dim xml As String = NucleusApp.DBConn.GetDataXML($"Root={Root} AND RecordType='KronBetegs'")

        Return XmlFunctions.GetXMLAllListItems(xml, "KRON_BETEGSEGEK")
    End Function

    Private Function GetKorbetegsList(Root As Long) As DataTable
        Dim xml As String = NucleusApp.DBConn.GetDataXML($"Root={Root} AND RecordType='KorBetegs'")

        Return XmlFunctions.GetXMLAllListItems(xml, "KOR_BETEGSEGEK")
    End Function

    Private Function GetRendszGyszerek(Root As Long) As DataTable
        Dim xml As String = NucleusApp.DBConn.GetDataXML($"Root={Root} AND RecordType='Gyogysz'")

        Return XmlFunctions.GetXMLAllListItems(xml, "GYSZEREK")
    End Function

    ''' <summary>
    ''' Both allergy lists come from the single Allergiak record of Root and are returned as one
    ''' table, with general allergies first and medication allergies after them.
    ''' </summary>
    Private Function GetAllergiakList(Root As Long) As DataTable
        Dim xml As String = NucleusApp.DBConn.GetDataXML($"Root={Root} AND RecordType='Allergiak'")
        Dim datAllerg = XmlFunctions.GetXMLAllListItems(xml, "ALT_ALLERGIAK")
        Dim datGysz = XmlFunctions.GetXMLAllListItems(xml, "GYOGYSZ_ALLERGIAK")

        If datAllerg.Columns.Count > 0 Then
            ' Both lists are given the same first column name so Merge appends the medication
            ' allergies into that column instead of adding a new one. A missing list is a table
            ' without columns: without the general list, the result is the medication list alone.
            datAllerg.Columns(0).ColumnName = "Allergia"

            If datGysz.Columns.Count > 0 Then
                datGysz.Columns(0).ColumnName = "Allergia"
                datAllerg.Merge(datGysz)
            End If
        Else
            datAllerg = datGysz
        End If

        Return datAllerg
    End Function

    ''' <summary>
    ''' When sending, EESZT must be usable (IsEESZTOK(True)) or nothing happens. Printing starts
    ''' only if the printer was prepared and PrintOrSendRecept succeeded, and only then are both
    ''' medication lists refreshed. The sender must be a nedFormPanel, because it is cast directly.
    ''' </summary>
    Private Sub PrintRecept(sender As Object, send As Boolean, print As Boolean)
        If send AndAlso Not IsEESZTOK(True) Then
            Return
        End If

        Dim rcptPrintQueue As ReceptPrintQueue = ReceptPrintQueue.RcptPrintQueue

        If rcptPrintQueue.PreparePrinter(NucleusApp.AppConfig.VPrinter.PrinterName, ReceptFormat, NucleusApp.AppConfig.VPrinter.Landscape,
                                               NucleusApp.AppConfig.BoldRecept, NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY,
                                               NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, NucleusApp.GlobalOptions.PrintKabszCopy, NucleusApp.ReceptHeader, 1) Then


            Dim oForm As nedForm = DirectCast(sender, nedFormPanel).FindForm()

            If EESZTFunctions.PrintOrSendRecept(oForm, rcptPrintQueue, OrvosAdatok.PecsetSzam, print, send, EESZT) Then
                rcptPrintQueue.StartPrinting()
                UpdateAllGyogyszerList(oForm.Content, oForm.RecID)
                UpdateAkutGyogyszerList(oForm.Content)
            End If
        End If
    End Sub

    ''' <summary>
    ''' When EGYSE is enabled, an RTF statement for the given root and parent is printed at once.
    ''' Otherwise the user picks a copy count, and the statement prints only after OK.
    ''' </summary>
    Private Sub PrintReceptNyilatkozat(root As Long, parent As Long)
        If NucleusApp.EGYSEEnabled Then
            ReceptPrintQueue.PrintRtfNyilatkozat(root, parent)
            Return
        End If

        Using f As New PrintQty()
            If f.ShowDialog() = DialogResult.OK Then
                ReceptPrintQueue.RcptPrintQueue.PrintNyilatkozat(NucleusApp.AppConfig.VPrinter.PrinterName, 2009, NucleusApp.AppConfig.VPrinter.Landscape,
                                                 NucleusApp.AppConfig.VPrinter.OffsetX, NucleusApp.AppConfig.VPrinter.OffsetY, NucleusApp.AppConfig.VPrinter.DoNotOverridePrinterPageSize, CInt(f.Quantity.Value))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The meaning of ID depends on sender. With a sender panel, ID is the recipe's Data record ID,
    ''' and Root, Parent and the log number come from the open form. Without a sender, ID is a
    ''' Receptek row ID, which is translated to its RecordID, and the other values are read from
    ''' Receptek. Masolat opens an editable copy as a new record.
    ''' </summary>
    Private Sub OpenRecept(sender As nedFormPanel, ID As Long, RCPType As String, Masolat As Boolean)
        Dim KartonForm As nedForm = Nothing

        Dim RcptRecordID As Long = ID

        If sender Is Nothing Then
            RcptRecordID = CLng(NucleusApp.DBConn.RunScalarQry("SELECT RecordID FROM Receptek WHERE ID=" & ID.ToString))
        End If

        Dim recXML As String = NucleusApp.DBConn.GetDataXML("ID=" & RcptRecordID)

        ' If the record has no XML, no form is opened.
        If recXML Is Nothing Then
            Return
        End If

        Dim Beteg As DataModel.Person
        Dim today As Boolean = False
        Dim Feliras As Date
        Dim Naplosszam As String
        Dim RootID As Long
        Dim ParentID As Long

        If Not sender Is Nothing Then
            KartonForm = DirectCast(sender.FindForm(), nedForm)
            ' Root is the form's ExtraID and Parent its RecID, and the log number comes from the
            ' BETEGFORGNAPLO panel.
            Naplosszam = KartonForm.GetControlValue("BETEGFORGNAPLO", "NAPLOSORSZAM")
            RootID = KartonForm.ExtraID
            ParentID = KartonForm.RecID
            If sender.Name = "ALL.GYOGYSZEREK" Then
                today = False
            End If
        Else
            ' Vals holds Root, Parent and the RecordKey of the parent Data row, in that order, and
            ' the RecordKey becomes the log number.
            Dim Vals = NucleusApp.DBConn.RunSqlToRow("SELECT R.Root, R.Parent,D.RecordKey FROM Receptek R INNER JOIN Data D On R.Parent=D.ID WHERE R.ID=" & ID.ToString)

            RootID = CLng(Vals(0))
            ParentID = CLng(Vals(1))
            Naplosszam = CStr(Vals(2))
        End If

        Beteg = DataModel.Person.GetPerson(RootID, True)

        ' A copy always gets record ID 0 and today's date, so it saves as a new recipe. An
        ' existing recipe stays editable only if it has not been printed or sent. Feliras is
        ' passed to HasPrintedOrSent, and its value is then formatted as yyyyMMdd for nedRecept.
        If Masolat Then
            today = True
            Feliras = Date.Today
            RcptRecordID = 0
        Else
            today = Not Gyogyszereles.HasPrintedOrSent(RcptRecordID, Feliras)
        End If

        Dim DBRecept As New nedRecept(RcptRecordID, RootID, ParentID, Nothing, recXML, Feliras.ToString("yyyyMMdd"), Naplosszam, NucleusApp.PuphaDBDate) With {.RCPT_TYPE = RCPType}

        If today Then
            ' The patient header is refilled only for an editable recipe. A printed one keeps its
            ' stored header.
            DBRecept.SetHeader(Beteg, "1")
        End If

        Dim DBReceptForm As New nedReceptForm("Gyógyszer felírása", NucleusApp.GUI.DPIScale, today, DBRecept, KartonForm, True)

        ' The drug name is refreshed from the database only for an editable recipe with a TTT code
        ' that is not the magisterial one.
        If today AndAlso DBRecept.TTT <> "" AndAlso DBRecept.TTT <> nedRecept.MagisztralisTTT Then DBRecept.UpdateName(NucleusApp.DBConn.DBClient)

        DBReceptForm.PopulateData()

        ' The stamp number is the represented doctor's for user level 3, and otherwise the
        ' logged-in user's own.
        DBReceptForm.Recept.LoadGyogyszer(Not today,
                                          Nothing,
                                          True,
                                          IIf(NucleusApp.LoggedInUser.UserLevel = 3, NucleusApp.LoggedInUser.RepresentedOrvos, NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam),
                                          False)

        DBReceptForm.ShowWarnings()

        ' The handlers are attached just before ShowRecept and removed once it returns, before
        ' Dispose.
        AddHandler DBReceptForm.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
        AddHandler DBReceptForm.BNO_F2Pressed, AddressOf Recept_BNO_F2
        AddHandler DBReceptForm.Save, AddressOf SaveRecept

        DBReceptForm.ShowRecept()

        ' Afterwards the drug search window's B_Receptre button is hidden and its TargetTB is
        ' cleared.
        If NucleusApp.AppForms.GyogyszerKereso IsNot Nothing Then
            DirectCast(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).B_Receptre.Visible = False
            DirectCast(NucleusApp.AppForms.GyogyszerKereso, GyogyszerKereso).TargetTB = Nothing
        End If

        RemoveHandler DBReceptForm.GYSZ_FKeyPressed, AddressOf nedReceptForm.FKeyHandler
        RemoveHandler DBReceptForm.BNO_F2Pressed, AddressOf Recept_BNO_F2
        RemoveHandler DBReceptForm.Save, AddressOf SaveRecept

        DBReceptForm.Dispose()
    End Sub

    ''' <summary>
    ''' ID is the recipe record and GyvizID is the exam form's record. Printed or sent recipes are
    ''' refused. A confirmed delete removes the prescription from the exam, then either deletes the
    ''' recipe entirely or ends its therapy, depending on remaining references.
    ''' </summary>
    Private Sub DelRecept(sender As Object, ID As Long, Feliras As String, RCPType As String)
        Dim nedF As nedForm = sender.FindForm
        Dim GyvizID As Long = nedF.RecID

        If Gyogyszereles.HasPrintedOrSent(ID, GyvizID) Then
            NucleusApplication.ShowError("Recept törlése", "A kiválasztott recept már nem törölhető, mert már ki lett nyomtatva vagy be lett küldve eReceptként!", nedF)

            Return
        End If

        If NucleusApplication.ShowYesNoQuestion("Recept törlése", "Biztos, hogy törölni akarja a kiválasztott receptet?", nedF) Then
            Gyogyszereles.TorolGyogyszFelir(ID, nedF.ExtraID, GyvizID)

            ' Only a recipe that nothing else references loses its Receptek rows, Data record and
            ' "RS" XmlData. A still-referenced type "A" recipe instead gets its therapy end set.
            If Not Gyogyszereles.HasAnyReference(ID) Then
                NucleusApp.DBConn.RunSqlCmd("DELETE FROM Receptek WHERE RecordID=" & ID.ToString)
                DataModel.Data.Delete(ID)
                DataModel.XmlData.Delete(NucleusApp.DBConn.DBClient, "RS", nedF.ExtraID, ID)
            ElseIf RCPType = "A" Then
                Gyogyszereles.SetTherapyEnd(ID, GyvizID)
            End If

            ' A type "A" recipe refreshes the all-medications list, and any other type refreshes
            ' the acute list.
            If RCPType = "A" Then
                UpdateAllGyogyszerList(DirectCast(nedF.Content, DataModel.Kartonok.VizsgalatiLap), GyvizID)
            Else
                UpdateAkutGyogyszerList(DirectCast(nedF.Content, DataModel.Kartonok.VizsgalatiLap))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Users above level 2 cannot start an examination. If one was already begun today, Yes opens
    ''' the latest, Cancel stops and No starts a new one. The new form is filled with the patient's
    ''' identifiers, allergies, medications, documents and history.
    ''' </summary>
    Friend Sub UjAlkalmassagiLap(ID As Long)

        If NucleusApp.LoggedInUser.UserLevel > 2 Then

            MsgBox("Asszisztensi belépéssel nem lehet új alkalmassági vizsgálatot kezdeni!",
                   MsgBoxStyle.Exclamation, "Alacsony jogosultsági szint")
            Exit Sub

        End If

        Dim DeAlkalmassagiKarton As Object
        ' Max returns DBNull when the patient has no Alkalmassagi form dated today, and any other
        ' result is the newest such RecordID.
        DeAlkalmassagiKarton = NucleusApp.DBConn.RunScalarQry("SELECT Max(RecordID) FROM Kartonok WHERE Type='Alkalmassagi' AND DateOpen='" _
                                                    & Today.ToString("yyyyMMdd") & "' AND ROOT=" & ID)

        If Not IsDBNull(DeAlkalmassagiKarton) Then

            Dim Valasz As MsgBoxResult
            Valasz = MsgBox("Ennek a betegnek ma már lett alkalmassági vizsgálat kezdve." _
                            & vbNewLine _
                            & "Megnyitja a beteg mai utolsó alkalmassági vizsgálati lapját, vagy új vizsgálati lapot kezd?" _
                            & vbNewLine & "(Igen: a mai utolsó karton megnyitása, Nem: új alkalmassági vizsgálati kezdése)",
                             MsgBoxStyle.YesNoCancel, "Új alkalmassági vizsgálat")

            If Valasz = MsgBoxResult.Yes Then

                OpenKarton(CType(DeAlkalmassagiKarton, Long))
                Exit Sub

            ElseIf Valasz = MsgBoxResult.Cancel Then
                Exit Sub
            End If

        End If

        Dim ra As New NucleusApplication.ConfigPar("Alkalmassagi")

        ' A version of 0 or less in the Alkalmassagi config means no form is launched.
        If ra.Version > 0 Then

            Dim AlkalmassagiKarton As nedForm

            AlkalmassagiKarton = NucleusApp.LaunchForm(ra.Resource, ra.Version, ID, 0, False)

            If Not AlkalmassagiKarton Is Nothing Then

                ' The content starts with record ID 0 for the patient ID, so it is not yet stored.
                Dim Karton As Object = New DataModel.Kartonok.Alkalmassagi(0, ID)
                AlkalmassagiKarton.Content = Karton
                Dim oForm As nedFormPanel

                oForm = AlkalmassagiKarton.FindPanel("BETEGFORGNAPLO")

                If Not oForm Is Nothing Then

                    ' Each identifier is the RecordKey of a Data row: the patient record itself,
                    ' then its SzemAdatok, Torzskart and Beosztas children.
                    Dim BETEGAZON As String = CType(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE ID=" & ID),
                                     String)
                    Dim BEGAZONOK As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID _
                                                            & " AND RecordType='SzemAdatok'"))
                    Dim TSZKAZON As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID _
                                                            & " AND RecordType='Torzskart'"))
                    Dim BEOSZTAZON As String = CStr(NucleusApp.DBConn.RunScalarQry("SELECT RecordKey FROM Data WHERE Root=" & ID _
                                                            & " AND RecordType='Beosztas'"))

                    Dim SZUL_IDO As String = XmlFunctions.GetXMLAttribute(NucleusApp.DBConn.GetDataXML("Root=" & ID _
                                                                        & " AND RecordType='SzemAdatok'"), "SZUL_IDO")
                    Dim TB_TAJ As String = CType(NucleusApp.DBConn.RunScalarQry("SELECT TAJ FROM TAJ WHERE Root=" & ID),
                                     String)
                    oForm.SetControlValue("REGISZTERSZAM", BETEGAZON)
                    oForm.SetControlValue("_BETEG_ADATAI", BEGAZONOK)
                    oForm.SetControlValue("_TORZSKART_ERV", TSZKAZON)
                    ' The doctor code is filled for level 1 from OrvosAdatok and for level 2 from
                    ' the user's OrvosInfo. Other levels leave it empty.
                    If NucleusApp.LoggedInUser.UserLevel = 1 Then oForm.SetControlValue("ORVKOD", OrvosAdatok.PecsetSzam)
                    If NucleusApp.LoggedInUser.UserLevel = 2 Then oForm.SetControlValue("ORVKOD", NucleusApp.LoggedInUser.OrvosInfo.PecsetSzam)
                    AlkalmassagiKarton.SetControlValue("ALK_VELEMENY", "BEOSZTAS", BEOSZTAZON)
                    AlkalmassagiKarton.Text = BEGAZONOK

                    Dim DXML As String = NucleusApp.DBConn.GetDataXML("Root=" & ID & " AND RecordType='Allergiak'")
                    ' Only the first medication-allergy item is read, and a nonempty result is
                    ' enough to unhide _GYOGYSZALLERG.
                    Dim ALLERG_LIST As String = XmlFunctions.GetXMLListFirstItemFormatted(DXML, "GYOGYSZ_ALLERGIAK", "{0}", {"Gyógyszerallergiák"})

                    oForm = AlkalmassagiKarton.FindPanel("GYOGYSZERELES")
                    TAJCheckConsole.ShowTAJStatus(Karton.PersonalData.TAJ, AlkalmassagiKarton, "GYOGYSZERELES")
                    If ALLERG_LIST <> "" Then oForm.HideControl("_GYOGYSZALLERG", False)
                    Karton.LoadAllGyogyszerLista(oForm.GetControl("_ALL_GYOGYSZEREK", False), 0)

                    oForm = AlkalmassagiKarton.FindPanel("DOKUMENTUMOK")
                    Karton.LoadDokumentumok(oForm.GetControl("_DOKUMENTUMOK", False), "A vizs")

                    DXML = NucleusApp.DBConn.GetDataXML("Root=" & ID & " AND RecordType='Korelozm'")


                    oForm = AlkalmassagiKarton.FindPanel("KORELOZMENYEK")
                    ' The history panel is filled only if it exists, from the patient's Korelozm
                    ' record.
                    If Not oForm Is Nothing Then oForm.PopulatePanel(DXML)

                    ' Initialized is called only after every panel has been filled, and the form
                    ' is refreshed last.
                    AlkalmassagiKarton.Initialized()
                    AlkalmassagiKarton.Refresh()
                End If
            End If

        End If

    End Sub

End Class
