' Holds the database upgrade steps and the startup wiring for the NucleusMD class. Each UpgradeN
' method creates a batch of tables and indexes inside one transaction on NucleusApp.DBConn. If
' every checked statement reports success, it commits and then stores a new telroZoTask config
' value; otherwise it rolls back and shows an error. DataConv opens a conversion dialog only when
' the Data table holds an Alapstat row. The constructor runs after the field initializers and uses
' NucleusApp to size the GUI for the screen DPI. It then shows the splash screen, attaches the
' menu event handlers and registers the extra buttons with MainMenu.
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

Partial Public Class NucleusMD

    Private Sub Upgrade3()
        Dim index1 As String = ""
        Dim index2 As String = ""
        ' When a separate index file exists, tables go to the [Adat] filegroup and indexes to
        ' [Index]. Otherwise both suffixes stay empty and SQL Server places the objects in the
        ' default filegroup.
        If NucleusApp.DBConn.IndexDBFileExists Then
            index1 = " ON [Adat]"
            index2 = " ON [Index]"
        End If
        ' Everything up to the commit or rollback below runs in this one transaction, so a
        ' rollback also undoes the tables this step already created.
        NucleusApp.DBConn.BeginTransaction()
        ' err becomes True at the first RunSqlCmd that returns False. Each later statement is
        ' guarded by If Not err, so nothing after the first failure is attempted.
        Dim err As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaAFAOssz] ([SzamlaId] [int] NOT NULL," &
            "[AfaCsop] [nchar](3) NOT NULL,[AfaNev] [nvarchar](50) NOT NULL,[AfaOssz] [float] NOT NULL," &
            "[NettoOssz] [float] NOT NULL,[BruttoOssz] [float] NOT NULL)" & index1)
        ' The composite key is added after the table exists and allows only one row per SzamlaId
        ' and AfaCsop pair.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("ALTER TABLE [SzlaAFAOssz] ADD PRIMARY KEY ([SzamlaId],[AfaCsop])")
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaCikkAr] ([ID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL," &
            "[Megnevezes] [nvarchar](50) NOT NULL,[OENO] [nchar](5) NULL,[SzJSzam] [nvarchar](11) NULL,[ME] [nvarchar](8) NOT NULL," &
            "[DefAr] [float] NULL,[AFACsop] [nchar](3) NOT NULL,[Alapert] bit NULL)" & index1)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaNAV] ([TaskID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL," &
            "[SzamlaId] [int] NOT NULL,[Keresazon] [int] NOT NULL,[Action] [int] NOT NULL,[ActionTime] [datetime] NULL," &
            "[HTTPResponse] [int] NULL,[TranID] [nvarchar](16) NULL,[Uzenet] [nvarchar](2000) NULL,[TaxNr] [nvarchar](8) NULL)" & index1)
        ' index2 puts this index in [Index] while its table went to [Adat] through index1.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_SzlaNAV_SzamlaId] ON [SzlaNAV] ([SzamlaId])" & index2)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaSzamlak] ([ID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL,[KibocsatoId] [int] NOT NULL," &
            "[KibocsatoNev] [nvarchar](50) NOT NULL,[KibocsatoCimsor1] [nvarchar](50) NULL,[KibocsatoCimsor2] [nvarchar](50) NULL,[KibocsatoCimsor3] [nvarchar](100) NULL," &
            "[KibocsatoCimsor4] [nvarchar](100) NULL,[VevoId] [int] NOT NULL,[VevoNev] [nvarchar](50) NOT NULL,[VevoCimsor1] [nvarchar](50) NULL,[VevoCimsor2] [nvarchar](50) NULL," &
            "[VevoCimsor3] [nvarchar](50) NULL,[Teljesites] [datetime] NOT NULL,[Kibocsatas] [datetime] NOT NULL,[FizMod] [nvarchar](15) NOT NULL,[FizHatido] [datetime] NOT NULL," &
            "[Hivatkozas] [nvarchar](100) NULL,[Megjegyzes] [nvarchar](250) NULL,[NettoTotal] [float] NOT NULL,[BruttoTotal] [float] NOT NULL,[Fizetendo] [nvarchar](100) NOT NULL," &
            "[Statusz] [int] NOT NULL,[SzamlaSzam] [nvarchar](15) NULL,[CopyPrinted] [int] NOT NULL DEFAULT 0,[Tipus] [int] NOT NULL DEFAULT 1,[RelSzamlaSzam] [nvarchar](15) NULL," &
            "[VevoMegj] [nvarchar](50) NULL,[SzamlaFlag] [int] NOT NULL DEFAULT 0,QRdata NVarChar(400) NULL)" & index1)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaTetelsor] ([SzamlaId] [int] NOT NULL,[Sor] [int] NOT NULL DEFAULT 1,[CikkId] [int] NULL," &
            "[SzJSzam] [nvarchar](8) NULL,[Megnevezes] [nvarchar](50) NOT NULL,[AfaCsop] [nchar](3) NOT NULL,[Mennyiseg] [float] NOT NULL,[ME] [nvarchar](8) NOT NULL," &
            "[AfaErtek] [float] NOT NULL,[NettoEgysegar] [float] NOT NULL,[BruttoEgysegar] [float] NOT NULL,[NettoOssz] [float] NOT NULL,[BruttoOssz] [float] NOT NULL," &
            "[Megjegyzes] [nvarchar](50) NULL)" & index1)
        ' The SzamlaId and Sor pair must be unique. Because Sor defaults to 1, a second row for
        ' the same SzamlaId inserted without an explicit Sor is rejected.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("ALTER TABLE [SzlaTetelsor] ADD PRIMARY KEY ([SzamlaId],[Sor])")
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [SzlaVevok] ([ID] [int] IDENTITY(1,1) PRIMARY KEY NOT NULL," &
            "[VevoNev] [nvarchar](50) NOT NULL,[Cimsor1] [nvarchar](50) NOT NULL,[Cimsor2] [nvarchar](50) NULL,[AdoSzam] [nchar](13) NULL," &
            "[CimXML] [nvarchar](300) NULL,[MEGJ] [nvarchar](50) NULL,[GrpAzon] nchar(13) NULL)" & index1)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [VizsgSzla] ([VizsgID] [bigint] PRIMARY KEY NOT NULL," &
            "[BetegId] [bigint] NOT NULL,[NaploSzam] [nchar](9) NOT NULL,[ANTSZKod] [nchar](9) NOT NULL,[OrvosKod] [nchar](5) NOT NULL,[SzlaID] [int] NULL)" & index1)
        ' The seed row is sent within the same transaction. Its return value does not feed err, so
        ' only the CREATE and ALTER statements decide between commit and rollback.
        NucleusApp.DBConn.RunSqlCmd("INSERT [SzlaCikkAr] ([Megnevezes],[ME],[DefAr],[AFACsop]) VALUES (N'Vizsgálat',N'alkalom',0,N'TM ')")

        ' The config value is written only after a successful commit. On failure, the stored
        ' telroZoTask value stays as it was before this step.
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            telroZo.Nucleus.NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20200625")
        End If
    End Sub

    Private Sub Upgrade4()
        Dim index1 As String = ""
        Dim index2 As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            index1 = " ON [Adat]"
            index2 = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        ' Unlike the other tables, the EVNT key is declared as a named constraint, PK_EVNT, inside
        ' CREATE TABLE; STA and Prx default to 0 when an insert omits them.
        Dim err As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [EVNT] ([EID] [int] IDENTITY(1,1) NOT NULL," &
            "[PID] [bigint] NOT NULL,[EVG] [nchar](2) NOT NULL,[EVT] [nchar](1) NOT NULL,[DTM] DATETIME NOT NULL," &
            "[REF] [bigint] NOT NULL,[KEY] NVARCHAR(36) NULL,[CMT] NVARCHAR(200) NULL,[STA] [int] NOT NULL DEFAULT 0,[Prx] [int] NOT NULL DEFAULT 0,CONSTRAINT [PK_EVNT] PRIMARY KEY ([EID]))" & index1)
        ' These are three single-column indexes on PID, EVG and KEY, each skipped once err is set.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_PID] ON [EVNT] ([PID])" & index2)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_EVG] ON [EVNT] ([EVG])" & index2)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EVNT_KEY] ON [EVNT] ([KEY])" & index2)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            telroZo.Nucleus.NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20200925")
        End If
    End Sub

    Private Sub Upgrade5()
        Dim index1 As String = ""
        Dim index2 As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            index1 = " ON [Adat]"
            index2 = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        ' This uses the same transaction and err chain as the earlier steps; PUPHAX_TERMEK gets
        ' two indexes, one on ISO and one on TTT.
        Dim err As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TERMEK] ([ID_TERMEK] BIGINT NOT NULL PRIMARY KEY,[ERV_KEZD] DATETIME NOT NULL," &
            "[ERV_VEGE] DATETIME NOT NULL,[TTT] NVARCHAR(9) NOT NULL,[NEV] NVARCHAR(255) NOT NULL,[KISZNEV] NVARCHAR(255) NULL,[ISO] NVARCHAR(15) NULL,[HELYETTESITH] TINYINT NULL,[EGYEDI] TINYINT NULL,[OLDALISAG] TINYINT NULL)" & index1)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_ISO] ON [PUPHAX_TERMEK] ([ISO])" & index2)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TERMEK_TTT] ON [PUPHAX_TERMEK] ([TTT])" & index2)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_KATEGTAM] ([ID_KATEGTAM] BIGINT NOT NULL PRIMARY KEY," &
            "[TAMALAP_ID] BIGINT NOT NULL,[KATEGORIA] NVARCHAR(1) NOT NULL,[MIN_ELETKOR] TINYINT NULL,[MAX_ELETKOR] TINYINT NULL,[NEM] TINYINT NULL,[KIHI] NVARCHAR(10) NULL,[FELME] NVARCHAR(10) NULL)" & index1)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_KATEGTAM_TAMALAP_ID] ON [PUPHAX_KATEGTAM] ([TAMALAP_ID])" & index2)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [PUPHAX_TAMALAP] ([ID_TAMALAP] BIGINT NOT NULL PRIMARY KEY,[TERMEK_ID] BIGINT NOT NULL,[ERV_KEZD] DATETIME NOT NULL," &
            "[ERV_VEGE] DATETIME NOT NULL,[BESOROLAS] INT NULL)" & index1)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [PUPHAX_TAMALAP_TERMEK_ID] ON [PUPHAX_TAMALAP] ([TERMEK_ID])" & index2)
        ' ORVOS is keyed on the text column ALAPSZAM, so each value must be unique and at most 6
        ' characters long.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [ORVOS] ([ALAPSZAM] NVARCHAR(6) NOT NULL PRIMARY KEY,[EGNEV] NVARCHAR(100) NOT NULL)" & index1)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            telroZo.Nucleus.NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20211021")
        End If
    End Sub

    Private Sub Upgrade6()
        Dim index1 As String = ""
        Dim index2 As String = ""
        If NucleusApp.DBConn.IndexDBFileExists Then
            index1 = " ON [Adat]"
            index2 = " ON [Index]"
        End If
        NucleusApp.DBConn.BeginTransaction()
        ' EDI is both the identity and the primary key; Prx defaults to 0 here, as in EVNT.
        Dim err As Boolean = Not NucleusApp.DBConn.RunSqlCmd("CREATE TABLE [EDOC] ([EDI] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[PAR] BIGINT NOT NULL," &
            "[FRM] NVARCHAR(14) NOT NULL,[DTY] NCHAR(3) NOT NULL,[REF] BIGINT NOT NULL,[DTM] DATETIME NOT NULL,[STS] NCHAR(4) NOT NULL,[DCI] NVARCHAR(38) NULL,[RCI] NVARCHAR(38) NULL," &
            "[AXM] NVARCHAR(38) NULL,[ARN] NVARCHAR(38) NULL,[LDT] DATETIME NULL,[Prx] Int Not NULL DEFAULT 0)" & index1)
        ' A composite index on PID then DTY serves queries that filter on PID alone or on both
        ' columns, but not on DTY alone.
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EDOC_PID_DTY] ON [EDOC] ([PID],[DTY])" & index2)
        If Not err Then err = Not NucleusApp.DBConn.RunSqlCmd("CREATE INDEX [IX_EDOC_PAR] ON [EDOC] ([PAR])" & index2)
        If err Then
            NucleusApp.DBConn.RollbackTransaction()
            telroZo.Nucleus.NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!!!", Nothing)
        Else
            NucleusApp.DBConn.CommitTransaction()
            NucleusApp.DBConn.SetConfig("telroZoTask", "20240915")
        End If
    End Sub

    Private Sub DataConv()
        ' err starts as True and is never changed, so the warning below is shown every time an
        ' Alapstat row is found.
        Dim err As Boolean = True
        ' TOP(1) 1 yields the value 1 when at least one Alapstat row exists and no row otherwise;
        ' the check below treats a Nothing result as no such row.
        Dim r = NucleusApp.DBConn.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType='Alapstat'")
        If r Is Nothing = False Then
            If err Then telroZo.Nucleus.Common.DBConvert.ShowVerzioValtWarrning()
            Dim DBCV As New telroZo.Nucleus.Common.DBConvert

            ' Dispose follows directly once ShowDialog returns, so the DBConvert instance is not
            ' reused.
            DBCV.ShowDialog(4)
            DBCV.Dispose()
        End If
    End Sub

    Private EESZTForcedUse As Boolean = False
    ''' <summary>
    ''' This is taken from the shared NucleusApplication.NucleusApp during field initialization,
    ''' which VB runs before the constructor body, so New and the upgrade methods can already use
    ''' it.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
    Private Testing As Boolean = False

    Private Behivo As String = ""
    Private WLIdx As String = "1"
    Private DoTAJCheck As Boolean = False

#Region "TAJ ellenőrző menü"
    ''' <summary>
    ''' TAJELL is the parent item; the three items below become its sub-items in New, and only the
    ''' sub-items get Click handlers.
    ''' </summary>
    Private ReadOnly TAJELL = New DevComponents.DotNetBar.ButtonItem("TAJELL", "TAJ ellenőrzés")
    Private ReadOnly TAJELL_PWD As New DevComponents.DotNetBar.ButtonItem("TAJELL_PWD", "TAJ ellenőrzés jelszavának beállítása")
    Private ReadOnly TAJELL_OFF As New DevComponents.DotNetBar.ButtonItem("TAJELL_OFF", "TAJ ellenőrzés ideiglenesen leállítva")
    Private ReadOnly TAJELL_STATUS As New DevComponents.DotNetBar.ButtonItem("TAJELL_STATUS", "TAJ ellenőrzés státusza")
#End Region

    Private ReadOnly NUCNET As New DevComponents.DotNetBar.ButtonItem("NUCNET", "Nucleus <NET> szerver státusz")
    Private ReadOnly NUCKOMM As New DevComponents.DotNetBar.ButtonItem("NUCKOMM", "Nucleus kommunikátor")
    Private ReadOnly CHGREND As New DevComponents.DotNetBar.ButtonItem("CHGREND", "Váltás a rendelések között")
    Private ReadOnly DATAIMP As New DevComponents.DotNetBar.ButtonItem("DATAIMP", "Adatok importálása")
    Private ReadOnly SZURIMP As New DevComponents.DotNetBar.ButtonItem("SZURIMP", "Szűrések importálása")
    Private ReadOnly EHRDLR As New DevComponents.DotNetBar.ButtonItem("EHRDLR", "EESZT eKatalógus és eHR Dokumentum keresés")
    Private ReadOnly EBEUT As New DevComponents.DotNetBar.ButtonItem("EBEUT", "EESZT eBeutaló keresés")
    Private ReadOnly NEWNNPL As New DevComponents.DotNetBar.ButtonItem("NEWNN", "Új nővérnapló bejegyzés")
    Private ReadOnly DCTRSEL As New DevComponents.DotNetBar.ButtonItem("DOCSL", "Rendelésben közreműködő orvos kiválasztása")

    ''' <summary>
    ''' MainMenu gets the assembly version string as its second argument, and New attaches its
    ''' events.
    ''' </summary>
    Friend MainMenu As New NucleusMenubar("Nucleus MD", My.Application.Info.Version.ToString)
    Friend OpenFileDialog As New OpenFileDialog()
    Friend FolderBrowserDialog As New FolderBrowserDialog()
    Friend commonBinVersion As String = ""
    Friend OrvosAdatok As New Orvos("", "")
    Friend ReceptFormat As Integer = 2009
    Friend Asszisztens As String = ""

    Public Sub New()

        ' The DPI scale is the horizontal DPI divided by 96: a 144 DPI screen gives 1.5, and a 96
        ' DPI screen gives exactly 1.0. Using disposes the Graphics object as soon as the value is
        ' read.
        Using formGraphics As Drawing.Graphics = SplashScreen.CreateGraphics()
            NucleusApp.GUI.DPIScale = If(formGraphics.DpiX <> 96, formGraphics.DpiX / 96, 1.0!)
        End Using
        ' Update forces the splash screen to paint now, before the rest of the constructor runs.
        SplashScreen.Show()
        SplashScreen.Update()

        ' These subscriptions connect MainMenu's events to this class's handlers; AnyButtonClicked
        ' is routed to MainMenu_BtnClicked for every button.
        AddHandler MainMenu.FormLoaded, AddressOf MainMenu_FormLoaded
        AddHandler MainMenu.AppClose, AddressOf MainMenu_AppClose
        AddHandler MainMenu.AboutClicked, AddressOf MainMenu_AboutClicked
        AddHandler MainMenu.SetupBtnClicked, AddressOf MainMenu_SetupBtnClicked
        AddHandler MainMenu.OnLineHelpClicked, AddressOf MainMenu_OnLineHelpClicked
        AddHandler MainMenu.VerzioinfoClicked, AddressOf MainMenu_VerzioinfoClicked
        AddHandler MainMenu.AnyButtonClicked, AddressOf MainMenu_BtnClicked
        ' BeginGroup starts a new visual group at each of these items. NUCNET and NUCKOMM start
        ' out disabled.
        NUCNET.BeginGroup = True : CHGREND.BeginGroup = True : DATAIMP.BeginGroup = True : EHRDLR.BeginGroup = True
        NUCNET.Enabled = False : NUCKOMM.Enabled = False : DATAIMP.Enabled = True
        TAJELL.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {TAJELL_PWD, TAJELL_OFF, TAJELL_STATUS})
        AddHandler NUCNET.Click, AddressOf NucleusNET_Click
        AddHandler TAJELL_PWD.Click, AddressOf TAJELL_PWD_Click
        AddHandler TAJELL_OFF.Click, AddressOf TAJELL_OFF_Click
        AddHandler TAJELL_STATUS.Click, AddressOf TAJCheckStatus_Click
        ' These lambdas drop the sender and event arguments because their target handlers take no
        ' parameters. The AddressOf handlers receive the arguments directly.
        AddHandler NUCKOMM.Click, Sub() NucleusKomm_Click()
        AddHandler CHGREND.Click, Sub() CHGREND_Click()
        AddHandler DATAIMP.Click, Sub() DATAIMP_Click()
        AddHandler SZURIMP.Click, Sub() SZURIMP_Click()
        AddHandler EHRDLR.Click, AddressOf EHRDLR_Click
        AddHandler EBEUT.Click, AddressOf EBEUT_Click
        AddHandler DCTRSEL.Click, AddressOf DCTRSEL_Click

        ' Only these eight items are handed to MainMenu; the TAJELL sub-items come along as
        ' children of TAJELL.
        MainMenu.AddCommItems({TAJELL, NUCNET, NUCKOMM, CHGREND, DATAIMP, SZURIMP, EHRDLR, EBEUT})
        ' This presets the open dialog's file name box to the *.exp pattern.
        OpenFileDialog.FileName = "*.exp"

    End Sub

End Class
