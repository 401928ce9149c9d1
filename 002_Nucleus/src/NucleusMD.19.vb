' These routines back several patient record card actions: an RTF popup of family-history records,
' live scoring of a risk grid on a report form, converting a child record card to an adult one
' with archiving, merging two cards, and two schema upgrades. Every database step goes through
' NucleusApp.DBConn. The conversion and the upgrades wrap their critical writes in one transaction
' each and roll back on the first failure. The upgrades write their task config marker only after
' a successful commit, so a failed run leaves the marker unchanged.
Imports telroZo.Common.nedForms
Imports telroZo.Common.nedReports
Imports telroZo.Common.nedReports.RtfWriter
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel

Partial Public Class NucleusMD

    ''' <summary>
    ''' Collects every 'CsalAnam' record under the given root and renders them into one RTF
    ''' document, one paragraph per record, then shows that document in a history popup anchored to
    ''' Target. Root is a Long, so only digits reach the SQL text. With no matching records the
    ''' popup still opens, with an empty document body.
    ''' </summary>
    Private Sub ShowCsalAnamn(Root As Long, Target As Control)
        ' ORDER BY RecordKey fixes the order of the paragraphs in the rendered output.
        Dim Records As List(Of String) = NucleusApp.DBConn.RunSqlToList("SELECT XML FROM Data WHERE RecordType = 'CsalAnam' AND Root=" & Root.ToString() & " ORDER BY RecordKey")
        Dim Doc As New RtfDocument(PaperSize.A3, PaperOrientation.Portrait, Lcid.Hungarian)
        Dim Para As RtfParagraph
        Dim RtfFont As FontDescriptor
        Dim Attrs As Hashtable
        Dim Diseases As List(Of String)
        ' A 1x2 array (upper bounds 0 and 1) holding one history row: a title in column 0 and the
        ' rendered RTF in column 1. This is the shape passed to FieldHistoryCtlRtf.
        Dim Hist(0, 1) As String

        RtfFont = Doc.createFont("Courier New")

        For Each RecXml As String In Records
            Attrs = XmlFunctions.GetXMLAttributes(RecXml, "Record")
            ' Each KRON_BETEGSEGEK list item is formatted from four fields in the order given. An
            ' item with Felfedezve=2015, BNO=I10, BNO_NEV=X and Megjegyzés=Y becomes "2015: I10 -
            ' X (Y)".
            Diseases = XmlFunctions.GetXMLAllListItemsFormatted(RecXml, "KRON_BETEGSEGEK", "{0}: {1} - {2} ({3})", New String() {"Felfedezve", "BNO", "BNO_NEV", "Megjegyzés"})

            Para = Doc.addParagraph()
            ' The header line is 10pt bold; everything else in the paragraph is 9pt. A Hashtable
            ' lookup on a missing attribute returns Nothing, which concatenates as an empty
            ' string, so absent fields leave gaps rather than throwing.
            Para.AddText(Attrs("RELACIO") & ": " & Attrs("CSALADI_NEV") & " " & Attrs("KERESZTNEV") & "    ", RtfFont, 10, New FontStyleFlag() {FontStyleFlag.Bold})
            Para.AddText(Attrs("SZULETETT") & " - " & Attrs("ELHUNYT") & vbCrLf, RtfFont, 9, New FontStyleFlag() {})
            Para.AddText("Betegségek:" & vbCrLf, RtfFont, 9, New FontStyleFlag() {FontStyleFlag.Bold})

            ' Each disease goes on its own line inside the same paragraph. With no diseases, the
            ' "Betegségek:" heading is followed directly by the next section.
            For Each Item As String In Diseases
                Para.AddText(Item & vbCrLf, RtfFont, 9, New FontStyleFlag() {})
            Next

            ' ContainsKey is checked first, so the "Egyéb" section is added only when SZOV exists
            ' and is non-empty.
            If Attrs.ContainsKey("SZOV") AndAlso Attrs("SZOV") <> "" Then
                Para.AddText("Egyéb:" & vbCrLf, RtfFont, 9, New FontStyleFlag() {FontStyleFlag.Bold})
                Para.AddText(Attrs("SZOV") & vbCrLf, RtfFont, 9, New FontStyleFlag() {})
            End If
        Next

        Hist(0, 0) = "Családi anamnézis"
        ' render() produces the whole document as an RTF string. It is called once, after every
        ' record has been appended.
        Hist(0, 1) = Doc.render()

        NucleusApplication.ShowPopup(New FieldHistoryCtlRtf(Target, Hist), Target)
    End Sub

    ''' <summary>
    ''' Keeps one choice per row in a grid of text boxes named "P&lt;row&gt;-&lt;col&gt;". Filling a
    ''' cell clears the row's other cells and stores the column number as that row's score in
    ''' "PT&lt;row&gt;". It then shows in "PTOSSZ" the sum of rows 1 to 8, or blanks it when any row
    ''' is unscored.
    ''' </summary>
    Private Sub ProcessFindRiscClick(nReport As nedReportForm, TB As Control)
        ' Single characters at index 1 and index 3 are taken, so "P3-2" gives row "3" and column
        ' "2". Rows and columns must therefore be single digits, and the name needs at least four
        ' characters.
        Dim RowNo As String = TB.Name.Substring(1, 1)
        Dim ColNo As String = TB.Name.Substring(3, 1)
        Dim OtherTB As TextBox
        Dim Total As Integer, i As Integer

        ' Emptying a cell clears only the row score. The total check below then finds an empty row
        ' and blanks PTOSSZ.
        If TB.Text = "" Then
            nReport.GetReportElement("PT" & RowNo).Text = ""
        Else
            ' Columns 0 to 5 are visited. Cells that do not exist on the report come back as
            ' Nothing and are skipped, so rows may have fewer than six columns.
            For i = 0 To 5
                If ColNo <> CStr(i) Then
                    OtherTB = CType(nReport.GetReportElement("P" & RowNo & "-" & CStr(i)), TextBox)
                    If OtherTB IsNot Nothing Then
                        OtherTB.Text = ""
                    End If
                End If
            Next
            ' The score is the column index itself: filling P3-2 sets PT3 to "2".
            nReport.GetReportElement("PT" & RowNo).Text = ColNo
        End If

        ' Total starts at 0 and -1 acts as a sentinel. With PT1..PT8 equal to 1,0,2,1,0,3,1,2 the
        ' total is 10. If any PT is empty the loop stops with -1, and PTOSSZ is cleared instead of
        ' showing a partial sum.
        Total = 0
        For j As Integer = 1 To 8
            If nReport.GetReportElement("PT" & CStr(j)).Text <> "" Then
                Total += CInt(nReport.GetReportElement("PT" & CStr(j)).Text)
            Else
                Total = -1
                Exit For
            End If
        Next

        If Total > -1 Then
            nReport.GetReportElement("PTOSSZ").Text = Total.ToString()
        Else
            nReport.GetReportElement("PTOSSZ").Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Converts the open child record card into an adult one. It rejects patients aged 14 or under,
    ''' asks for confirmation, and archives the card's Data record plus the flagged records under
    ''' the same root in one transaction. After that it refreshes the fill and expiry dates, changes
    ''' the card type, registers the archive as a document, deletes selected child-only records, and
    ''' reopens the card.
    ''' </summary>
    Private Sub GyerekToFelnot(oForm As nedForm)
        Dim RecID As Object = oForm.RecID
        Dim dt As DataTable
        Dim RootID As Long, NewID As Long, ArchID As Long
        Dim nErr As Boolean = False
        Dim Panel As nedFormPanel = oForm.FindPanel("SZEMADAT")
        Dim KartType As String
        Dim SzulIdo As String = Panel.GetControlValue("SZUL_IDO")

        ' CalcEletkor gives the age in whole years; 14 itself is still rejected, so only ages of
        ' 15 or more continue.
        If Person.CalcEletkor(SzulIdo, DateIntervals.Year) <= 14 Then
            MsgBox("14 éven aluli gyermek törzskartonját nem lehet felnőt kartonra cserélni!", MsgBoxStyle.Critical, "Gyermek -> felnőt törzskarton")
            Exit Sub
        End If

        If MsgBox("Biztos, hogy meg kívánja újítani ezt a törzslapot felnőt törzskartonként?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
            ' Loads the form's own Data row by its ID; that row supplies the root and the fields
            ' copied into the archive.
            dt = NucleusApp.DBConn.RunSqlToTable("SELECT * FROM Data WHERE ID=" & CLng(RecID).ToString())

            If dt IsNot Nothing Then
                NucleusApp.DBConn.BeginTransaction()

                RootID = CLng(dt.Rows(0)("Root"))

                ' Copies the main record into the archive with parent 0. The returned ID becomes
                ' the parent of every other row archived below, and a result of 0 or less counts
                ' as failure.
                NewID = NucleusApp.DBConn.RunSqlAddArchiveRecord(CStr(dt.Rows(0)("RecordType")), CInt(dt.Rows(0)("Version")), CStr(dt.Rows(0)("RecordKey")), CLng(dt.Rows(0)("Root")), 0, CStr(dt.Rows(0)("XML")))
                dt.Clear()
                dt.Dispose()

                If NewID > 0 Then
                    ArchID = NewID
                    ' Copies every Data row under the same root whose RecordType is a resource
                    ' with bit 4 set in Status. Each copy goes to ArchiveData with Parent set to
                    ' ArchID and Archived set to today's date as a yyyy.MM.dd string.
                    If Not NucleusApp.DBConn.RunSqlCmd("INSERT INTO ArchiveData (RecordType,Version,RecordKey,Root,Parent,[XML],LargeXML,Archived) (SELECT RecordType,Version,RecordKey,Root," & CStr(ArchID) & ",[XML],LargeXML, '" & Today.ToString("yyyy.MM.dd") & "' FROM Data WHERE Root=" & CStr(RootID) & " AND RecordType in (SELECT ResourceName FROM Resources WHERE Status & 4 = 4))") Then
                        nErr = True
                    End If
                Else
                    nErr = True
                End If
            Else
                MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
                Exit Sub
            End If

            ' Either insert failing rolls back both inserts, so no partial archive remains. The
            ' card itself has not been modified at this point.
            If nErr Then
                NucleusApp.DBConn.RollbackTransaction()
                MsgBox("A törzslap arhíválása során hiba történt!", MsgBoxStyle.Critical, "Törzslap arhíválási hiba")
                Exit Sub
            End If

            ' Everything after the commit runs outside the transaction. Later failures do not undo
            ' the archive.
            NucleusApp.DBConn.CommitTransaction()

            If Person.CalcEletkor(SzulIdo, DateIntervals.Year) <= 14 Then
                KartType = "Törzskarton_GY"
            ElseIf Panel.GetControlValue("NEM") = "1 - Férfi" Then
                KartType = "Törzskarton_FI"
            Else
                KartType = "Törzskarton_NO"
            End If

            Panel = oForm.FindPanel("TORZSKARTON")
            ' The description is built from the previous fill date before the next line overwrites
            ' it. Swapping these two lines would record today's date instead.
            Dim Descr As String = "Arhív törzskarton (" & Panel.GetControlValue("TORZSKART_KITOLT") & ")"
            Panel.SetControlValue("TORZSKART_KITOLT", Today.ToString("yyyy.MM.dd"))
            ' The expiry is calculated from the newly set fill date and the birth date, so the new
            ' fill date must be stored first. SavePanel then persists both values.
            Dim Erv As String = NucleusApplication.CalcTorzskartErv(Panel.GetControlValue("TORZSKART_KITOLT"), SzulIdo)
            Panel.SetControlValue("TORZSKART_LEJAR", Erv)
            Panel.SavePanel()

            NucleusApp.DBConn.RunSqlCmd("UPDATE Kartonok SET Type='" & KartType & "' WHERE RecordID=" & CLng(RecID).ToString())

            ' Registers the archived card as a document. FormDataRecID points at ArchID, and
            ' single quotes in the description are doubled for the SQL literal. The returned DocID
            ' is used immediately to attach the document's access list.
            Dim DocID As Long = NucleusApp.DBConn.RunSqlCmdID("INSERT INTO Dokumentumok (Root, Parent, ReportName, ReportVersion, DocType, Description, ReportRecordID, FormDataRecID, ArchiveFile, Status, Created, LastUpdated) VALUES(" &
                                                             CStr(RootID) & ",0, 'Törzskarton_GY', 0, 'Arhív karton', '" & Descr.Replace("'", "''") & "',0," & CStr(ArchID) & ", null, 0,'" &
                                                             Today.ToString("yyyy.MM.dd") & "','" & Today.ToString("yyyy.MM.dd") & "')")
            NucleusApp.AddDocACL(DocID)

            ' The form is closed before its underlying records are deleted. The card is then
            ' reopened by ID so it loads from the updated data.
            NucleusApp.FormMgr.CloseForm(oForm)

            ' Deletes the root's Alapstat, Iskola and CsalKorny records, except those whose
            ' RecordKey starts with "14_GY" (SQL Substring is 1-based, taking the first five
            ' characters). The Alapstat key is then updated with today's date.
            NucleusApp.DBConn.RunSqlCmd(String.Format("DELETE FROM [Data] WHERE Root={0} AND RecordType in ('Alapstat','Iskola','CsalKorny') AND Substring(RecordKey,1,5)<>'14_GY'", RootID))
            DataModel.Data.UpdateKey(RootID, "Alapstat", Today.ToString("yyyy.MM.dd"))

            OpenKarton(CLng(RecID))

            MsgBox("A törzslap régi verziója sikeresen arhíválásra került, és a gyermek törzskarton felnőt kartonra lett konvertálva.", MsgBoxStyle.Information, "Gyermek -> felnőt törzskarton")
        End If
    End Sub

    ''' <summary>
    ''' Merges two patient cards chosen one after the other in the patient search dialog: the first
    ''' pick is the source and the second the target. A result of 0 or less from either dialog
    ''' cancels the merge, as does declining the confirmation.
    ''' </summary>
    Private Sub MergeKart()
        Dim FromID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)

        If FromID > 0 Then
            Dim ToID As Long = NucleusApp.AppForms.BetegKereso.ShowDlg(False)
            If ToID > 0 AndAlso MsgBox("Biztos, hogy összevonja a kiválasztott két törzskartont (1->2)?", MsgBoxStyle.YesNo, "Kérdés") = MsgBoxResult.Yes Then
                Person.Merge(FromID, ToID)
            End If
        End If
    End Sub

    Private Sub EletutCallBack(sender As Object, e As EventArgs)
    End Sub

#Region "Kartonok automatikus fejlesztése új verzió (SQL adatbázis)"

    ''' <summary>
    ''' Creates the TEXTD, XMLSD, DIAG, EETD, EETL, IMGD and ANTSZINT tables and their indexes in
    ''' one transaction. Each statement runs only if every earlier one succeeded, so the first
    ''' failure skips the rest and rolls everything back. The task config marker is written only
    ''' after a successful commit.
    ''' </summary>
    Private Sub Upgrade1()
        Dim nErr As Boolean
        Dim SAdat As String = ""
        Dim SIndex As String = ""

        ' When a separate index file exists, tables go to the [Adat] filegroup and indexes to
        ' [Index]. Otherwise both suffixes stay empty and objects land on the default filegroup.
        If NucleusApp.DBConn.IndexDBFileExists Then
            SAdat = " ON [Adat]"
            SIndex = " ON [Index]"
        End If

        'Tranzakció indítása
        NucleusApp.DBConn.BeginTransaction()

        'Új táblák
        nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE TEXTD ([TID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," & _
                                               "[PID] BIGINT NOT NULL," & _
                                               "[REF] BIGINT NULL," & _
                                               "[TTY] NCHAR(2) NOT NULL," & _
                                               "[PRI] NCHAR(1) NULL," & _
                                               "[TXT] NVARCHAR(2000) NOT NULL," & _
                                               "[RCR] datetime NOT NULL," & _
                                               "[RCH] datetime NOT NULL)" & SAdat)    'Kontextus függő szöveges adat az egyes lapokkal kpcsolatban

        ' Every later step uses this guard: nErr becomes True on the first failed command and
        ' stays True, so no further statements execute.
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_TTY] ON [TEXTD] ([PID],[TTY])" & SIndex)

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_REF_TTY] ON [TEXTD] ([PID],[REF],[TTY])" & SIndex)

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE XMLSD ([XID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), " & _
                                                                "[PID] BIGINT NOT NULL, " & _
                                                                "[XTY] NCHAR(2) NOT NULL, " & _
                                                                "[REF] BIGINT NULL, " & _
                                                                "[KEY] NVARCHAR(50) NOT NULL, " & _
                                                                "[XML] NTEXT NOT NULL, " & _
                                                                "[RCR] datetime NOT NULL, " & _
                                                                "[RCH] datetime NOT NULL)" & SAdat)    'XML formátumú adatok struktúrált adatok az egyes lapokkal kpcsolatban

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY] ON [XMLSD] ([PID],[XTY])" & SIndex)

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY_REF] ON [XMLSD] ([PID],[XTY],[REF])" & SIndex)

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [DIAG] ([DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," & _
                                                                "[PID] BIGINT NOT NULL," & _
                                                                "[DGT] NCHAR(1) NOT NULL," & _
                                                                "[REF] BIGINT NULL," & _
                                                                "[BNO] NCHAR(5) NOT NULL," & _
                                                                "[BNT] NVARCHAR(100) NULL," & _
                                                                "[DTM] NCHAR(10) NULL," & _
                                                                "[RCD] NCHAR(1) NULL," & _
                                                                "[CMT] NVARCHAR(200) NULL," & _
                                                                "[RCR] datetime NOT NULL," & _
                                                                "[RCH] datetime NOT NULL)" & SAdat)    'Diagnosztika adatokat tartalmazó tábla

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT] ON [DIAG] ([PID],[DGT])" & SIndex)

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT_REF] ON [DIAG] ([PID],[DGT],[REF])" & SIndex)

        'EESZT rekord
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETD ([EED] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[ETY] NCHAR(2) NOT NULL,[REF] BIGINT NOT NULL,[DTM] DATETIME NOT NULL,[STA] INT NOT NULL,[EEP] BIGINT NULL,[EID] NVARCHAR(30) NULL,[EVS] BIGINT NULL,[GID] NVARCHAR(30) NULL,[EDT] DATETIME NULL)" & SAdat)    'EESZT adat
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_STA] ON [EETD] ([STA])" & SIndex)
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_ETY_REF] ON [EETD] ([ETY],[REF])" & SIndex)
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_EID_EVS] ON [EETD] ([EID],[EVS])" & SIndex)

        '9. Eesz napló
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETL ([EEL] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[EED] BIGINT NOT NULL,[UID] NVARCHAR(15) NOT NULL,[ECD] INT,[RES] INT,[BCN] NVARCHAR(1000),[ERR] NVARCHAR(1000),[DTM] DATETIME NULL)" & SAdat)    'EESZT adat
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_EED] ON [EETL] ([EED])" & SIndex)
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_DTM] ON [EETL] ([DTM])" & SIndex)

        'Képek
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [IMGD] ([IID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," & _
                                                                "[IMG] IMAGE NOT NULL," & _
                                                                "[RCR] datetime NOT NULL)" & SAdat)    'Képek

        'Antszint beállítások
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ANTSZINT] ([ID] INT IDENTITY (1, 1) NOT NULL, " & _
                                                                "[KGY_KOD] NCHAR(9) NOT NULL, " & _
                                                                "[INT_KOD] NCHAR(4) NOT NULL, " & _
                                                                "[EGYSKOD] NCHAR(9) NULL, " & _
                                                                "[OTH_KOD] NCHAR(6) NOT NULL, " & _
                                                                "[SZAKKOD] NVARCHAR(4) NULL)" & SAdat)

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANTSZINT_KGY] ON [ANTSZINT] ([KGY_KOD])" & SIndex)

        ' On failure the transaction is rolled back and an error is shown before the marker is
        ' written, so the config still reports the earlier state.
        If nErr Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApp.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If

        NucleusApp.DBConn.CommitTransaction()

        ' Written only after the commit, so the marker is set only for a completed upgrade.
        NucleusApp.DBConn.SetConfig("telroZoTask", "20180125")
    End Sub


    ''' <summary>
    ''' Creates the Users, PERS, ECRD and ANAM tables with their indexes, using the same pattern as
    ''' Upgrade1: one transaction, a guarded chain stopped by the first failure, rollback with an
    ''' error message, and a marker written only after commit.
    ''' </summary>
    Private Sub Upgrade2()
        Dim nErr As Boolean
        Dim SAdat As String = ""
        Dim SIndex As String = ""

        If NucleusApp.DBConn.IndexDBFileExists Then
            SAdat = " ON [Adat]"
            SIndex = " ON [Index]"
        End If

        'Tranzakció indítása
        NucleusApp.DBConn.BeginTransaction()

        'Új táblák
        nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [Users] ([UserType] nchar(1) NOT NULL, [UserKod] [nchar](7) NOT NULL, [UserNev] nvarchar(50) NOT NULL, [Provider] nchar(9) NOT NULL DEFAULT 000000000, [RecId] bigint NOT NULL, [VizsgLapVersion] int NOT NULL DEFAULT 0, [Aktiv] bit NOT NULL, [GoogleCalId] nvarchar(100) NULL, CONSTRAINT [PK_Users] PRIMARY KEY ([UserType],[UserKod],[RecID],[Provider]))" & SAdat)

        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PERS] ([PID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), " &
                                                                "[NMF] NVARCHAR(31) NOT NULL, " &
                                                                "[NM1] NVARCHAR(26) NOT NULL, " &
                                                                "[BNM] NVARCHAR(50) NULL, " &
                                                                "[MNM] NVARCHAR(50) NOT NULL, " &
                                                                "[DOB] DATETIME NOT NULL, " &
                                                                "[POB] NVARCHAR(25) NOT NULL, " &
                                                                "[SEX] NCHAR(1) NOT NULL, " &
                                                                "[TAJ] NCHAR(9) NOT NULL, " &
                                                                "[IDT] NCHAR(1) NOT NULL, " &
                                                                "[IDN] NVARCHAR(25) NULL, " &
                                                                "[IDE] NVARCHAR(50) NULL, " &
                                                                "[NAT] NCHAR(3) NOT NULL, " &
                                                                "[ADR] NVARCHAR(95) NULL, " &
                                                                "[KGY] NVARCHAR(13) NULL, " &
                                                                "[KGE] DATETIME NULL, " &
                                                                "[JOB] NVARCHAR(25) NULL, " &
                                                                "[FAM] NCHAR(1) NULL, " &
                                                                "[EDU] NCHAR(1) NULL, " &
                                                                "[TEL] NVARCHAR(25) NULL, " &
                                                                "[EML] NVARCHAR(50) NULL, " &
                                                                "[PRX] NCHAR(1) NOT NULL, " &
                                                                "[REG] NCHAR(5) NOT NULL, " &
                                                                "[STA] NCHAR(1) NOT NULL, " &
                                                                "[RCR] DATETIME NOT NULL, " &
                                                                "[RCH] DATETIME NOT NULL)" & SAdat)
        ' PERS gets separate indexes on TAJ and DOB, which lets lookups on either column avoid a
        ' full table scan.
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_PERS_TAJ] ON [PERS] ([TAJ])" & SIndex)
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_PERS_DOB] ON [PERS] ([DOB])" & SIndex)

        ' ECRD is keyed directly on IDN rather than an identity column, so each IDN value can be
        ' stored only once.
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ECRD] ([IDN] NVARCHAR(25) NOT NULL PRIMARY KEY, [COU] NCHAR(2) NOT NULL, [STA] int NOT NULL, [VTO] datetime NOT NULL, [EDT] NVARCHAR(229) NOT NULL, [RCR] datetime NOT NULL, [RCH] datetime NOT NULL)" & SAdat)

        '9. számú task: anamnézis tábla
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ANAM] ([AID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," & _
                                                                "[PID] BIGINT NOT NULL," & _
                                                                "[ANT] NCHAR(1) NOT NULL," & _
                                                                "[REF] BIGINT NULL," & _
                                                                "[DFR] NVARCHAR(10) NULL," & _
                                                                "[DTO] NVARCHAR(10) NULL," & _
                                                                "[OTH] NVARCHAR(6) NULL," & _
                                                                "[OEP] NVARCHAR(9) NULL," & _
                                                                "[DOC] NVARCHAR(5) NULL," & _
                                                                "[ANA] NVARCHAR(2000) NULL," & _
                                                                "[PRI] NCHAR(1) NULL," & _
                                                                "[CER] NCHAR(1) NULL," & _
                                                                "[RCR] datetime NOT NULL," & _
                                                                "[RCH] datetime NOT NULL)" & SAdat)    'Anamnézis adatokat tartalmazó tábla
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANAM_PID] ON [ANAM] ([PID])" & SIndex)
        ' The composite ANT+REF index serves queries that filter by both columns together,
        ' alongside the PID index above.
        If Not nErr Then nErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANAM_ANT_REF] ON [ANAM] ([ANT],[REF])" & SIndex)

        ' Any failed step leaves the schema unchanged and the marker unwritten.
        If nErr Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApp.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
            Exit Sub
        End If

        NucleusApp.DBConn.CommitTransaction()

        NucleusApp.DBConn.SetConfig("telroZoTask", "20181025")
    End Sub

#End Region

End Class
