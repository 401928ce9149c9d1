' Builds report DataSets for two cytology list printouts from the documents selected in a Naplo
' form, fills the lists and tables of a person's card form, and loads a doctor's specialty codes.
' It also switches the active practice, either globally or for one card panel, and then reconciles
' the EESZT session and the main window title. The rest are event handlers that open a card or a
' new examination from the e-referral search, or release closed helper windows, plus an allergy
' popup and a writer for forwarding form data. Every query goes through NucleusApp.DBConn, and XML
' records are read with XmlFunctions.
Imports System.Drawing.Printing

Imports DevComponents.DotNetBar
Imports telroZo.Common
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Common.nedReports
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusMD

#Region "Document printing"

  ''' <summary>
  ''' Returns a DataSet with three tables in a fixed order: "doc" (one title row), "PAGE" (one
  ''' header row per page) and "SZALAI" (one row per selected document that the query finds). The
  ''' relation at the end relies on that order through Tables(1) and Tables(2). Pages hold five
  ''' rows. With 7 IDs, rows 1–5 get PG 1 and rows 6–7 get PG 2, which gives two PAGE rows.
  ''' </summary>
  Friend Function CollectSzalaiDS(form As Naplo) As DataSet
    Dim DS As New DataSet
    Dim DT As DataTable = New DataTable("doc")

    ' SZALAIPG is the 1-based position inside the current page, and SZALAIPAGE is the page number
    ' written into PG in both tables.
    Dim SZALAIPG As Integer = 1
    Dim SZALAIPAGE As Integer = 1

    ' When text box 1 is not Nothing, If() puts its value into both BEKULDO and PECSET. Otherwise
    ' they get the provider's Azonosito and the document's ORVOS attribute.
    Dim senderText As Object = form.GetTBText(1)

    DT.Columns.Add("Name", GetType(String))
    DT.Rows.Add(New Object() {"Szalay lista"})
    DS.Tables.Add(DT)


    DT = New DataTable("PAGE")
    DT.Columns.Add("PG", GetType(Integer))
    DT.Columns.Add("BEKULDO", GetType(String))
    DT.Columns.Add("PECSET", GetType(String))
    DT.Columns.Add("KENETDT", GetType(String))
    DS.Tables.Add(DT)

    ' The SZALAI table is added only after the loop, but it still becomes Tables(2) because
    ' nothing else is added in between.
    DT = New DataTable("SZALAI")
    DT.Columns.Add("PG", GetType(Integer))
    DT.Columns.Add("AZON", GetType(String))
    DT.Columns.Add("TAJ_SZAM", GetType(String))
    DT.Columns.Add("UT_MENS", GetType(String))
    DT.Columns.Add("PARTUS", GetType(String))
    DT.Columns.Add("ABART", GetType(String))
    DT.Columns.Add("SPAB", GetType(String))
    DT.Columns.Add("ANTICP", GetType(String))
    DT.Columns.Add("BETEG_NEV", GetType(String))
    DT.Columns.Add("SZUL_HELY", GetType(String))
    DT.Columns.Add("SZUL_IDO", GetType(String))
    DT.Columns.Add("LAKCIM", GetType(String))
    DT.Columns.Add("DIAG", GetType(String))
    DT.Columns.Add("BNO", GetType(String))

    Dim IDs As String() = form.GetSelectedIDs

    For Each ID As String In IDs
      ' The personal data (D1) and OnkoCyt (D2) joins are INNER, so an ID lacking either returns
      ' no row and is skipped. NgyStat (D3), the permanent address (D4) and the diagnosis (D5) are
      ' LEFT joins and may come back as DBNull. item(0..4) follow the select order D1..D5.
      Dim item As Object() = NucleusApp.DBConn.RunSqlToRow($"SELECT D1.XML,D2.XML,D3.XML,D4.XML,D5.XML FROM Dokumentumok D INNER JOIN Data D1 ON D.Root=D1.Root AND D1.RecordType='SzemAdatok' INNER JOIN Data D2 ON D.Parent=D2.Root AND D2.RecordType='OnkoCyt' LEFT JOIN Data D4 ON D.Root=D4.Root AND D4.RecordType='Lakcim' AND D4.RecordKey='Állandó lakcím' LEFT JOIN Data D5 ON D.Parent=D5.Root AND D5.RecordType='Diagnozis' LEFT JOIN Data D3 ON D.Root=D3.Root AND D3.RecordType='NgyStat' WHERE D.ID={ID}")

      If Not item Is Nothing Then
        Dim r As Hashtable = XmlFunctions.GetXMLAttributes(item(0), "Record")
        Dim c As Hashtable = XmlFunctions.GetXMLAttributes(item(1), "Record")
        Dim ns As Hashtable = Nothing
        Dim Lakcim As String = ""
        Dim Diag As String = ""
        Dim BNO As String = ""

        ' ns stays Nothing when there is no NgyStat record, and each of its four fields below then
        ' falls back to "".
        If Not IsDBNull(item(2)) Then
          ns = XmlFunctions.GetXMLAttributes(item(2), "Record")
        End If
        If Not IsDBNull(item(3)) Then
          Lakcim = XmlFunctions.GetCim(item(3))
        End If
        If Not IsDBNull(item(4)) Then
          ' Only the first DIAGNOZIS list item is used. Diag appends the _ORVOSIVELEMENY attribute
          ' after a line feed.
          BNO = XmlFunctions.GetXMLListFirstItemFormatted(item(4), "DIAGNOZIS", "{0}", {"BNO"})
          Diag = XmlFunctions.GetXMLListFirstItemFormatted(item(4), "DIAGNOZIS", "{0}", {"BNO_NEV"}) & vbLf & XmlFunctions.GetXMLAttribute(item(4), "_ORVOSIVELEMENY")
        End If

        ' A header row is written only for the first entry of each page. Its KENETDT therefore
        ' comes from that entry's MINTA value, not from the other rows on the page.
        If SZALAIPG = 1 Then
          DS.Tables(1).Rows.Add(New Object() {SZALAIPAGE, If(senderText, NucleusApp.SzolgaltatoAdatok.Azonosito), If(senderText, c("ORVOS")), c("MINTA")})
        End If
        ' Values must follow the SZALAI column order. ABART is filled from attribute ABANT and
        ' ANTICP from ANTCP, and the name is family name, a space, then given name.
        DT.Rows.Add(New Object() {SZALAIPAGE, c("AZON"), r("TAJSZAM"), c("UTMENS"), If(ns Is Nothing, "", ns("PARTUS")), If(ns Is Nothing, "", ns("ABANT")), If(ns Is Nothing, "", ns("SPAB")), If(ns Is Nothing, "", ns("ANTCP")), $"{r("CSALADI_NEV")} {r("KERESZTNEV")}", r("SZUL_HELY"), r("SZUL_IDO"), Lakcim, Diag, BNO})

        SZALAIPG += 1
        ' After the fifth row the position wraps back to 1 and the page number advances.
        If SZALAIPG = 6 Then
          SZALAIPG = 1
          SZALAIPAGE += 1
        End If
      End If
    Next

    DS.Tables.Add(DT)
    ' Links PAGE.PG as parent to SZALAI.PG as child. By default this adds a unique constraint on
    ' PAGE.PG, which holds because each page number gets exactly one header row.
    DS.Relations.Add("SZALAI", DS.Tables(1).Columns(0), DS.Tables(2).Columns(0))

    Return DS
  End Function
  ''' <summary>
  ''' Follows the same three-table pattern as CollectSzalaiDS, but with four rows per page. The
  ''' detail data here comes from the document's report record, and the header carries the
  ''' provider's name, phone and address.
  ''' </summary>
  Friend Function CollectSzukitettDS(form As Naplo) As DataSet
    Dim DS As New DataSet
    Dim DT As DataTable = New DataTable("doc")

    Dim CYTPG As Integer = 1
    Dim CYTPAGE As Integer = 1

    Dim senderText As Object = form.GetTBText(1)

    DT.Columns.Add("Name", GetType(String))
    DT.Rows.Add(New Object() {"Szűkített lista"})
    DS.Tables.Add(DT)


    DT = New DataTable("PAGE")
    DT.Columns.Add("PG", GetType(Integer))
    DT.Columns.Add("HEADERDATA", GetType(String))
    DT.Columns.Add("INT_NEVE", GetType(String))
    DT.Columns.Add("BEKULDO", GetType(String))
    DT.Columns.Add("PECSET", GetType(String))
    DT.Columns.Add("INT_TEL", GetType(String))
    DT.Columns.Add("INT_EMAIL", GetType(String))
    DT.Columns.Add("INT_CIME", GetType(String))
    DS.Tables.Add(DT)

    DT = New DataTable("CYT")
    DT.Columns.Add("PG", GetType(Integer))
    DT.Columns.Add("AZON", GetType(String))
    DT.Columns.Add("TAJ_SZAM", GetType(String))
    DT.Columns.Add("UT_MENS", GetType(String))
    DT.Columns.Add("PARTUS", GetType(String))
    DT.Columns.Add("ABART", GetType(String))
    DT.Columns.Add("SPAB", GetType(String))
    DT.Columns.Add("BETEG_NEV", GetType(String))
    DT.Columns.Add("SZUL_IDO", GetType(String))
    DT.Columns.Add("LAKCIM", GetType(String))
    DT.Columns.Add("KENETDT", GetType(String))
    DT.Columns.Add("COLPOSC", GetType(String))
    DT.Columns.Add("TERHES", GetType(String))
    DT.Columns.Add("FOGGATLAS", GetType(String))
    DT.Columns.Add("ELOZCYT", GetType(String))
    DT.Columns.Add("ELOZHIST", GetType(String))
    DT.Columns.Add("HORMONKEZ", GetType(String))
    DT.Columns.Add("EGYEBELOZ", GetType(String))
    DT.Columns.Add("MINTVETMOD", GetType(String))

    Dim IDs As String() = form.GetSelectedIDs

    For Each ID As String In IDs
      ' Every join except the address is INNER, so a document without personal data, an OnkoCyt
      ' record or a report record (ReportRecordID) is skipped entirely.
      Dim item As Object() = NucleusApp.DBConn.RunSqlToRow($"SELECT D1.XML,D2.XML,D3.XML,D4.XML FROM Dokumentumok D INNER JOIN Data D1 ON D.Root=D1.Root AND D1.RecordType='SzemAdatok' INNER JOIN Data D2 ON D.Parent=D2.Root AND D2.RecordType='OnkoCyt' INNER JOIN Data D3 ON D3.ID=D.ReportRecordID LEFT JOIN Data D4 ON D.Root=D4.Root AND D4.RecordType='Lakcim' AND D4.RecordKey='Állandó lakcím' WHERE D.ID={ID}")

      If Not item Is Nothing Then
        Dim r As Hashtable = XmlFunctions.GetXMLAttributes(item(0), "Record")
        Dim c As Hashtable = XmlFunctions.GetXMLAttributes(item(1), "Record")
        Dim d As Hashtable = XmlFunctions.GetXMLAttributes(item(2), "Record")
        Dim Lakcim As String = ""

        If Not IsDBNull(item(3)) Then
          Lakcim = XmlFunctions.GetCim(item(3))
        End If

        If CYTPG = 1 Then
          ' HEADERDATA and INT_EMAIL are always empty. PECSET is always the ORVOS attribute, and
          ' only BEKULDO takes the text box value.
          DS.Tables(1).Rows.Add(New Object() {CYTPAGE, "", NucleusApp.SzolgaltatoAdatok.Nev, If(senderText, c("ORVOS")), c("ORVOS"), NucleusApp.SzolgaltatoAdatok.Telefon, "", $"{NucleusApp.SzolgaltatoAdatok.Irszam} {NucleusApp.SzolgaltatoAdatok.Telepules}, {NucleusApp.SzolgaltatoAdatok.Cimsor}"})
        End If
        ' Flags in d count as set only when they equal "X". Example: N2 and U1 set with FGATLAS
        ' "abc" gives FOGGATLAS "Igen: IUD (abc)", while an unset M2 gives TERHES "Nem".
        ' MINTVETMOD joins every set V flag with no separator.
        DT.Rows.Add(New Object() {CYTPAGE, c("AZON"), r("TAJSZAM"), c("UTMENS"), d("PARTUS"), d("ABANT"), d("SPAB"), $"{r("CSALADI_NEV")} {r("KERESZTNEV")}", r("SZUL_IDO"), Lakcim, c("MINTA"),
                      d("COLPOSC"),
                      IIf(d("M2") = "X", "Igen" + IIf(d("XLACTAL") = "X", " Lactál: Igen", ""), "Nem"),
                      IIf(d("N2") = "X", "Igen" + IIf(d("U1") = "X", ": IUD", "") + IIf(d("U2") = "X", ": hormonális", "") + IIf(If(d("FGATLAS"), "").ToString.Length > 0, $" ({d("FGATLAS")})", ""), "Nem"),
                      IIf(d("O2") = "X", $"Igen: {d("CYTHOL")} {d("CYTMIKOR")} {d("CYTERE")}", "-"),
                      IIf(d("P2") = "X", $"Igen: {d("HYSTDIAG")}", "-"),
                      IIf(d("R2") = "X", "Igen " + IIf(d("S1") = "X", "oest.", "") + IIf(d("S2") = "X", "progr.", "") + IIf(d("S3") = "X", "oest. + progr.", "") + IIf(d("S4") = "X", "seq.", "") + IIf(d("S5") = "X", "komb.", ""), "-"),
                      d("MEGJ"),
                      IIf(d("V1") = "X", "endocerv. átm. zónából", "") + IIf(d("V2") = "X", "portio felszínéről", "") + IIf(d("V3") = "X", "endocerv. átm. zónából és a portio felszínéről", "") + IIf(d("V4") = "X", "hüvelyboltozatról", "")
        })

        CYTPG += 1
        ' Wrapping at 5 gives four rows per page. For example, 9 IDs are laid out as pages
        ' 1,1,1,1,2,2,2,2,3.
        If CYTPG = 5 Then
          CYTPG = 1
          CYTPAGE += 1
        End If
      End If
    Next

    DS.Tables.Add(DT)
    DS.Relations.Add("CYT", DS.Tables(1).Columns(0), DS.Tables(2).Columns(0))

    Return DS
  End Function

#End Region

  ''' <summary>
  ''' The screening list is always filled. After that, Femina installations get the oncocytology
  ''' list and others get the vaccination list, both sorted newest first by [Dátum]. The drug,
  ''' appearance and document panels are used without a Nothing check, so the form has to provide
  ''' them.
  ''' </summary>
  Private Sub PopulateTorzskartonListViews(TK As DataModel.Kartonok.Torzskarton, nForm As nedForms.nedForm, RootID As System.Int64, RecId As Long)
    Dim nedPanel As nedFormPanel

    nedPanel = nForm.FindPanel("SZURESEK")
    If Not nedPanel Is Nothing Then nedPanel.PopulateListview("_SZURESEK", CreateSzuresekList(RootID, RecId))

    If NucleusApp.IsFemina Then
      nedPanel = nForm.FindPanel("ONKOCYTOLOGIA")
      If Not nedPanel Is Nothing Then nedPanel.PopulateListview("_ONKOCYT", NucleusApp.CreateOnkocytList(RootID), "[Dátum] Desc")
    Else
      nedPanel = nForm.FindPanel("VEDOOLTASOK")
      If Not nedPanel Is Nothing Then nedPanel.PopulateListview("_OLTASOK", NucleusApp.CreateOltasokList(RootID), "[Dátum] Desc")
    End If

    TK.LoadAllGyogyszerLista(CType(nForm.FindPanel("ALL.GYOGYSZEREK").GetControl("_ALL_GYOGYSZEREK"), nedTableView))
    TK.LoadMegjelenesek(CType(nForm.FindPanel("MEGJELENESEK").GetControl("_MEGJELENESEK"), nedTableView))
    nedPanel = nForm.FindPanel("DOKUMENTUMOK")
    ' The document panel is unlocked before its table is loaded, and RecordRoot is set afterwards.
    nedPanel.LockControls(False)
    TK.LoadDokumentumok(CType(nedPanel.GetControl("_DOKUMENTUMOK"), nedTableView))
    nedPanel.RecordRoot = RootID
  End Sub

  ''' <summary>
  ''' Adds, all pre-checked and sorted by description, the specialty descriptions for doctors whose
  ''' stamp code matches OrvosAdatok.PecsetSzam. Single quotes in the stamp are doubled. Nothing is
  ''' added when there is no connection.
  ''' </summary>
  Friend Sub LoadSzakvList(SZVList As CheckedListBox)
    Dim DT As DataTable

    If Not NucleusApp.DBConn Is Nothing Then
      DT = NucleusApp.DBConn.RunSqlToTable("SELECT KOD, LEIRAS FROM SZAKVKODOK WHERE ID in (SELECT SZAKV_ID FROM ORVOSOK WHERE PECSETKOD='" & Replace(OrvosAdatok.PecsetSzam, "'", "''") & "') ORDER BY LEIRAS")

      If Not DT Is Nothing Then
        SZVList.BeginUpdate()
        For Each row As DataRow In DT.Rows
          SZVList.Items.Add(row(1), True)
        Next
        SZVList.EndUpdate()
        DT.Clear()
        DT.Dispose()
      End If
    End If
  End Sub

 ''' <summary>
 ''' Chooses a practice (provider record). With ACLs, only providers of the active user row matching
 ''' the user code are offered, where the code is the Azonosito minus its first character, and an
 ''' empty Azonosito becomes "G00001" and so "00001". Without ACLs, every provider not marked
 ''' Inaktiv="I" is offered. The sub exits silently when none are found.
 ''' </summary>
 Private Sub RendelesValtas(panel As nedFormPanel)
    Dim Rendel As List(Of String)
    Dim idx As Integer
    Dim rs() As String

    If NucleusApp.UseACLs Then
      Dim curr As String = NucleusApp.LoggedInUser.Azonosito

      If curr.Length = 0 Then curr = "G00001"
      Rendel = NucleusApp.DBConn.RunSqlToList($"SELECT DISTINCT XML FROM Data D INNER JOIN Users U ON D.RecordType='Szolgltato' AND D.RecordKey=U.[Provider] AND U.UserKod='{curr.Substring(1).Replace("'", "''")}' AND U.Aktiv=1")
    Else
      Rendel = NucleusApp.DBConn.RunSqlToList("SELECT XML FROM Data WHERE RecordType='Szolgltato' AND XML Not Like '%Inaktiv=""I""%'")
    End If

    If Rendel.Count = 0 Then Exit Sub

    ReDim rs(Rendel.Count - 1)
    For i As Integer = 0 To rs.Length - 1
      rs(i) = XmlFunctions.GetXMLAttributesFormatted(Rendel(i), "Record", "{0} - {1} ({2}, {3})", {"Azonosito", "Rendeles", "Telepules", "Cimsor"})
    Next

    If Rendel.Count > 1 Then
      With New Common.ValasztasDlg
        ' The dialog index is 1-based, and a result of 0 falls back to the first entry. A single
        ' provider is taken directly without showing the dialog.
        idx = .ShowDialog("Válasszon rendelést", NucleusApp.GUI.DPIScale, rs)
        If idx = 0 Then idx = 1
      End With
    Else
      idx = 1
    End If

    ' The Version of the chosen provider record serves as the practice number stored below.
    Dim version As Integer = NucleusApp.DBConn.RunScalarQry($"SELECT Version FROM Data WHERE RecordType='Szolgltato' And Recordkey='{rs(idx - 1).Substring(0, 9).Replace("'", "''")}'")

    ' Without a panel, the whole application switches: the user's Praxis, the global provider data
    ' and the county are updated, the invoices window closes and NAV online tasks are cancelled.
    ' With a panel, only that form records the choice: the panel Tag, _RENDELES, KARTONOK.EXTRAID
    ' for a saved record, and OEPFIN visibility based on the OJOTE_{version} config.
    If panel Is Nothing Then
      NucleusApp.LoggedInUser.Praxis = version
      NucleusApp.SzolgaltatoAdatok = New Common.Szolgaltato(NucleusApp.LoggedInUser.Praxis, Rendel(idx - 1)) With {.Megye = NucleusApp.DBConn.GetConfig("Megye")}

      NucleusApp.AppForms.Szamlak?.Close()

      NucleusApp.CancelNAVOnlineTasks()
    Else
      panel.Tag = version
      panel.SetControlValue("_RENDELES", NucleusApp.GetRendeles(version))

      Dim RID As Long = CType(panel.FindForm, nedForm).RecID
      If RID > 0 Then NucleusApp.DBConn.RunSqlCmd($"UPDATE KARTONOK SET EXTRAID={version} WHERE RECORDID={RID}")

      If NucleusApp.DBConn.GetConfig($"OJOTE_{version}").Length > 0 Then
        panel.HideControl("OEPFIN", False)
      Else
        panel.HideControl("OEPFIN", True)
        CType(panel.FindForm, nedForm).FindPanel("OEPFINA").HideControl("_TAJELL", True)
      End If
    End If

    ' The EESZT session is kept only when its Provider equals "E" followed by the current
    ' provider's OTH id. The menu entry is disabled if the provider has no OTH id. In the panel
    ' branch the global provider is unchanged, so the comparison uses the existing one.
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

    MainMenu.SetPraxisTitle($"{NucleusApp.SzolgaltatoAdatok.Nev}  |  {NucleusApp.SzolgaltatoAdatok.Azonosito}", Color.Empty)
  End Sub
  ''' <summary>
  ''' If the selected referral already points to a record (RefID &gt; 0), its card is opened.
  ''' Otherwise a new examination starts from the search window's patient, referral, sender and
  ''' referral data.
  ''' </summary>
  Private Sub EBeutSearch_ShowRef(sender As Object, e As EventArgs)
    If NucleusApp.AppForms.EBEUSrc Is Nothing Then Exit Sub

    With CType(NucleusApp.AppForms.EBEUSrc, eBeutSearch)
      If .RefID > 0 Then
        OpenKarton(.RefID)
      Else
        UjVizsgalat(.PacID, .SelectedBeut, .Bekuldo, .BeutAdat)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Detaches itself before disposing, then clears the shared reference so it no longer points at
  ''' the closed form.
  ''' </summary>
  Private Sub NucleusCommW_Closed(sender As Object, e As EventArgs)
    RemoveHandler NucleusApp.AppForms.NucleusKomm.FormClosed, AddressOf NucleusCommW_Closed

    NucleusApp.AppForms.NucleusKomm.Dispose()
    NucleusApp.AppForms.NucleusKomm = Nothing
  End Sub
  Private Sub NaptarW_Closed(sender As Object, e As EventArgs)
    RemoveHandler NucleusApp.AppForms.Naptar.FormClosed, AddressOf NaptarW_Closed
    NucleusApp.AppForms.Naptar.Dispose()
    NucleusApp.AppForms.Naptar = Nothing
  End Sub

  ''' <summary>
  ''' Lists the drug allergies from the Allergiak record of the person identified by the form's
  ''' ExtraID.
  ''' </summary>
  Private Sub ShowGyallergPopup(oPanel As nedFormPanel, oCtl As Control)
    Dim pPersonForm As nedForm = CType(oPanel.FindForm, nedForm)
    Dim Gyallergiak As List(Of String) = XmlFunctions.GetXMLAllListItemsFormatted(NucleusApp.DBConn.GetDataXML(pPersonForm.ExtraID, "Allergiak"), "GYOGYSZ_ALLERGIAK", "{0}", {"Gyógyszerallergiák"})
    NucleusApplication.ShowPopup(nedPopup.ListMode.ShowList, Gyallergiak, oCtl)
  End Sub

  ''' <summary>
  ''' Writes a "Tovabbkuldes" FormData record for a document, with BNO, BNO name, OTH and unit as
  ''' XML-escaped attributes. For BNO Z1240 it adds fixed _TOV_OK and SZTIP values plus the cytology
  ''' referral text. When r(3) is 0 it inserts the record and links it back through
  ''' Dokumentumok.FormDataRecID, otherwise it updates that record. It returns False only when
  ''' GetIds returns Nothing.
  ''' </summary>
  Private Function CreateTovkulData(docid As Long, bno As String, bnonev As String, oth As String, egyseg As String) As Boolean
    Dim r = Document.GetIds(docid)

    If Not r Is Nothing Then
      Dim formname = "FormData"
      Dim reckey = "Tovabbkuldes"
      Dim tovdata As New DataXml($"<Record BNO=""{System.Security.SecurityElement.Escape(bno)}"" BNO_NEV=""{System.Security.SecurityElement.Escape(bnonev)}"" NNK6=""{System.Security.SecurityElement.Escape(oth)}"" NNK9=""{System.Security.SecurityElement.Escape(egyseg)}"" />")

      Dim frmRecId As Long = r(3)

      If bno = "Z1240" Then
        tovdata.Add("_TOV_OK", "3")
        tovdata.Add("SZTIP", "5402")
        tovdata.Add("BEUTADAT", NucleusApp.CreateCytoBeutTxt(docid))
      End If

      If frmRecId = 0 Then
        frmRecId = NucleusApp.DBConn.RunSqlAddRecord(formname, 1, reckey, r(0), r(1), tovdata.XML)
        NucleusApp.DBConn.RunSqlCmd($"UPDATE Dokumentumok SET FormDataRecID={frmRecId} WHERE ID={docid}")
      Else
        NucleusApp.DBConn.RunSqlUpdtRecord(frmRecId, formname, 1, reckey, r(0), r(1), tovdata.XML)
      End If
      Return True
    End If

    Return False
  End Function
End Class
