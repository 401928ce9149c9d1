-- The base schema of the practice database (T-SQL): the tables, views and procedures that every
-- front-end expects before its own updates (the *_DBUpdateCommands.txt files and the programs'
-- Upgrade steps). Statements are separated by lines holding only GO.

-- Settings: one row per parameter; Version also numbers per-practice rows and user options.
CREATE TABLE Config (ConfigPar NVARCHAR(100) NOT NULL, ConfigString NVARCHAR(MAX) NULL, ResourceName NVARCHAR(100) NULL, Version INT NULL)
GO
CREATE INDEX IX_Config_ConfigPar ON Config (ConfigPar)
GO
INSERT INTO Config (ConfigPar, ConfigString) VALUES ('DBVersion', '1.0')
GO
-- The work place's code (the first character counts: numbers of log books and registers).
INSERT INTO Config (ConfigPar, ConfigString) VALUES ('WorkPlaceCode', '1')
GO

-- Every record of a patient (and of the practice) as XML; Root is the patient's record, Parent the owner.
CREATE TABLE Data (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, RecordType NVARCHAR(50) NOT NULL, Version INT NULL, RecordKey NVARCHAR(255) NULL,
    Root BIGINT NULL, Parent BIGINT NULL, XML NVARCHAR(MAX) NULL, LargeXml NVARCHAR(MAX) NULL, Created DATETIME NULL, LastUpdated DATETIME NULL)
GO
CREATE INDEX IX_Data_Root_RecordType ON Data (Root, RecordType)
GO
CREATE INDEX IX_Data_RecordType ON Data (RecordType)
GO
CREATE TABLE ArchiveData (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, RecordType NVARCHAR(50) NOT NULL, Version INT NULL, RecordKey NVARCHAR(255) NULL,
    Root BIGINT NULL, Parent BIGINT NULL, XML NVARCHAR(MAX) NULL, LargeXml NVARCHAR(MAX) NULL, Created DATETIME NULL, LastUpdated DATETIME NULL, Archived DATETIME NULL)
GO
CREATE INDEX IX_ArchiveData_Parent ON ArchiveData (Parent)
GO

-- Patient cards and sheets; dates as yyyyMMdd text.
CREATE TABLE Kartonok (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, RecordID BIGINT NOT NULL, Root BIGINT NOT NULL, Type NVARCHAR(50) NOT NULL,
    Status INT NOT NULL DEFAULT 0, DateOpen NCHAR(8) NULL, DateClose NCHAR(8) NULL, DateMod NCHAR(8) NULL, ExtraID BIGINT NOT NULL DEFAULT 0,
    CFileName NVARCHAR(255) NULL, OFileName NVARCHAR(255) NULL, Prx INT NOT NULL DEFAULT 0)
GO
CREATE INDEX IX_Kartonok_Root_Type ON Kartonok (Root, Type)
GO
CREATE INDEX IX_Kartonok_RecordID ON Kartonok (RecordID)
GO

-- Documents (reports, archived cards, scanned files).
CREATE TABLE Dokumentumok (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, Root BIGINT NOT NULL, Parent BIGINT NULL, Description NVARCHAR(255) NULL,
    ReportRecordID BIGINT NULL, FormDataRecID BIGINT NULL, ArchiveFile NVARCHAR(255) NULL, DocType NVARCHAR(50) NULL, ReportName NVARCHAR(100) NULL,
    ReportVersion INT NULL, Status INT NOT NULL DEFAULT 0, Created DATETIME NULL, LastUpdated DATETIME NULL)
GO
CREATE INDEX IX_Dokumentumok_Root ON Dokumentumok (Root)
GO

-- Prescriptions: one row per prescription record (Data), Printed is the day it was printed.
CREATE TABLE Receptek (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, RecordID BIGINT NOT NULL, Root BIGINT NOT NULL, Parent BIGINT NULL, Type NCHAR(1) NULL,
    Status INT NOT NULL DEFAULT 0, Printed DATETIME NULL, FromID BIGINT NULL, ToID BIGINT NULL, Nap INT NULL, FileName NVARCHAR(50) NULL)
GO
CREATE INDEX IX_Receptek_Root ON Receptek (Root)
GO

-- Code lists and dictionaries (the SzotarTable).
CREATE TABLE Lists (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, Name NVARCHAR(100) NOT NULL, ListType NVARCHAR(50) NULL, Code NVARCHAR(255) NULL, Value NVARCHAR(MAX) NULL)
GO
CREATE INDEX IX_Lists_Name ON Lists (Name, Code)
GO

-- Forms, panels and reports (nedPanel, nedReport …) by name and version.
CREATE TABLE Resources (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, ResourceType NVARCHAR(50) NOT NULL, ResourceName NVARCHAR(100) NOT NULL, Version INT NOT NULL DEFAULT 1,
    Status INT NOT NULL DEFAULT 1, XML NVARCHAR(MAX) NULL)
GO

-- Numbering series (register numbers, log book numbers, labels).
CREATE TABLE Series (SerieName NVARCHAR(100) NOT NULL PRIMARY KEY, Counter INT NOT NULL DEFAULT 0)
GO

-- TAJ numbers of the patients ("ddd ddd ddd") and the result of their last entitlement check (Valid 1 = entitled).
CREATE TABLE TAJ (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, Root BIGINT NOT NULL, TAJ NVARCHAR(20) NULL, Valid INT NULL, LastChecked DATETIME NULL,
    LastTranKod NVARCHAR(50) NULL, LastComment NVARCHAR(500) NULL, Indikacio INT NULL)
GO
CREATE INDEX IX_TAJ_Root ON TAJ (Root)
GO
CREATE INDEX IX_TAJ_TAJ ON TAJ (TAJ)
GO

-- The queue of entitlement checks that NucleusNetService runs: a row per TAJ to check, Checked once answered.
CREATE TABLE TAJCheck (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, TAJ NVARCHAR(20) NOT NULL, Prx INT NOT NULL DEFAULT 0, USR NVARCHAR(100) NULL, PWD NVARCHAR(100) NULL,
    Created DATETIME NULL, Checked DATETIME NULL, TranKod NVARCHAR(50) NULL, HibaKod NVARCHAR(10) NULL, Jogviszony NVARCHAR(10) NULL, Kozlemeny NVARCHAR(500) NULL)
GO
CREATE VIEW vwTAJsToCheck AS SELECT TAJ, USR, PWD FROM TAJCheck WHERE Checked IS NULL
GO
-- The entitlement found for the TAJ by a successful check today; no row when there is none.
CREATE PROCEDURE spGetJogviszony @TAJ NVARCHAR(20) AS
BEGIN
    SELECT TOP 1 Jogviszony FROM TAJCheck WHERE REPLACE(TAJ,' ','')=REPLACE(@TAJ,' ','') AND HibaKod='0' AND Checked>=CONVERT(DATETIME, CONVERT(NCHAR(8), GETDATE(), 112)) ORDER BY Checked DESC;
END
GO
-- Records the answer of a check: the queue rows of the TAJ are closed (a failed call, HibaKod -1, stays queued) and the patient's TAJ row gets the result.
CREATE PROCEDURE spTAJCheck @TAJ NVARCHAR(20), @TranKod NVARCHAR(50), @Jogviszony NVARCHAR(10), @HibaKod NVARCHAR(10), @Kozlemeny NVARCHAR(500) AS
BEGIN
    UPDATE TAJCheck SET Checked=GETDATE(), TranKod=@TranKod, Jogviszony=@Jogviszony, HibaKod=@HibaKod, Kozlemeny=@Kozlemeny
        WHERE Checked IS NULL AND REPLACE(TAJ,' ','')=REPLACE(@TAJ,' ','') AND @HibaKod<>'-1';
    UPDATE TAJ SET Valid=(CASE WHEN @HibaKod='0' AND @Jogviszony<>'0' AND @Jogviszony<>'' THEN 1 ELSE 0 END), LastChecked=GETDATE(), LastTranKod=@TranKod, LastComment=@Kozlemeny
        WHERE REPLACE(TAJ,' ','')=REPLACE(@TAJ,' ','') AND @HibaKod<>'-1';
END
GO

-- Messages of the communicator (mail, RSS, acknowledgements); Status 9 = deleted.
CREATE TABLE Communicator (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, Source NVARCHAR(255) NULL, Time DATETIME NULL, Type NVARCHAR(20) NULL, Status INT NOT NULL DEFAULT 0,
    Subject NVARCHAR(255) NULL, Message NVARCHAR(MAX) NULL)
GO

-- The patient's life path (institutions, documents) from the national services.
CREATE TABLE Eletut (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, Root BIGINT NOT NULL, Source NVARCHAR(50) NULL, Type NVARCHAR(20) NULL, FromDt DATETIME NULL, ToDt DATETIME NULL,
    Title NVARCHAR(255) NULL, Orv_kod NVARCHAR(20) NULL, Orv_nev NVARCHAR(100) NULL, Int_nev NVARCHAR(255) NULL, Int_cim NVARCHAR(255) NULL)
GO
CREATE INDEX IX_Eletut_Root ON Eletut (Root)
GO

-- Reference tables (filled by the data updates).
CREATE TABLE BNO (BNO NVARCHAR(10) NOT NULL, NEV NVARCHAR(255) NULL, JEL NVARCHAR(10) NULL, FCS NVARCHAR(10) NULL, ACS NVARCHAR(10) NULL)
GO
CREATE INDEX IX_BNO_BNO ON BNO (BNO)
GO
CREATE TABLE OENO (OENO_KOD NVARCHAR(10) NOT NULL, OENO_NEV NVARCHAR(255) NULL, [INDEX] NVARCHAR(10) NULL, JEL NVARCHAR(10) NULL)
GO
CREATE INDEX IX_OENO_KOD ON OENO (OENO_KOD)
GO
CREATE TABLE INTEZMENYEK (KGY_KOD NVARCHAR(20) NOT NULL, KGY_NEV NVARCHAR(255) NULL, INTEZMENY NVARCHAR(255) NULL, MEGYE NVARCHAR(50) NULL, JEL NVARCHAR(10) NULL)
GO
CREATE INDEX IX_INTEZMENYEK_KOD ON INTEZMENYEK (KGY_KOD)
GO
CREATE TABLE IRSZAMJEGYZEK (IRSZAM NVARCHAR(10) NOT NULL, HELYSEG NVARCHAR(100) NOT NULL)
GO
CREATE TABLE GYOGYSZ (OEP_TTT NVARCHAR(9) NOT NULL, OEP_NEV NVARCHAR(255) NULL, OEP_KSZ NVARCHAR(255) NULL, OEP_ATC NVARCHAR(10) NULL, ADAG_MENNY INT NULL, OEP_KGY NCHAR(1) NULL)
GO
CREATE INDEX IX_GYOGYSZ_TTT ON GYOGYSZ (OEP_TTT)
GO
CREATE TABLE ATC (ATCKOD NVARCHAR(10) NOT NULL, ATCNEV NVARCHAR(255) NULL)
GO
CREATE TABLE SZURESEK (S_KOD NVARCHAR(10) NOT NULL, S_NEV NVARCHAR(255) NULL, S_TIP NVARCHAR(10) NULL, ISM_EV INT NULL, NEM NCHAR(1) NULL, IDEGYS NVARCHAR(20) NULL, KORTOL INT NULL, KORIG INT NULL)
GO
CREATE TABLE SZAKVKODOK (ID INT NOT NULL PRIMARY KEY, KOD NVARCHAR(10) NOT NULL, LEIRAS NVARCHAR(255) NULL)
GO
CREATE TABLE ORVOSOK (PECSETKOD NVARCHAR(10) NOT NULL, SZAKV_ID INT NOT NULL)
GO
-- The EESZT task queue that the front-ends fill and EESZTService sends.
CREATE TABLE EESZTTasks (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, TaskType NVARCHAR(2) NOT NULL, RefID BIGINT NOT NULL, ImgID BIGINT NOT NULL DEFAULT 0, Praxis INT NOT NULL DEFAULT 0, Status INT NOT NULL DEFAULT 0, Created DATETIME NULL, Processed DATETIME NULL, EID NVARCHAR(100) NULL, Message NVARCHAR(MAX) NULL)
GO
-- Access lists (UseACLs). One row per card (ObjType 'K', ObjID the Kartonok RecordID) or
-- document (ObjType 'D', ObjID the Dokumentumok ID): the user who made it and the form version.
CREATE TABLE ACL (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, ObjType NCHAR(1) NOT NULL, ObjID BIGINT NOT NULL, UserID BIGINT NOT NULL DEFAULT 0,
    Prx INT NOT NULL DEFAULT 0, Version INT NOT NULL DEFAULT 0, Created DATETIME NULL)
GO
CREATE INDEX IX_ACL_Obj ON ACL (ObjType, ObjID)
GO

-- the practice calendar (PraxisCalendar). SrcType/SrcID name the record an automatic
-- event belongs to ('G' prescription advice, 'J' driving licence, 'K' master card); Status 1 = past.
CREATE TABLE Naptar (ID BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY, EventDate DATETIME NOT NULL, Duration INT NOT NULL DEFAULT 0, Subject NVARCHAR(500) NULL,
    SrcType NCHAR(1) NULL, SrcID BIGINT NOT NULL DEFAULT 0, Root BIGINT NOT NULL DEFAULT 0, Orvos NVARCHAR(10) NULL, Reminder INT NOT NULL DEFAULT 0, Status INT NOT NULL DEFAULT 0)
GO
CREATE INDEX IX_Naptar_EventDate ON Naptar (EventDate)
GO

-- The growth reference of the children's percentiles (Calc.CalcPercentil): by sex (F/L), measure
-- (H height cm, T weight kg) and age in months, the 3rd…97th percentile values. No data ships.
CREATE TABLE PERCENTIL (NEM NCHAR(1) NOT NULL, TIPUS NCHAR(1) NOT NULL, HONAP INT NOT NULL, P3 FLOAT NOT NULL, P10 FLOAT NOT NULL, P25 FLOAT NOT NULL,
    P50 FLOAT NOT NULL, P75 FLOAT NOT NULL, P90 FLOAT NOT NULL, P97 FLOAT NOT NULL)
GO

-- The DÖR override statement (menu TDBtn2 of every front-end): the patient's name and TAJ and the doctor's name and stamp number are filled in.
INSERT INTO Resources (ResourceType, ResourceName, Version, XML) VALUES ('nedReport', 'rtf_dornyil', 1, N'{\rtf1\ansi\ansicpg1250\deff0{\fonttbl{\f0 Arial;}}\fs22 Nyilatkozat a D\u214?R rendelkez\u233?sek fel\u252?lb\u237?r\u225?l\u225?s\u225?r\u243?l\par\par Alul\u237?rott orvos kijelentem, hogy a p\u225?ciens \u246?nrendelkez\u233?si nyilatkozat\u225?ban (D\u214?R) elz\u225?rt adataihoz a p\u225?ciens ell\u225?t\u225?sa \u233?rdek\u233?ben, s\u252?rg\u337?s sz\u252?ks\u233?g miatt f\u233?rtem hozz\u225?.\par\par P\u225?ciens neve: <#BETEG_NEVE>\par TAJ sz\u225?ma: <#TAJ_SZAM>\par Indokl\u225?s: \par\par Kelt: \par\par Orvos: <#ORV_NEVE>, pecs\u233?tsz\u225?m: <#ORV_BELYEG>\par}')
GO
