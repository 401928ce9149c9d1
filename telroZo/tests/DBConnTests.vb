' Runs the practice database connection against freshly built databases: scalar, row, list and
' table queries, including what they return for no row, for NULL and on failure. It also covers
' record storage in the Data table, serial numbers, transactions with bound parameters, the
' TAJ-check view and procedures, and the schema updater fed by each front-end's command file. Each
' test gets its own database from NewDBFile, so nothing carries over between tests except the
' application-wide connection read at the end of the updater test. The assembly attribute below
' stops tests from running in parallel across the whole test assembly.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.DBConnection
Imports Xunit

' Windows Forms under Mono take one UI thread at a time: the updater's progress window and the
' other tests' windows must not run in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The practice database as the front-ends and the service use it (NucleusApp.DBConn), on the
''' SQL Server / SQL Server Compact stand-in, with statements taken from the programs.
''' </summary>
<Collection("NucleusApp")>
Public Class DBConnTests

    ''' <summary>The repository root, found from this source file.</summary>
    Private Shared Function RepoPath(rel As String, <CallerFilePath> Optional here As String = "") As String
        ' CallerFilePath fills here at compile time with this file's path. Two ".." steps from its
        ' folder lead two levels above the tests folder, and GetFullPath collapses them, so rel
        ' resolves there whatever the runner's working directory is.
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(here), "..", "..", rel))
    End Function

    ''' <summary>A new database file, opened as the programs open DBFile; it gets the base schema.</summary>
    Private Shared Function NewDBFile() As NucleusDBConn
        ' Keeps only the connection of the new test application.
        Return NewTestDatabase().DBConn
    End Function

    <Fact>
    Public Sub QueriesGiveNothingForNoRowDBNullForNullAndEmptyConfig()
        Dim db = NewDBFile()
        ' CheckDBVer: a missing MinSWVersion row reads as Nothing and is seeded.
        Assert.Null(db.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='MinSWVersion'"))
        Assert.True(db.RunSqlCmd("INSERT Into Config (ConfigPar, ConfigString) Values ('MinSWVersion','1.2.6.9')"))
        Assert.Equal("1.2.6.9", db.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='MinSWVersion'"))
        ' GetConfig of a key that was never set gives an empty string, not Nothing as RunScalarQry
        ' does.
        Assert.Equal("", db.GetConfig("UpdtPath"))
        ' Writing the same key twice leaves one value: the later one wins, and the integer reads
        ' back as the text "5".
        db.SetConfig("MaintLevel", 4)
        db.SetConfig("MaintLevel", 5)
        Assert.Equal("5", db.GetConfig("MaintLevel"))
        db.SetConfig("RemoteTAJCheck", "true")
        Assert.True(db.GetConfigTrue("RemoteTAJCheck"))
        ' A TAJ row without a check: no row is Nothing, the NULL column DBNull.
        Assert.Null(db.RunScalarQry("SELECT VALID FROM TAJ WHERE Root=7"))
        db.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(7,'111 111 110')")
        ' Once the row exists but VALID was not given, the result is DBNull, not the Nothing seen
        ' when no row matches.
        Assert.IsType(Of DBNull)(db.RunScalarQry("SELECT VALID FROM TAJ WHERE Root=7"))
        ' RunSqlToTable gives Nothing, not an empty table, when no row matches, so callers must
        ' check for Nothing before touching Rows.
        Assert.Null(db.RunSqlToTable("SELECT RecordID, Root FROM Kartonok WHERE Type like 'Törzskart%' AND STATUS=15 AND DateClose is Null"))
        ' RunSqlToList gives an empty list rather than Nothing for no rows.
        Assert.Empty(db.RunSqlToList("SELECT Code + ' - ' + Value FROM LISTS WHERE Name='ELL_OK' AND CODE<>'7' ORDER BY Code"))
        Assert.Null(db.RunSqlToRow("SELECT TOP(1) TAJ,USR,PWD FROM vwTAJsToCheck"))
        ' A statement that fails gives the failure value, not an exception.
        Assert.False(db.RunSqlCmd("UPDATE NoSuchTable SET X=1"))
        ' A failing query also gives Nothing, so this result alone does not tell a failure from an
        ' empty result.
        Assert.Null(db.RunSqlToTable("SELECT * FROM NoSuchTable"))
    End Sub

    <Fact>
    Public Sub RecordsSeriesAndDatesWorkAsTheCodeWritesThem()
        Dim db = NewDBFile()
        ' RunSqlAddRecord returns the new record's ID, and a positive ID means the insert
        ' succeeded.
        Dim root = db.RunSqlAddRecord("SzemAdatok", 1, "Minta Péter", 0, 0, "<Record NEV=""Minta Péter""/>")
        Assert.True(root > 0)
        ' The record was stored with root 0, so it is pointed at itself to act as the patient root
        ' for the records below.
        db.RunSqlCmd("UPDATE Data SET Root=" & root & " WHERE ID=" & root)
        Dim id = db.RunSqlAddRecord("KronBetegs", 1, "Krónikus betegségek", root, root, "<Record A=""1""/>")
        ' IDs come from an identity column, so the later record has the larger ID.
        Assert.True(id > root)
        Assert.Equal("<Record A=""1""/>", db.GetDataXML(id))
        ' The XML can be fetched by ID, or by root together with record type.
        Assert.Equal("<Record A=""1""/>", db.GetDataXML(root, "KronBetegs"))
        Assert.True(db.RunSqlUpdtRecord(id, "KronBetegs", 1, "Krónikus betegségek", root, root, "<Record A=""2""/>") > 0)
        ' This overload takes a WHERE fragment instead of an ID.
        Assert.Equal("<Record A=""2""/>", db.GetDataXML("RecordType='KronBetegs' AND Root = " & root))
        ' SQL Server compares text without case ("Szemadatok" finds "SzemAdatok").
        Assert.Equal("Minta Péter", db.GetRecordKey(root, "Szemadatok"))
        ' The upper-case record type still matches, for the same reason as the key lookup above.
        Assert.Equal(id, db.GetRecordID($"Root={root} AND RecordType='KRONBETEGS'"))
        Assert.True(db.RunSqlAddArchiveRecord("KronBetegs", 1, "Krónikus betegségek", root, 0, "<x/>") > 0)
        ' A series not seen before starts at 1, and each call moves it on by one.
        Assert.Equal(1, db.GetNewSerieNum("REGISZTERSZAM"))
        Assert.Equal(2, db.GetNewSerieNum("REGISZTERSZAM"))
        ' Documents as NucleusGP writes them: identity of the INSERT, GetDate(), dates compared and read back as dates.
        Dim docID = db.RunSqlCmdID($"INSERT INTO Dokumentumok (Root,Parent,ReportName,ReportVersion,DocType,Description,ReportRecordID,FormDataRecID,ArchiveFile,Status,Created,LastUpdated) VALUES({root},0,'Törzskarton_GY',0,'Arhív karton','Leírás',0,{id},null,0,GetDate(),GetDate())")
        Assert.True(docID > 0)
        ' Dates written as dotted text are stored in the datetime columns, time part included.
        db.RunSqlCmd($"INSERT INTO Dokumentumok (Root,Parent,ReportName,ReportVersion,DocType,Description,Status,Created,LastUpdated) VALUES({root},0,'KABSZREND',1,'Lelet','Régi',0,'2020.03.15','2020.03.15 10:30')")
        Dim created = db.RunScalarQry($"SELECT Created FROM Dokumentumok WHERE ID={docID}")
        Assert.IsType(Of Date)(created)
        Assert.Equal(Date.Today, CDate(created).Date)
        ' The window runs from the first of the month up to DateAdd one month later, so only the
        ' row dated in that month is counted; the GetDate() row falls outside.
        Assert.Equal(Of Object)(1, db.RunScalarQry($"SELECT COUNT(1) FROM Dokumentumok D WHERE D.Root={root} AND D.CREATED >= '2020.03.01' AND D.CREATED < DateAdd(m,1,'2020.03.01')"))
        ' Ascending order puts the older row first, and its time of day comes back from the text
        ' it was written with.
        Assert.Equal(New Date(2020, 3, 15, 10, 30, 0), db.RunScalarQry($"SELECT TOP 1 LastUpdated FROM Dokumentumok WHERE Root={root} ORDER BY LastUpdated"))
        ' Convert style 102 renders the date as year.month.day with dots.
        Assert.Equal("2020.03.15 - Régi", db.RunScalarQry($"SELECT Convert(nvarchar(10), LastUpdated, 102) + ' - ' + Description FROM Dokumentumok DC WHERE Root = {root} AND DatePart(Year,Created) = 2020"))
        ' Only the older row is both within ten years and more than 365 days old; the row made
        ' today has a DateDiff of 0.
        Assert.Equal(New List(Of String) From {"Régi"}, db.RunSqlToList($"SELECT Description FROM Dokumentumok WHERE Root={root} AND LastUpdated>DateAdd(yyyy,-10,Getdate()) AND DateDiff(dd,LastUpdated,GetDate())>365"))
    End Sub

    <Fact>
    Public Sub TransactionsAreJoinedAndParametersBound()
        Dim db = NewDBFile()
        db.BeginTransaction()
        ' Parameters are given as alternating name and value arguments; the apostrophe goes in as
        ' a bound value with no escaping.
        db.RunParametricSql("INSERT INTO Communicator (Source,Time,Type,Status,Subject,Message) Values(@Source,@Time,@Type,@Status,@Subject,@Message)",
                            "@Source", "a@b.hu", "@Time", Date.Now, "@Type", "MAIL", "@Status", 0, "@Subject", "O'Brien", "@Message", Nothing)
        ' The rollback discards the insert, so the table query below finds no row.
        db.RollbackTransaction()
        Assert.Null(db.RunSqlToTable("SELECT [ID],[Source],[Time],[Type],[Status],[Subject] FROM Communicator WHERE STATUS<9 ORDER BY [Time]"))
        db.BeginTransaction()
        db.RunParametricSql("INSERT INTO Communicator (Source,Time,Type,Status,Subject,Message) Values(@Source,@Time,@Type,@Status,@Subject,@Message)",
                            "@Source", "a@b.hu", "@Time", Date.Now, "@Type", "MAIL", "@Status", 0, "@Subject", "O'Brien", "@Message", Nothing)
        db.CommitTransaction()
        Dim row = db.RunSqlToRow("SELECT [ID],[Source],[Time],[Type],[Status],[Subject] FROM Communicator WHERE Type<>'RSS' AND STATUS<9 ORDER BY [Time]")
        ' Columns come back in SELECT order, so index 5 is Subject and index 0 is ID.
        Assert.Equal("O'Brien", row(5))
        db.RunParametricSql("UPDATE Communicator SET STATUS=3 WHERE ID=@ID", "@ID", row(0))
        Assert.Equal(Of Object)(3, db.RunScalarQry("SELECT Status FROM Communicator WHERE ID=" & row(0).ToString))
    End Sub

    <Fact>
    Public Sub ServiceTAJCheckRunsThroughTheViewAndProcedures()
        Dim db = NewDBFile()
        db.RunSqlCmd("INSERT INTO TAJ (ROOT, TAJ) VALUES(5,'111 111 110')")
        ' TAJ holds the number with spaces and TAJCheck holds it without; the view and the
        ' procedures below work across both forms.
        db.RunSqlCmd("INSERT INTO TAJCheck (TAJ, Prx) VALUES('111111110', 0)")
        Dim tajRow = db.RunSqlToRow("SELECT TOP(1) TAJ,USR,PWD FROM vwTAJsToCheck")
        Assert.Equal("111111110", tajRow(0))
        ' No user was stored, so USR comes back as DBNull.
        Assert.IsType(Of DBNull)(tajRow(1))
        ' Before any check, the procedure returns no value.
        Assert.Null(db.RunScalarQry($"EXEC spGetJogviszony '{tajRow(0)}'"))
        ' The procedure produces no identity, so RunSqlCmdID gives 0.
        Assert.Equal(0L, db.RunSqlCmdID("EXEC spTAJCheck '111 111 110','T123','Z','0','Rendben.'"))
        ' Once checked, the number drops out of the view of pending checks.
        Assert.Null(db.RunSqlToRow("SELECT TOP(1) TAJ,USR,PWD FROM vwTAJsToCheck"))
        Assert.Equal("Z", db.RunScalarQry("EXEC spGetJogviszony '111111110'"))
        ' The check is written back to the TAJ row of root 5: its validity, today's check time and
        ' the code that was passed.
        Dim res = db.RunSqlToRow("SELECT Valid, LastChecked, LastTranKod FROM TAJ WHERE Root = 5")
        Assert.Equal(1, DirectCast(res(0), Integer))
        Assert.Equal(Date.Today, CDate(res(1)).Date)
        Assert.Equal("T123", res(2))
    End Sub

    ''' <summary>The ExpectedDBVersion of a front-end's resources.</summary>
    Private Shared Function ExpectedDBVersion(part As String) As String
        Dim resx = File.ReadAllText(RepoPath(part & "/src/My Project/Resources.resx"))
        ' Reads the resx as plain text and captures the value element after the ExpectedDBVersion
        ' name; with no match, Groups(1).Value is an empty string.
        Return Regex.Match(resx, "name=""ExpectedDBVersion""[^>]*>\s*<value>([^<]*)</value>").Groups(1).Value
    End Function

    <Fact>
    Public Sub NewDatabaseReachesEachFrontEndsExpectedVersion()
        ' Each pair gives a front-end folder and the prefix of its update-command file.
        For Each fe In {("001_Nucleus", "GP"), ("001_Nucleus", "UGY"), ("002_Nucleus", "MD"), ("002_Nucleus", "CO")}
            Dim db = NewDBFile()
            Dim expected = ExpectedDBVersion(fe.Item1)
            ' The base schema starts below each expected version, so the updater has work to do.
            Assert.NotEqual(expected, db.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='DBVersion'"))
            Using reader As New StreamReader(RepoPath($"{fe.Item1}/src/{fe.Item2}_DBUpdateCommands.txt")),
                  dbu As New DBUpdater(db)
                ' ShowDialog reads the commands from the reader and returns the version it
                ' reached; an empty LastError means no step failed.
                Assert.Equal(expected, dbu.ShowDialog(reader))
                Assert.Equal("", dbu.LastError)
            End Using
            Assert.Equal(expected, db.RunScalarQry("SELECT ConfigString From Config WHERE ConfigPar='DBVersion'"))
            ' A second run has nothing left to do.
            Using reader As New StreamReader(RepoPath($"{fe.Item1}/src/{fe.Item2}_DBUpdateCommands.txt")),
                  dbu As New DBUpdater(db)
                ' A fresh reader is needed because the first one was consumed.
                Assert.Equal(expected, dbu.ShowDialog(reader))
            End Using
        Next
        ' This is the application-wide connection, not one of the databases from the loop.
        Dim co = NucleusApplication.NucleusApp.DBConn
        Assert.Equal(Of Object)(1, co.RunScalarQry("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='SzemKarton'"))
        ' The programs' own upgrade steps then run on it unchanged (DDL from Upgrade1/2/5 and Upgrade8).
        Assert.True(co.RunSqlCmd("CREATE TABLE TEXTD ([TID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[REF] BIGINT NULL,[TTY] NCHAR(2) NOT NULL,[PRI] NCHAR(1) NULL,[TXT] NVARCHAR(2000) NOT NULL,[RCR] datetime NOT NULL,[RCH] datetime NOT NULL) ON [Adat]"), co.LastError)
        Assert.True(co.RunSqlCmd("CREATE INDEX [IX_TEXTD_PID_TTY] ON [TEXTD] ([PID],[TTY]) ON [Index]"), co.LastError)
        Assert.True(co.RunSqlCmd("CREATE TABLE [EVNT] ([EID] [int] IDENTITY(1,1) NOT NULL,[PID] [bigint] NOT NULL,[EVG] [nchar](2) NOT NULL,[EVT] [nchar](1) NOT NULL,[DTM] DATETIME NOT NULL,[REF] [bigint] NOT NULL,[KEY] NVARCHAR(36) NULL,[CMT] NVARCHAR(200) NULL,[STA] [int] NOT NULL DEFAULT 0,[Prx] [int] NOT NULL DEFAULT 0,CONSTRAINT [PK_EVNT] PRIMARY KEY ([EID]))"), co.LastError)
        Assert.True(co.RunSqlCmd("CREATE TABLE [SzlaAFAOssz] ([SzamlaId] [int] NOT NULL,[AfaCsop] [nchar](3) NOT NULL,[Netto] [float] NOT NULL)"), co.LastError)
        Assert.True(co.RunSqlCmd("ALTER TABLE [SzlaAFAOssz] ADD PRIMARY KEY ([SzamlaId],[AfaCsop])"), co.LastError)
        Assert.True(co.RunSqlCmdID("INSERT INTO EVNT (PID,EVG,EVT,DTM,REF,[KEY],CMT,STA,Prx) VALUES (1,'IN','F','2024.05.01',0,'MM,','',0,0)") > 0, co.LastError)
        ' The dotted date lies two days before the reference time, so a seven-day DateAdd window
        ' counts it.
        Assert.Equal(Of Object)(1, co.RunScalarQry("SELECT COUNT(1) FROM EVNT WHERE DTM>DateAdd(d,-7,'2024-05-03 12:00')"))
    End Sub

End Class
