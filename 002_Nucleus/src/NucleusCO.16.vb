' Holds the database schema upgrade steps and the EESZT session and window handling of NucleusCO.
' Each UpgradeN method builds a batch of CREATE TABLE and CREATE INDEX statements and runs them in
' one transaction on NucleusApp.DBConn. On success it stores a new value under the task marker
' config entry, so the marker reflects the last completed step. The EESZT part creates one
' EESZTService in the EESZT field on first login. It opens the login, e-prescription sender and
' EHR download windows, keeping the login and EHR windows as single instances in
' NucleusApp.AppForms. It also queues marked table rows as EESZT tasks and then calls
' ProcessTasks.
Imports DevComponents.DotNetBar
Imports telroZo.Common.Models
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.EESZT
Imports telroZo.Nucleus.nedRecept

Partial Public Class NucleusCO

#Region "Upgrade data"
    ''' <summary>
    ''' Creates the text, XML, diagnosis, EESZT task and task log, image and ANTSZINT tables with
    ''' their indexes as one unit, so a failure in any statement leaves none of them behind.
    ''' </summary>
    Private Sub Upgrade1()
        ' telroZo Nucleus alfa9
        ' TableID mezők növelése

        Dim SErr As Boolean
        ' Both suffixes stay empty by default, so each statement ends at its closing parenthesis.
        ' When a separate index database file exists, tables get " ON [Adat]" and indexes get " ON
        ' [Index]", which is the SQL Server filegroup clause. For example, the first index becomes
        ' "CREATE INDEX [IX_TEXTD_PID_TTY] ON [TEXTD] ([PID],[TTY]) ON [Index]".
        Dim SAdat As String = ""
        Dim SIndex As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            SAdat = " ON [Adat]"
            SIndex = " ON [Index]"
        End If
        ' The transaction is opened before the first statement so every create below is either
        ' committed together or rolled back together.
        NucleusApp.DBConn.BeginTransaction()
        ' RunSqlCmd returns True on success and SErr keeps its negation. Every later statement is
        ' guarded by If Not SErr, so nothing runs after the first failure. For example, if
        ' creating XMLSD fails, its indexes and all later tables are skipped, and the rollback
        ' also undoes TEXTD and its two indexes.
        SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE TEXTD ([TID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," &
            "[PID] BIGINT NOT NULL," &
            "[REF] BIGINT NULL," &
            "[TTY] NCHAR(2) NOT NULL," &
            "[PRI] NCHAR(1) NULL," &
            "[TXT] NVARCHAR(2000) NOT NULL," &
            "[RCR] datetime NOT NULL," &
            "[RCH] datetime NOT NULL" &
            ")" & SAdat)
        ' Both TEXTD indexes lead with PID; the second adds REF between PID and TTY.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_TTY] ON [TEXTD] (" &
            "[PID]," &
            "[TTY]" &
            ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_REF_TTY] ON [TEXTD] (" &
            "[PID]," &
            "[REF]," &
            "[TTY]" &
            ")" & SIndex)
        ' XMLSD follows the TEXTD layout but stores its payload in an NTEXT column and adds a KEY
        ' column of up to 50 characters.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE XMLSD ([XID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), " &
            "[PID] BIGINT NOT NULL, " &
            "[XTY] NCHAR(2) NOT NULL, " &
            "[REF] BIGINT NULL, " &
            "[KEY] NVARCHAR(50) NOT NULL, " &
            "[XML] NTEXT NOT NULL, " &
            "[RCR] datetime NOT NULL, " &
            "[RCH] datetime NOT NULL" &
            ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY] ON [XMLSD] (" &
            "[PID]," &
            "[XTY]" &
            ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_XMLSD_PID_XTY_REF] ON [XMLSD] (" &
            "[PID]," &
            "[XTY]," &
            "[REF]" &
            ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [DIAG] ([DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," &
            "[PID] BIGINT NOT NULL," &
            "[DGT] NCHAR(1) NOT NULL," &
            "[REF] BIGINT NULL," &
            "[BNO] NCHAR(5) NOT NULL," &
            "[BNT] NVARCHAR(100) NULL," &
            "[DTM] NCHAR(10) NULL," &
            "[RCD] NCHAR(1) NULL," &
            "[CMT] NVARCHAR(200) NULL," &
            "[RCR] datetime NOT NULL," &
            "[RCH] datetime NOT NULL" &
            ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT] ON [DIAG] (" &
            "[PID]," &
            "[DGT]" &
            ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_DIAG_PID_DGT_REF] ON [DIAG] (" &
            "[PID]," &
            "[DGT]," &
            "[REF]" &
            ")" & SIndex)
        ' EETD has no PID column; it is indexed by STA alone, by ETY with REF, and by EID with
        ' EVS.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETD ([EED] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," &
            "[ETY] NCHAR(2) NOT NULL," &
            "[REF] BIGINT NOT NULL," &
            "[DTM] DATETIME NOT NULL," &
            "[STA] INT NOT NULL," &
            "[EEP] BIGINT NULL," &
            "[EID] NVARCHAR(30) NULL," &
            "[EVS] BIGINT NULL," &
            "[GID] NVARCHAR(30) NULL," &
            "[EDT] DATETIME NULL" &
            ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_STA] ON [EETD] (" &
            "[STA]" &
            ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_ETY_REF] ON [EETD] (" &
            "[ETY]," &
            "[REF]" &
            ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETD_EID_EVS] ON [EETD] (" &
            "[EID]," &
            "[EVS]" &
            ")" & SIndex)
        ' EETL rows carry the EETD key in their EED column, but no foreign key constraint is
        ' declared, so keeping the two tables consistent rests with the code that writes them.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE EETL ([EEL] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," &
            "[EED] BIGINT NOT NULL," &
            "[UID] NVARCHAR(15) NOT NULL," &
            "[ECD] INT," &
            "[RES] INT," &
            "[BCN] NVARCHAR(1000)," &
            "[ERR] NVARCHAR(1000)," &
            "[DTM] DATETIME NULL" &
            ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_EED] ON [EETL] (" &
            "[EED]" &
            ")" & SIndex)

        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EETL_DTM] ON [EETL] (" &
            "[DTM]" &
            ")" & SIndex)

        ' IMGD holds one IMAGE value per row with only its identity primary key and creation time.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [IMGD] ([IID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," &
            "[IMG] IMAGE NOT NULL," &
            "[RCR] datetime NOT NULL" &
            ")" & SAdat)

        ' ANTSZINT gets an INT identity column and a single index on KGY_KOD.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ANTSZINT] (" &
            "[ID] INT IDENTITY (1, 1) NOT NULL, " &
            "[KGY_KOD] NCHAR(9) NOT NULL, " &
            "[INT_KOD] NCHAR(4) NOT NULL, " &
            "[EGYSKOD] NCHAR(9) NULL, " &
            "[OTH_KOD] NCHAR(6) NOT NULL, " &
            "[SZAKKOD] NVARCHAR(4) NULL" &
            ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANTSZINT_KGY] ON [ANTSZINT] (" &
            "[KGY_KOD]" &
            ")" & SIndex)

        ' On failure the whole batch is rolled back and an error is shown; the marker entry is
        ' left as it was.
        If SErr Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            ' The marker is written only after a successful commit, so a failed upgrade never
            ' moves "telroZoTask" forward.
            NucleusApp.DBConn.SetConfig("telroZoTask", "20180125")
        End If
    End Sub
    ''' <summary>
    ''' Creates the Users, PERS, ECRD and ANAM tables in one transaction, using the same
    ''' stop-at-first-failure chain as the previous step.
    ''' </summary>
    Private Sub Upgrade2()
        ' telroZo Nucleus alfa10
        ' Adatbázis struktúra bővítése - USERS, PERS, ECRD, ANAM

        Dim SErr As Boolean
        Dim SAdat As String = ""
        Dim SIndex As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            SAdat = " ON [Adat]"
            SIndex = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        ' The Users primary key spans four columns, so one UserKod may appear several times under
        ' a different UserType, RecId or Provider. Provider defaults to 000000000 and
        ' VizsgLapVersion to 0.
        SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [Users] (" &
                    "[UserType] nchar(1) NOT NULL, " &
                    "[UserKod] [nchar](7) NOT NULL, " &
                    "[UserNev] nvarchar(50) NOT NULL, " &
                    "[Provider] nchar(9) NOT NULL DEFAULT 000000000, " &
                    "[RecId] bigint NOT NULL, " &
                    "[VizsgLapVersion] int NOT NULL DEFAULT 0, " &
                    "[Aktiv] bit NOT NULL, " &
                    "[GoogleCalId] nvarchar(100) NULL, " &
                    "CONSTRAINT [PK_Users] PRIMARY KEY ([UserType],[UserKod],[RecID],[Provider])" &
                    ")" & SAdat)
        ' PERS rows get an identity PID; TAJ and DOB are the only indexed columns besides the key.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PERS] ([PID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), " &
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
                    "[RCH] DATETIME NOT NULL" &
                    ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_PERS_TAJ] ON [PERS] ([TAJ])" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_PERS_DOB] ON [PERS] ([DOB])" & SIndex)
        ' ECRD is keyed by its IDN string rather than by an identity column.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ECRD] ([IDN] NVARCHAR(25) NOT NULL PRIMARY KEY, " &
                    "[COU] NCHAR(2) NOT NULL, " &
                    "[STA] int NOT NULL, " &
                    "[VTO] datetime NOT NULL, " &
                    "[EDT] NVARCHAR(229) NOT NULL, " &
                    "[RCR] datetime NOT NULL, " &
                    "[RCH] datetime NOT NULL" &
                    ")" & SAdat)

        ' ANAM has the same PID and REF pattern as the earlier tables, with a free-text ANA column
        ' of up to 2000 characters.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ANAM] ([AID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," &
                                      "[PID] BIGINT NOT NULL," &
                                      "[ANT] NCHAR(1) NOT NULL," &
                                      "[REF] BIGINT NULL," &
                                      "[DFR] NVARCHAR(10) NULL," &
                                      "[DTO] NVARCHAR(10) NULL," &
                                      "[OTH] NVARCHAR(6) NULL," &
                                      "[OEP] NVARCHAR(9) NULL," &
                                      "[DOC] NVARCHAR(5) NULL," &
                                      "[ANA] NVARCHAR(2000) NULL," &
                                      "[PRI] NCHAR(1) NULL," &
                                      "[CER] NCHAR(1) NULL," &
                                      "[RCR] datetime NOT NULL," &
                                      "[RCH] datetime NOT NULL" &
                                      ")" & SAdat)
        ' Like the other indexes in this method, this one gets the index suffix.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANAM_PID] ON [ANAM] ([PID])" & SIndex)
        ' This index leads with ANT rather than PID, so it serves lookups by type and reference
        ' without a patient id.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_ANAM_ANT_REF] ON [ANAM] (" &
                                      "[ANT]," &
                                      "[REF]" &
                                      ")" & SIndex)

        If SErr Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            ' Written only after the commit succeeds, so a rolled-back batch never advances the
            ' marker.
            NucleusApp.DBConn.SetConfig("telroZoTask", "20180525")
        End If
    End Sub
    ''' <summary>
    ''' Creates the EDOC table and its two indexes in one transaction, then advances the marker.
    ''' </summary>
    Private Sub Upgrade3()
        ' telroZo Nucleus alfa17
        ' EDOC frissítése

        Dim SErr As Boolean
        Dim SAdat As String = ""
        Dim SIndex As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            SAdat = " ON [Adat]"
            SIndex = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [EDOC] (" &
          "[EDI] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1)," &
          "[PID] BIGINT NOT NULL," &
          "[PAR] BIGINT NOT NULL," &
          "[FRM] NVARCHAR(14) NOT NULL," &
          "[DTY] NCHAR(3) NOT NULL," &
          "[REF] BIGINT NOT NULL," &
          "[DTM] DATETIME NOT NULL," &
          "[STS] NCHAR(4) NOT NULL," &
          "[DCI] NVARCHAR(38) NULL," &
          "[RCI] NVARCHAR(38) NULL," &
          "[AXM] NVARCHAR(38) NULL," &
          "[ARN] NVARCHAR(38) NULL," &
          "[LDT] DATETIME NULL" &
          ")" & SAdat)
        ' One index covers PID with DTY; a separate one covers PAR alone.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EDOC_PID_DTY] ON [EDOC] (" &
          "[PID]," &
          "[DTY]" &
          ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EDOC_PAR] ON [EDOC] (" &
          "[PAR]" &
          ")" & SIndex)

        If SErr Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20210215")
        End If
    End Sub
    ''' <summary>
    ''' Creates the PUPHAX product, category and base tables and the ORVOS table in one transaction.
    ''' None of these keys use IDENTITY, so every insert must supply its own id.
    ''' </summary>
    Private Sub Upgrade4()

        Dim SErr As Boolean
        Dim SAdat As String = ""
        Dim SIndex As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            SAdat = " ON [Adat]"
            SIndex = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()

        ' PUPHAX_TERMEK is indexed on ISO and TTT in addition to its ID_TERMEK key.
        SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TERMEK] (" &
          "[ID_TERMEK] BIGINT NOT NULL PRIMARY KEY," &
          "[ERV_KEZD] DATETIME NOT NULL," &
          "[ERV_VEGE] DATETIME NOT NULL,[TTT] NVARCHAR(9) NOT NULL," &
          "[NEV] NVARCHAR(255) NOT NULL,[KISZNEV] NVARCHAR(255) NULL," &
          "[ISO] NVARCHAR(15) NULL," &
          "[HELYETTESITH] TINYINT NULL," &
          "[EGYEDI] TINYINT NULL," &
          "[OLDALISAG] TINYINT NULL" &
          ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_ISO] ON [PUPHAX_TERMEK] (" &
          "[ISO]" &
          ")" & SIndex)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_TTT] ON [PUPHAX_TERMEK] (" &
          "[TTT]" &
          ")" & SIndex)

        ' PUPHAX_KATEGTAM points to PUPHAX_TAMALAP through TAMALAP_ID, and PUPHAX_TAMALAP points
        ' to PUPHAX_TERMEK through TERMEK_ID. Each link column gets its own index, but no foreign
        ' keys are declared.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_KATEGTAM] (" &
          "[ID_KATEGTAM] BIGINT NOT NULL PRIMARY KEY," &
          "[TAMALAP_ID] BIGINT NOT NULL," &
          "[KATEGORIA] NVARCHAR(1) NOT NULL," &
          "[MIN_ELETKOR] TINYINT NULL," &
          "[MAX_ELETKOR] TINYINT NULL," &
          "[NEM] TINYINT NULL," &
          "[KIHI] NVARCHAR(10) NULL," &
          "[FELME] NVARCHAR(10) NULL" &
          ")" & SAdat)
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_KATEGTAM_TAMALAP_ID] ON [PUPHAX_KATEGTAM] (" &
          "[TAMALAP_ID]" &
          ")" & SIndex)

        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TAMALAP] (" &
          "[ID_TAMALAP] BIGINT NOT NULL PRIMARY KEY," &
          "[TERMEK_ID] BIGINT NOT NULL," &
          "[ERV_KEZD] DATETIME NOT NULL," &
          "[ERV_VEGE] DATETIME NOT NULL," &
          "[BESOROLAS] INT NULL" &
          ")" & SAdat)

        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TAMALAP_TERMEK_ID] ON [PUPHAX_TAMALAP] (" &
          "[TERMEK_ID]" &
          ")" & SIndex)

        ' ORVOS is keyed by the six-character ALAPSZAM value.
        If Not SErr Then SErr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ORVOS] (" &
          "[ALAPSZAM] NVARCHAR(6) NOT NULL PRIMARY KEY," &
            "[EGNEV] NVARCHAR(100) NOT NULL" &
          ")" & SAdat)

        If SErr Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20211021")
        End If
    End Sub
    ''' <summary>
    ''' Checks for EVNT first; if it already exists, only the marker is written and no transaction
    ''' is opened, so running this step again does nothing else.
    ''' </summary>
    Private Sub Upgrade5()
        If NucleusApp.DBConn.IsTableExists("EVNT") Then
            NucleusApp.DBConn.SetConfig("telroZoTask", "20240825")
            Return
        End If
        Dim serr As Boolean
        Dim sAdat As String = ""
        Dim sIndex As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            sAdat = " ON [Adat]"
            sIndex = " ON [Index]"
        End If

        NucleusApp.DBConn.BeginTransaction()
        ' EVNT uses an INT identity key under the named constraint PK_EVNT, and both STA and Prx
        ' default to 0 when an insert omits them.
        serr = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [EVNT] (" &
                                               "[EID] [int] IDENTITY(1,1) NOT NULL," &
                                               "[PID] [bigint] NOT NULL," &
                                               "[EVG] [nchar](2) NOT NULL," &
                                               "[EVT] [nchar](1) NOT NULL," &
                                               "[DTM] DATETIME NOT NULL," &
                                               "[REF] [bigint] NOT NULL," &
                                               "[KEY] NVARCHAR(36) NULL," &
                                               "[CMT] NVARCHAR(200) NULL," &
                                               "[STA] [int] NOT NULL DEFAULT 0," &
                                               "[Prx] [int] NOT NULL DEFAULT 0," &
                                               "CONSTRAINT [PK_EVNT] PRIMARY KEY ([EID])" &
                                               ")" & sAdat)

        ' Three single-column indexes are added on PID, EVG and KEY, each placed with the index
        ' suffix.
        If Not serr Then serr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_PID] ON [EVNT] ([PID])" & sIndex)
        If Not serr Then serr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_EVG] ON [EVNT] ([EVG])" & sIndex)
        If Not serr Then serr = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_KEY] ON [EVNT] ([KEY])" & sIndex)

        ' Same ending as the other steps: roll back and show the error on failure, otherwise
        ' commit and write the marker.
        If serr Then
            NucleusApp.DBConn.RollbackTransaction()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20240825")
        End If

    End Sub
    ''' <summary>
    ''' Probes the Data table for any row whose RecordType is 'Gondozasok'; TOP(1) 1 lets the query
    ''' stop at the first match.
    ''' </summary>
    Private Sub DataConv()
        Dim first = True

        ' Gondozások konvertálása
        Dim piDB As Object
        piDB = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType='Gondozasok'")
        ' Only when the probe returns a value are the warning and the modal DBConvert dialog
        ' shown. The dialog is opened with argument 6 and disposed as soon as ShowDialog returns.
        If piDB IsNot Nothing Then
            ' Azt csak az első átalakítás elött mutatja ki (more ez még a Task alatt nem fog lefutni)
            If first Then DBConvert.ShowVerzioValtWarrning()
            first = False
            Dim DBC As New DBConvert
            DBC.ShowDialog(6)
            DBC.Dispose()
        End If
    End Sub
#End Region

#Region "EESZT"

    ''' <summary>
    ''' Returns False while no EESZTService has been created; AndAlso keeps BCPMode from being read
    ''' on Nothing.
    ''' </summary>
    Private ReadOnly Property EESZTBCPOn As Boolean
        Get
            Return EESZT IsNot Nothing AndAlso EESZT.BCPMode
        End Get
    End Property

    ''' <summary>
    ''' Prepares EESZT use at startup. It switches on test mode for the test config file or the
    ''' listed provider ids, and enables the EHR downloader and EESZT menu only for a six-character
    ''' OTHAzon. It then sets the target framework, forces EESZT use and, under ACLs, passes the
    ''' logged-in user id to EESZTService.
    ''' </summary>
    Private Sub EESZTInit()

        ' Tesztelés ellenőrzése
        If NucleusApp.AppConfigFile = "TST.config" OrElse NucleusApp.SzolgaltatoAdatok.OTHAzon = "200087" OrElse NucleusApp.SzolgaltatoAdatok.Azonosito = "123456789" Then ' Ez hamis résztvevő azonosítókat tartalmaz!!!
            ' Testing stays set for the rest of the session; the menu is switched to its test mode
            ' at the same time.
            Testing = True
            MainMenu.SetTestMode()
        End If

        ' Any other OTHAzon length leaves the EHR downloader and the EESZT menu as they were.
        If NucleusApp.SzolgaltatoAdatok.OTHAzon.Length = 6 Then
            EHRDLR.Enabled = True
            MainMenu.EnableEESZT(True)
        End If
        NucleusApp.TargetFramework = TargetFrameWork.NETf45 ' Az EESZT csak 4.5 -tel működik
        EESZTForcedUse = True

        ' SetUID is called on the EESZTService type itself, so it applies before or without a
        ' service instance in EESZT.
        If NucleusApp.UseACLs Then
            EESZTService.SetUID(NucleusApp.LoggedInUser.UserID)
        End If
    End Sub

    ''' <summary>
    ''' The three IsEESZTOK wrappers call EESZTFunctions.IsEESZTOK with the current service. The
    ''' overload taking orvos passes True as the last argument, while the silent variant and the
    ''' parameterless one pass False.
    ''' </summary>
    Private Function IsEESZTOK() As Boolean
        Return EESZTFunctions.IsEESZTOK(EESZT, False, Nothing, False)
    End Function

    Private Function IsEESZTOK(orvos As Boolean) As Boolean
        Return EESZTFunctions.IsEESZTOK(EESZT, orvos, Nothing, True)
    End Function

    Private Function IsEESZTOKSilent(orvos As Boolean) As Boolean
        Return EESZTFunctions.IsEESZTOK(EESZT, orvos, Nothing, False)
    End Function

    ''' <summary>
    ''' Creates the service only once; later calls reuse the existing EESZT and just bring up the
    ''' login window.
    ''' </summary>
    Private Sub EESZTLogin()

        If EESZT Is Nothing Then

            ' Any login window still open is closed before the first service is created. Closing
            ' it raises FormClosed, so eesztLoginDlg_Closed clears the slot and OpenLoginDlg then
            ' builds a new form bound to the new service.
            If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then NucleusApp.AppForms.EESZTLogin.Close()

            ' The service is built from the stored client certificate config value, the logged-in
            ' user, "CO", and the provider OTHAzon prefixed with "E", plus the provider Azonosito.
            EESZT = New EESZTService(NucleusApp.DBConn.GetConfig("EESZTClientCert"),
                                     NucleusApp.LoggedInUser,
                                     False, "CO", "E" &
                NucleusApp.SzolgaltatoAdatok.OTHAzon, NucleusApp.SzolgaltatoAdatok.Azonosito, 0, "", False)

            ' The progress handler is attached only here at creation, so repeated logins do not
            ' attach it twice.
            AddHandler EESZT.ProgressChanged, AddressOf EESZTProgressHandler
        End If

        OpenLoginDlg()
    End Sub

    ''' <summary>
    ''' Keeps a single login window. An existing one is restored and brought to front, otherwise a
    ''' new one is created, stored in NucleusApp.AppForms.EESZTLogin and shown modelessly.
    ''' </summary>
    Private Sub OpenLoginDlg()

        If NucleusApp.AppForms.EESZTLogin IsNot Nothing Then
            NucleusApp.AppForms.EESZTLogin.WindowState = FormWindowState.Normal
            NucleusApp.AppForms.EESZTLogin.BringToFront()
        Else
            ' Ez a kártyaolvasó login form kérdezi ki a tartományi azonosítót a konfigra való mentéshez
            Dim EESZTLoginForm = New AuthenticationForm(EESZT, MainMenu, NucleusApp.LoggedInUser.Azonosito)
            NucleusApp.AppForms.EESZTLogin = EESZTLoginForm
            ' Both handlers are removed again in eesztLoginDlg_Closed, which also clears the
            ' stored form so the next call creates a fresh one.
            AddHandler EESZTLoginForm.FormClosed, AddressOf eesztLoginDlg_Closed
            AddHandler EESZTLoginForm.MenuClick, AddressOf eesztLoginDlg_MenuClick
            NucleusApp.AppForms.EESZTLogin.Show()
        End If
    End Sub

    ''' <summary>
    ''' The sender is cast to ToolStripMenuItem and dispatched by its Name. "ERCPTS" opens the
    ''' e-prescription sender, "EKATQRY" opens the EHR window on page 1 with no TAJ, and any other
    ''' name is ignored.
    ''' </summary>
    Private Sub eesztLoginDlg_MenuClick(sender As Object, e As EventArgs)
        Select Case CType(sender, ToolStripMenuItem).Name
            Case "ERCPTS"
                ERCSND_Click(sender, e)

            Case "EKATQRY"
                OpenEHRDlr(1, "")

        End Select
    End Sub

    ''' <summary>
    ''' Detaches the handlers added in OpenLoginDlg before disposing the form, then empties the slot
    ''' so OpenLoginDlg knows to build a new window.
    ''' </summary>
    Private Sub eesztLoginDlg_Closed(sender As Object, e As EventArgs)
        With DirectCast(NucleusApp.AppForms.EESZTLogin, AuthenticationForm)
            RemoveHandler .FormClosed, AddressOf eesztLoginDlg_Closed
            RemoveHandler .MenuClick, AddressOf eesztLoginDlg_MenuClick
        End With
        NucleusApp.AppForms.EESZTLogin.Dispose()
        NucleusApp.AppForms.EESZTLogin = Nothing
    End Sub

    Private Sub EHRDLR_Click(sender As Object, e As EventArgs)
        OpenEHRDlr(1, "")
    End Sub

    ''' <summary>
    ''' Runs the e-prescription sender as a modal dialog. Handlers are attached before ShowDialog
    ''' and removed after it returns, then the dialog is disposed and the shared ERCPS field is
    ''' cleared.
    ''' </summary>
    Private Sub ERCSND_Click(sender As Object, e As EventArgs)
        ' The delegate is kept in a local so the same instance is used for both AddHandler and
        ' RemoveHandler.
        Dim sendingHandler As EventHandler = AddressOf EESZTFunctions.SendEReceptEvnt
        ERCPS = New ERcptSender(EESZT)
        AddHandler ERCPS.RcptSending, sendingHandler
        AddHandler ERCPS.RcptClicked, AddressOf ReceptClick
        ERCPS.ShowDialog()
        RemoveHandler ERCPS.RcptSending, sendingHandler
        RemoveHandler ERCPS.RcptClicked, AddressOf ReceptClick
        ERCPS.Dispose()
        ERCPS = Nothing
    End Sub

    ''' <summary>
    ''' Keeps a single EHR window. If one is open it is restored and given the new TAJ and page,
    ''' otherwise a new eHRComm is created with the current service and stored in
    ''' NucleusApp.AppForms.EHRDldr.
    ''' </summary>
    Private Sub OpenEHRDlr(page As Integer, taj As String)
        If NucleusApp.AppForms.EHRDldr IsNot Nothing Then
            With CType(NucleusApp.AppForms.EHRDldr, eHRComm)
                .WindowState = FormWindowState.Normal
                .SetTAJ(taj, page)
                .BringToFront()
            End With
        Else
            Dim eHRFormW = New eHRComm(EESZT, taj, page)
            NucleusApp.AppForms.EHRDldr = eHRFormW
            ' Patient search requests from the EHR window are routed to NucleusApp.PatientSearch
            ' until the window closes.
            AddHandler eHRFormW.SearchForPatient, AddressOf NucleusApp.PatientSearch
            AddHandler eHRFormW.FormClosed, AddressOf eHRFormW_Closed
            NucleusApp.AppForms.EHRDldr.Show()
        End If
    End Sub

    ''' <summary>
    ''' Undoes the two AddHandler calls from OpenEHRDlr, disposes the window and empties the slot so
    ''' the next OpenEHRDlr creates a new one.
    ''' </summary>
    Private Sub eHRFormW_Closed(sender As Object, e As EventArgs)
        With CType(NucleusApp.AppForms.EHRDldr, eHRComm)
            RemoveHandler .FormClosed, AddressOf eHRFormW_Closed
            RemoveHandler .SearchForPatient, AddressOf NucleusApp.PatientSearch
        End With
        NucleusApp.AppForms.EHRDldr.Dispose()
        NucleusApp.AppForms.EHRDldr = Nothing
    End Sub

    ''' <summary>
    ''' Queues a "PO" task for every row marked "+" and tells the user whether anything was queued,
    ''' using the table's form as owner.
    ''' </summary>
    Private Sub EESZTQueueProAddOlt(table As nedTableView)

        Dim anysent = False
        ' Every row is cast to OltasRec, so the table must contain only such rows.
        For Each orw As OltasRec In table.Rows
            If orw.EESZT.Value.ToString = "+" Then ' Csak a +-osokból csinálunk adatbázis bejegyzést
                EESZTService.QueueTask("PO", orw.ID, 0)
                anysent = True ' Legalább egy orvos küldés volt 
            End If
        Next

        If anysent Then
            telroZo.Nucleus.NucleusApplication.ShowInfo("eProfil frissítés", "A kijelölt oltás(ok) eProfilba történő beküldése elkezdődött.", CType(table, Control).FindForm)
        Else
            telroZo.Nucleus.NucleusApplication.ShowInfo("eProfil frissítés", "Nincs kijelölve egy oltás sem!", CType(table, Control).FindForm)
        End If

        ' ProcessTasks runs even when no row was queued.
        ProcessTasks()
    End Sub

    ''' <summary>
    ''' Same flow as the vaccination variant, but rows are cast to GyogyszerRec and queued as "PR"
    ''' tasks.
    ''' </summary>
    Private Sub EESZTQueueProAddRec(table As nedTableView)

        Dim anysent = False
        For Each orw As GyogyszerRec In table.Rows
            If orw.EESZT.Value.ToString = "+" Then ' Csak a +-osokból csinálunk adatbázis bejegyzést
                EESZTService.QueueTask("PR", orw.ID, 0)
                anysent = True ' Legalább egy orvos küldés volt 
            End If
        Next

        If anysent Then
            NucleusApplication.ShowInfo("eProfil frissítés", "A kijelölt receptek eProfilba történő beküldése elkezdődött.",
                                        CType(table, Control).FindForm)

        Else
            NucleusApplication.ShowInfo("eProfil frissítés", "Nincs kijelölve egy recept sem!", CType(table, Control).FindForm)
        End If

        ProcessTasks()

    End Sub

    ''' <summary>
    ''' Az autómatikus feltöltés, kézi üzenetküldés is ezzel történik
    ''' </summary>
    Private Function ProfileUpdate(records As List(Of RecordView), tipus As String, resendfailed As Boolean, ByRef anyfailed As Boolean) As Boolean
        ' The outcome depends on each row's mark and on resendfailed. With resendfailed False, "+"
        ' rows are queued, "?" rows are restarted and "!" rows set anyfailed. With resendfailed
        ' True, only "!" rows are restarted, and the return value stays False. For example, marks
        ' "+", "!", "?" with False queue the first, restart the third, set anyfailed and return
        ' True. anyfailed is only ever set to True, so the caller must start it at False.
        Dim anysent As Boolean = False
        For Each eRec As EESZTRec In records
            If resendfailed = False Then
                ' Minden küldésre kijelölt sor beküldésre kerül a szolgáltatásbuszra

                If eRec.EESZT.Value.ToString = "+" Then ' Csak a +-osokból csinálunk adatbázis bejegyzést
                    EESZTService.QueueTask(tipus, eRec.ID, 0)
                    anysent = True ' Legalább egy küldés volt 

                ElseIf eRec.EESZT.Value.ToString = "?" Then ' Csak a ?-osokból csinálunk adatbázis bejegyzést (feltöltés volt megszakítva)
                    EESZTService.ReStartTask(tipus, eRec.ID)
                    anysent = True ' Legalább egy küldés volt 
                End If
            End If

            ' A hibás üzenetek kezelése (!) amennyiben a resendfailed változó is true
            If eRec.EESZT.Value.ToString = "!" Then
                ' Restarting failed tasks does not set anysent, so a resend-only pass reports
                ' nothing sent.
                If resendfailed Then
                    EESZTService.ReStartFailedTask(tipus, eRec.ID)
                Else
                    anyfailed = True
                End If
            End If
        Next

        ' True means at least one "+" or "?" row was queued or restarted in this call.
        Return anysent
    End Function

#End Region


End Class
