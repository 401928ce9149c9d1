' Brings a practice database forward and starts the desktop program. Each upgrade step creates
' tables and indexes inside one transaction, placing them on the data and index filegroups when a
' separate index file exists. On success it commits and stores a new task marker in the config;
' otherwise it rolls back and shows an error. The maintenance steps convert legacy Data records
' through the DBConvert dialog and prune or derive indicator events in EVNT. They then recompute
' each patient's Indikacio bit field from diagnoses, events, vaccinations and visits before
' raising MaintLevel. Main reads the practice and front-end switches, lets only one copy run per
' practice name through a named mutex, and runs either the GP or the UGY main menu.
Imports System.Globalization
Imports System.Threading
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Partial Public Class NucleusGP

    ''' <summary>
    ''' Creates the invoicing tables and VizsgSzla and seeds the SzlaCikkAr price list. Upgrade8,
    ''' Upgrade9 and Upgrade10 follow the same pattern.
    ''' </summary>
    Private Sub Upgrade7()
        Dim grp_clustered = ""
        Dim grp_nonclustered = ""
        ' With a separate index database file, tables are created ON [Adat] and indexes ON
        ' [Index]. Otherwise both suffixes stay empty and SQL Server uses its default filegroup.
        If NucleusApp.DBConn.IndexDBFileExists Then
            grp_clustered = " ON [Adat]"
            grp_nonclustered = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        ' Every later statement runs only while qryError is still False, so the first failing
        ' command skips all remaining DDL and leads to the rollback branch.
        Dim qryError As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaAFAOssz] ([SzamlaId] [int] NOT NULL,[AfaCsop] [nchar](3) NOT NULL,[AfaNev] [nvarchar](50) NOT NULL,[AfaOssz] [float] NOT NULL,[NettoOssz] [float] NOT NULL,[BruttoOssz] [float] NOT NULL)" + grp_clustered)
        ' The composite key allows one VAT summary row per invoice and VAT group (SzamlaId,
        ' AfaCsop).
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("ALTER TABLE [SzlaAFAOssz] ADD PRIMARY KEY ([SzamlaId],[AfaCsop])")
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaCikkAr] ([ID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL,[Megnevezes] [nvarchar](50) NOT NULL,[OENO] [nchar](5) NULL,[SzJSzam] [nvarchar](11) NULL,[ME] [nvarchar](8) NOT NULL,[DefAr] [float] NULL,[AFACsop] [nchar](3) NOT NULL,[Alapert] bit NULL)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaNAV] ([TaskID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL,[SzamlaId] [int] NOT NULL,[Keresazon] [int] NOT NULL,[Action] [int] NOT NULL,[ActionTime] [datetime] NULL,[HTTPResponse] [int] NULL,[TranID] [nvarchar](16) NULL,[Uzenet] [nvarchar](2000) NULL,[TaxNr] [nvarchar](8) NULL)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_SzlaNAV_SzamlaId] ON [SzlaNAV] ([SzamlaId])" + grp_nonclustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaSzamlak] ([ID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL,[KibocsatoId] [int] NOT NULL,[KibocsatoNev] [nvarchar](50) NOT NULL,[KibocsatoCimsor1] [nvarchar](50) NULL,[KibocsatoCimsor2] [nvarchar](50) NULL,[KibocsatoCimsor3] [nvarchar](100) NULL,[KibocsatoCimsor4] [nvarchar](100) NULL,[VevoId] [int] NOT NULL,[VevoNev] [nvarchar](50) NOT NULL,[VevoCimsor1] [nvarchar](50) NULL,[VevoCimsor2] [nvarchar](50) NULL,[VevoCimsor3] [nvarchar](50) NULL,[Teljesites] [datetime] NOT NULL,[Kibocsatas] [datetime] NOT NULL,[FizMod] [nvarchar](15) NOT NULL,[FizHatido] [datetime] NOT NULL,[Hivatkozas] [nvarchar](100) NULL,[Megjegyzes] [nvarchar](250) NULL,[NettoTotal] [float] NOT NULL,[BruttoTotal] [float] NOT NULL,[Fizetendo] [nvarchar](100) NOT NULL,[Statusz] [int] NOT NULL,[SzamlaSzam] [nvarchar](15) NULL,[CopyPrinted] [int] NOT NULL DEFAULT 0,[Tipus] [int] NOT NULL DEFAULT 1,[RelSzamlaSzam] [nvarchar](15) NULL,[VevoMegj] [nvarchar](50) NULL,[SzamlaFlag] [int] NOT NULL DEFAULT 0)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaTetelsor] ([SzamlaId] [int] NOT NULL,[Sor] [int] NOT NULL DEFAULT 1,[CikkId] [int] NULL,[SzJSzam] [nvarchar](8) NULL,[Megnevezes] [nvarchar](50) NOT NULL,[AfaCsop] [nchar](3) NOT NULL,[Mennyiseg] [float] NOT NULL,[ME] [nvarchar](8) NOT NULL,[AfaErtek] [float] NOT NULL,[NettoEgysegar] [float] NOT NULL,[BruttoEgysegar] [float] NOT NULL,[NettoOssz] [float] NOT NULL,[BruttoOssz] [float] NOT NULL,[Megjegyzes] [nvarchar](50) NULL)" + grp_clustered)
        ' The key (SzamlaId, Sor) makes Sor the position number of a line within one invoice.
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("ALTER TABLE [SzlaTetelsor] ADD PRIMARY KEY ([SzamlaId],[Sor])")
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaVevok] ([ID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL,[VevoNev] [nvarchar](50) NOT NULL,[Cimsor1] [nvarchar](50) NOT NULL,[Cimsor2] [nvarchar](50) NULL,[AdoSzam] [nchar](13) NULL,[CimXML] [nvarchar](300) NULL,[MEGJ] [nvarchar](50) NULL)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [VizsgSzla] ([VizsgID] [bigint] PRIMARY KEY NOT NULL,[BetegId] [bigint] NOT NULL,[NaploSzam] [nchar](9) NOT NULL,[ANTSZKod] [nchar](9) NOT NULL,[OrvosKod] [nchar](5) NOT NULL,[SzlaID] [int] NULL)" + grp_clustered)
        ' The seed inserts are not chained on qryError and their results are ignored. They run
        ' even after a failed CREATE, and a failed insert neither blocks the commit nor shows the
        ' error.
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Vizsgálat',N'alkalom',0,N'TM ')")
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Vizsgálat, vezetői jogosítványhoz',N'alkalom',7200,N'TM ')")
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Vizsgálat, lőfegyver tartásához',N'alkalom',7200,N'TM ')")
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Vizsgálat, vizijármű-vezetői alkalmassági',N'alkalom',7200,N'TM ')")
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Látlelet készítése és kiadása',N'alkalom',3500,N'TM ')")
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Vizsgálat, foglalkoztathatóság szakvéleményezése',N'alkalom',1900,N'TM ')")
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Járványügyi érdekből nem kötelező immunizálás',N'alkalom',2000,N'TM ')")
        ' The marker is written only after a successful commit, so a failed step leaves the
        ' previous marker in place.
        If qryError Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20200625")
        End If
    End Sub
    ''' <summary>
    ''' Adds the EVNT event table that the maintenance steps fill and query by PID, EVG, EVT, REF
    ''' and KEY. The PID, EVG and KEY lookups get their own indexes.
    ''' </summary>
    Private Sub Upgrade8()
        Dim grp_clustered = ""
        Dim grp_nonclustered = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            grp_clustered = " ON [Adat]"
            grp_nonclustered = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim qryError As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [EVNT] ([EID] [int] IDENTITY(1,1) NOT NULL,[PID] [bigint] NOT NULL,[EVG] [nchar](2) NOT NULL,[EVT] [nchar](1) NOT NULL,[DTM] DATETIME NOT NULL,[REF] [bigint] NOT NULL,[KEY] NVARCHAR(36) NULL,[CMT] NVARCHAR(200) NULL,[STA] [int] NOT NULL DEFAULT 0,[Prx] [int] NOT NULL DEFAULT 0,CONSTRAINT [PK_EVNT] PRIMARY KEY ([EID]))" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_PID] ON [EVNT] ([PID])" + grp_nonclustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_EVG] ON [EVNT] ([EVG])" + grp_nonclustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_KEY] ON [EVNT] ([KEY])" + grp_nonclustered)
        If qryError Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20200925")
        End If
    End Sub
    ''' <summary>
    ''' Adds the EDOC table, indexed on (PID, DTY) and on PAR, with the same all-or-nothing chaining
    ''' and marker write.
    ''' </summary>
    Private Sub Upgrade9()
        Dim grp_clustered = ""
        Dim grp_nonclustered = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            grp_clustered = " ON [Adat]"
            grp_nonclustered = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim qryError As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [EDOC] ([EDI] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[PAR] BIGINT NOT NULL,[FRM] NVARCHAR(14) NOT NULL,[DTY] NCHAR(3) NOT NULL,[REF] BIGINT NOT NULL,[DTM] DATETIME NOT NULL,[STS] NCHAR(4) NOT NULL,[DCI] NVARCHAR(38) NULL,[RCI] NVARCHAR(38) NULL,[AXM] NVARCHAR(38) NULL,[ARN] NVARCHAR(38) NULL,[LDT] DATETIME NULL)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EDOC_PID_DTY] ON [EDOC] ([PID],[DTY])" + grp_nonclustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EDOC_PAR] ON [EDOC] ([PAR])" + grp_nonclustered)
        If qryError Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20210215")
        End If
    End Sub
    ''' <summary>
    ''' Creates the three PUPHAX_ tables with their lookup indexes and the ORVOS table in one chain.
    ''' A failure anywhere skips the rest and takes the rollback path.
    ''' </summary>
    Private Sub Upgrade10()
        Dim grp_clustered = ""
        Dim grp_nonclustered = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            grp_clustered = " ON [Adat]"
            grp_nonclustered = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        Dim qryError As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TERMEK] ([ID_TERMEK] BIGINT NOT NULL PRIMARY KEY,[ERV_KEZD] DATETIME NOT NULL,[ERV_VEGE] DATETIME NOT NULL,[TTT] NVARCHAR(9) NOT NULL,[NEV] NVARCHAR(255) NOT NULL,[KISZNEV] NVARCHAR(255) NULL,[ISO] NVARCHAR(15) NULL,[HELYETTESITH] TINYINT NULL,[EGYEDI] TINYINT NULL,[OLDALISAG] TINYINT NULL)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_ISO] ON [PUPHAX_TERMEK] ([ISO])" + grp_nonclustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_TTT] ON [PUPHAX_TERMEK] ([TTT])" + grp_nonclustered)

        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_KATEGTAM] ([ID_KATEGTAM] BIGINT NOT NULL PRIMARY KEY,[TAMALAP_ID] BIGINT NOT NULL,[KATEGORIA] NVARCHAR(1) NOT NULL,[MIN_ELETKOR] TINYINT NULL,[MAX_ELETKOR] TINYINT NULL,[NEM] TINYINT NULL,[KIHI] NVARCHAR(10) NULL,[FELME] NVARCHAR(10) NULL)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_KATEGTAM_TAMALAP_ID] ON [PUPHAX_KATEGTAM] ([TAMALAP_ID])" + grp_nonclustered)

        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TAMALAP] ([ID_TAMALAP] BIGINT NOT NULL PRIMARY KEY,[TERMEK_ID] BIGINT NOT NULL,[ERV_KEZD] DATETIME NOT NULL,[ERV_VEGE] DATETIME NOT NULL,[BESOROLAS] INT NULL)" + grp_clustered)
        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TAMALAP_TERMEK_ID] ON [PUPHAX_TAMALAP] ([TERMEK_ID])" + grp_nonclustered)

        If Not qryError Then qryError = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ORVOS] ([ALAPSZAM] NVARCHAR(6) NOT NULL PRIMARY KEY,[EGNEV] NVARCHAR(100) NOT NULL)" + grp_clustered)
        If qryError Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20211021")
        End If
    End Sub


    Private Sub Maintenance1()
        ' Makes the version-change warning appear at most once, before the first conversion
        ' dialog, however many legacy record types are found.
        Dim bConvertAnnounced = True
        ' TOP(1) 1 yields a value only if at least one row of that RecordType exists, so Nothing
        ' means there is nothing to convert for this step.
        Dim strQry = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType='Oltasok'")
        If strQry IsNot Nothing Then
            If bConvertAnnounced Then DBConvert.ShowVerzioValtWarrning()
            bConvertAnnounced = False
            Dim frmConv = New DBConvert()
            ' Each legacy record type gets its own dialog run with its step number. The form is
            ' disposed right after the modal dialog closes.
            frmConv.ShowDialog(1)
            frmConv.Dispose()
        End If
        strQry = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType='Allergiak'")
        If strQry IsNot Nothing Then
            If bConvertAnnounced Then DBConvert.ShowVerzioValtWarrning()
            bConvertAnnounced = False
            Dim frmConv As New DBConvert
            frmConv.ShowDialog(2)
            frmConv.Dispose()
        End If

        strQry = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType='KronBetegs' OR RecordType='KorBetegs'")
        If strQry IsNot Nothing Then
            If bConvertAnnounced Then DBConvert.ShowVerzioValtWarrning()
            bConvertAnnounced = False
            Dim frmConv As New DBConvert
            frmConv.ShowDialog(3)
            frmConv.Dispose()
        End If

        strQry = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType='Alapstat'")
        If strQry IsNot Nothing Then
            If bConvertAnnounced Then DBConvert.ShowVerzioValtWarrning()
            bConvertAnnounced = False
            Dim frmConv As New DBConvert
            frmConv.ShowDialog(4)
            frmConv.Dispose()
        End If

        ' The flag is not cleared here because no later check reads it.
        strQry = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType='Munkahely'")
        If strQry IsNot Nothing Then
            If bConvertAnnounced Then DBConvert.ShowVerzioValtWarrning()
            Dim frmConv As New DBConvert
            frmConv.ShowDialog(5)
            frmConv.Dispose()
        End If

        ' The order matters: first CV 'A' events that no CV 'B' event points to through REF are
        ' removed. Then the XMLSD CV rows no remaining 'A' event references are removed, including
        ' rows orphaned by the first delete.
        NucleusApp.DBConn.RunSqlCmd("DELETE FROM EVNT WHERE EVG='CV' AND EVT='A' AND EID NOT IN (SELECT REF FROM EVNT WHERE EVG='CV' AND EVT='B')")
        NucleusApp.DBConn.RunSqlCmd("DELETE FROM XMLSD WHERE XTY='CV'AND XID NOT IN (SELECT REF FROM EVNT WHERE EVG='CV' AND EVT='A')")
        ' Sets MaintLevel to 4 even when no conversion dialog ran.
        NucleusApp.DBConn.SetConfig("MaintLevel", 4)
    End Sub
    ''' <summary>
    ''' Normalises indicator events, drops duplicated PERS rows, derives IN events from lab results
    ''' and documents, then recomputes Indikacio and sets MaintLevel to 5.
    ''' </summary>
    Private Sub Maintenance2()
        ' IN events stored with an empty EVT are relabelled as 'F', the type used below for the
        ' document-based events.
        NucleusApp.DBConn.RunSqlCmd("UPDATE EVNT SET EVT='F' WHERE EVG='IN' AND EVT=''")
        ' The HAVING clause matches every TAJ that occurs more than once, so all copies of a
        ' duplicated TAJ are deleted, not just the extra ones.
        NucleusApp.DBConn.RunSqlCmd("DELETE FROM PERS WHERE TAJ IN (SELECT TAJ FROM PERS GROUP BY TAJ HAVING Count(TAJ)>1)")
        If NucleusApp.IsChildPraxis Then
            ' Builds KEY as concatenated two-letter codes from text matches in the lab XML. For
            ' example, an XML containing Transferrin and LDL yields 'AN,LI,'. Rows with no match
            ' are skipped, and the ID NOT IN (REF) filter keeps a rerun from inserting the same
            ' lab record twice.
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO EVNT (PID,EVG,EVT,DTM,REF,[KEY],CMT,STA,Prx) SELECT Root,'IN','L',RecordKey,ID,[IND],'',0,0 FROM (SELECT ID,[Root],[RecordKey], CASE WHEN XML Like '%""Fe%' Or XML Like '%Transferrin%'  Then 'AN,' Else '' END + CASE WHEN XML Like '%Koleszterin%' Or XML Like '%LDH%' Or XML Like '%LDL%' Then 'LI,' Else '' END [IND] FROM Data WHERE RecordType='Labor' AND RecordKey>'2022.01.01') T WHERE IND<>'' AND ID NOT IN (SELECT REF from EVNT WHERE EVG='IN' AND EVT='L')")
        Else
            ' eHR documents whose description contains 'mamm' and were updated within two years
            ' become 'F' events keyed 'MM,', again skipping IDs already present as REF.
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO EVNT (PID,EVG,EVT,DTM,REF,[KEY],CMT,STA,Prx) SELECT [Root],'IN','F',LastUpdated,ID,'MM,','',0,0 FROM Dokumentumok WHERE DocType='eHR dokumentum' AND Description Like '%mamm%' AND LastUpdated>DateAdd(yyyy,-2,Getdate()) AND ID NOT IN (SELECT REF from EVNT WHERE EVG='IN' AND EVT='F')")
            ' Same derivation with the adult code set, always in the order KR, LI, HU, A1, MA. A
            ' result mentioning Creatinin and HgbA1c gets KEY 'KR,A1,'.
            NucleusApp.DBConn.RunSqlCmd("INSERT INTO EVNT (PID,EVG,EVT,DTM,REF,[KEY],CMT,STA,Prx) SELECT Root,'IN','L',RecordKey,ID,[IND],'',0,0 FROM (SELECT ID,[Root],[RecordKey],CASE WHEN XML Like '%Creatinin%' Then 'KR,' Else '' END + CASE WHEN XML Like '%Koleszterin%' Or XML Like '%LDH%' Or XML Like '%LDL%' Then 'LI,' Else '' END + CASE WHEN XML Like '%Húgysav%' Then 'HU,' Else '' END + CASE WHEN XML Like '%HgbA1c%' Then 'A1,' Else '' END + CASE WHEN XML Like '%Albumin%' Then 'MA,' Else '' END [IND] FROM Data WHERE RecordType='Labor' AND RecordKey>'2022.01.01') T WHERE IND<>'' AND ID NOT IN (SELECT REF from EVNT WHERE EVG='IN' AND EVT='L')")
        End If
        ' Runs after the inserts so the freshly derived events already count toward the done bits.
        UpdateIndikacio()
        NucleusApp.DBConn.SetConfig("MaintLevel", 5)
    End Sub

    ''' <summary>
    ''' Fills TAJ.Indikacio: two bits an indicator in the order of the indicators window's columns,
    ''' 1 the patient is in the target group (age, sex, chronic diseases), 3 the indicator is done
    ''' too (the year's indicator events, for mammography and anaemia two years', vaccinations,
    ''' complex screenings, visits). Where nothing recorded tells it done, only the group is marked.
    ''' </summary>
    Private Sub UpdateIndikacio()
        Dim Db = NucleusApp.DBConn.DBClient
        ' Each row pairs a TAJ ID with the patient's Root and personal-data XML. Without a result
        ' table no patient is updated.
        Dim Tbl = Db.RunSqlToTable("SELECT T.ID, D.Root, D.XML FROM TAJ T INNER JOIN Data D ON T.Root=D.Root AND D.RecordType='SzemAdatok'")
        If Tbl Is Nothing Then Return
        ' Each patient's rows of the records that decide the indicators, read once for all patients.
        Dim PerBeteg = Function(Sql As String, Args As Object()) As ILookup(Of Long, String)
                           Dim T = Db.RunSqlToTable(Sql, Args)
                           ' Turns a two-column query into a lookup keyed by the first column as
                           ' Long. Rows with a null key are dropped and null values become "". A
                           ' failed query gives an empty lookup, and a patient missing from a
                           ' lookup gets an empty sequence.
                           Return If(T?.Rows, New DataTable().Rows).Cast(Of DataRow)().Where(Function(R) Not IsDBNull(R(0))).ToLookup(Function(R) CLng(R(0)), Function(R) If(IsDBNull(R(1)), "", Convert.ToString(R(1))))
                       End Function
        Dim Diags = PerBeteg("SELECT PID, BNO FROM DIAG WHERE DGT='K'", {})
        ' Evnt1 keeps IN event keys from the last year and Evnt2 from the last two years, the
        ' longer window the summary gives for mammography and anaemia.
        Dim Evnt1 = PerBeteg("SELECT PID, [KEY] FROM EVNT WHERE EVG='IN' AND DTM>DATEADD(yyyy,-1,GETDATE())", {})
        Dim Evnt2 = PerBeteg("SELECT PID, [KEY] FROM EVNT WHERE EVG='IN' AND DTM>DATEADD(yyyy,-2,GETDATE())", {})
        Dim Oltasok = PerBeteg("SELECT PID, [XML] FROM XMLSD WHERE XTY='OL'", {})
        ' Kartonok.DateOpen is compared with the cut-off as a yyyyMMdd string one year back from
        ' today.
        Dim Esetek = PerBeteg("SELECT Root, [Type] FROM Kartonok WHERE DateOpen>=@D", {"@D", Date.Today.AddYears(-1).ToString("yyyyMMdd")})
        For Each Rec As DataRow In Tbl.Rows
            Dim Root = CLng(Rec(1)), X = Rec(2).ToString
            ' Ho is the age in whole months from SZUL_IDO, and Ev the whole years by integer
            ' division, so 30 months gives Ev = 2.
            Dim Ho = DataModel.Person.CalcEletkor(XmlFunctions.GetXMLAttribute(X, "SZUL_IDO"), DataModel.DateIntervals.Months), Ev = Ho \ 12
            ' Sex is taken as female when the NEM attribute starts with "2".
            Dim No = XmlFunctions.GetXMLAttribute(X, "NEM").StartsWith("2")
            ' The leading comma lets Van match code prefixes. With diagnoses I10 and E119, Bno is
            ' ",I10,E119", and Van("E10,E11") finds ",E11" inside ",E119" and returns True.
            ' Without diagnoses Bno is "," and nothing matches.
            Dim Bno = "," & String.Join(",", Diags(Root))
            Dim Van = Function(k As String) k.Split(","c).Any(Function(b) Bno.Contains("," & b))
            ' The event KEY strings are simply concatenated, for example "KR,LI," plus "MM," gives
            ' "KR,LI,MM,", and later Contains tests look for one code with its comma.
            Dim Ev1 = String.Concat(Evnt1(Root))
            Dim Ev2 = String.Concat(Evnt2(Root))
            ' Collects the vaccine names of vaccinations whose DATUM gives under 12 months from
            ' the same month calculation used for the age, lower-cased so the name checks are
            ' case-insensitive.
            Dim Olt = String.Join(",", Oltasok(Root).
                Where(Function(o) DataModel.Person.CalcEletkor(XmlFunctions.GetXMLAttribute(o, "DATUM"), DataModel.DateIntervals.Months) < 12).
                Select(Function(o) XmlFunctions.GetXMLAttribute(o, "Oltóanyag"))).ToLower
            Dim Lapok = Esetek(Root).ToList()
            Dim Cel(), Kesz() As Boolean
            If NucleusApp.IsChildPraxis Then
                Dim Men = {"men", "bexsero", "neisvac", "trumenba"}.Any(Function(m) Olt.Contains(m)), Tul = Van("E65,E66,E67,E68")
                ' The child practice has nine indicators. The third to fifth and seventh can only
                ' be marked as in the target group, since their Kesz entries are fixed False.
                Cel = {Ho >= 2 AndAlso Ho <= 11, Ho >= 12 AndAlso Ho <= 24, Ho < 36, Ho < 6, Ev < 6, No AndAlso Ev >= 10 AndAlso Ev <= 18, Ev = 5, Tul, Tul}
                ' The last indicator counts as done when at least four VizsgalatiLap records were
                ' opened in the past year.
                Kesz = {Men, Men, False, False, False, Ev2.Contains("AN,"), False, Ev1.Contains("LI,"), Lapok.LongCount(Function(t) t = "VizsgalatiLap") >= 4}
            Else
                Dim Hyp = Van("I10,I11,I12,I13,I15"), Dm = Van("E10,E11,E12,E13,E14")
                ' The adult practice has eleven indicators, using 22 bits of the Integer. The
                ' fourth and fifth are never set because their Cel entries are False.
                Cel = {Ev >= 60, No AndAlso Ev >= 45 AndAlso Ev <= 65, Ev >= 65, False, False, Hyp, Hyp OrElse Dm, Hyp OrElse Dm, Van("I21,I22,Z951,Z955"), Dm, Dm}
                Kesz = {Olt.Contains("flu") OrElse Olt.Contains("grip"), Ev2.Contains("MM,"), Lapok.Contains("SZURES1"), False, False, Ev1.Contains("KR,"), Ev1.Contains("LI,"), Ev1.Contains("HU,"), False, Ev1.Contains("A1,"), Ev1.Contains("MA,")}
            End If
            Dim Ind As Integer = 0
            For I As Integer = 0 To Cel.Length - 1
                ' For example, an adult aged 70 with hypertension, a flu vaccination and a KR
                ' event but no other event or SZURES1 gets 3 (I0) + 1<<4 (I2) + 3<<10 (I5) + 1<<12
                ' (I6) + 1<<14 (I7) = 23571.
                If Cel(I) Then Ind += If(Kesz(I), 3, 1) << (2 * I)
            Next
            ' One parametrised update per TAJ row, so Indikacio is overwritten even when it comes
            ' out as 0.
            Db.RunParametricSql("UPDATE TAJ SET Indikacio=@I WHERE ID=@ID", "@I", Ind, "@ID", Rec(0))
        Next
    End Sub

End Class
''' <summary>
''' Holds the process entry point and the front-end instance that Main creates, only one of which is
''' ever set per run.
''' </summary>
Module Program
    Friend GP As NucleusGP
    Friend UGY As NucleusUGY
    ''' <summary>
    ''' Caches the shared application object that Main configures before any form is created.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    <STAThread>
    Sub Main()
        Dim bCreatedNew As Boolean = False
        Dim cmd() As String = Environment.GetCommandLineArgs
        Dim sPraxis As String = "1"
        NucleusApp.FrontEnd = NucleusApplication.FE.Doku
        NucleusApp.Ver = My.Application.Info.Version.ToString
        NucleusApp.SWInfo = $"Nucleus GP {NucleusApp.Ver}"
        NucleusApp.RegBase = "Software\telroZo\Nucleus\GP"
        NucleusApp.Banner = $"Készült a {NucleusApp.SWInfo} szoftverrel"
        NucleusApp.AppDataFolder = $"{Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)}\telroZo\Nucleus\GP"

        ' Registered before Application.Run so unhandled exceptions on the UI thread reach the
        ' shared handler.
        AddHandler Application.ThreadException, AddressOf NucleusApplication.ExceptionHandler

        If cmd.Length > 0 Then
            For Each sElem In cmd
                Select Case True
                    ' The prefix test ignores case and Substring(8) skips "/praxis=". "/praxis=2"
                    ' gives sPraxis "2", "2" appended to RegBase, config file "2.config" and mutex
                    ' "NucleusGP_2". With several such switches RegBase collects every value while
                    ' sPraxis keeps the last.
                    Case sElem.StartsWith("/praxis=", True, CultureInfo.CurrentCulture)
                        sPraxis = sElem.Substring(8)
                        NucleusApp.RegBase &= sPraxis
                        NucleusApp.AppConfigFile = $"{sPraxis}.config"
                    ' Unlike /praxis=, this test uses the default culture-sensitive,
                    ' case-sensitive comparison.
                    Case sElem.StartsWith("/ugy")
                        NucleusApp.FrontEnd = NucleusApplication.FE.UGY
                End Select
            Next
        End If
        ' The mutex name includes the practice, so different practices can run side by side while
        ' a second start of the same practice gets bCreatedNew = False. The Using block holds the
        ' mutex until the menu form's message loop ends.
        Using nucleusMutex As New Mutex(True, $"NucleusGP_{sPraxis}", bCreatedNew)
            If bCreatedNew Then
                Application.EnableVisualStyles()
                Application.SetCompatibleTextRenderingDefault(False)

                NucleusApp.AddLogEntry(0, "A Nucleus GP alkalmazás elindult.")
                If NucleusApp.FrontEnd = NucleusApplication.FE.UGY Then
                    UGY = New NucleusUGY
                    Application.Run(UGY.MainMenu)
                Else
                    GP = New NucleusGP
                    Application.Run(GP.MainMenu)
                End If
            Else
                ' The second copy only shows a notice and logs the refused start, then exits
                ' without opening any window.
                NucleusApplication.ShowInfo("Nucleus GP", "<br/>Az alkalmazás már fut ezen a számítógépen. Még egy példányban nem lehet elindítani!", Nothing)
                NucleusApp.AddLogEntry(1, "Többszöri indítás nem lehetséges.")
            End If
        End Using
    End Sub

End Module
