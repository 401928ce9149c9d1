-- The institution table (INT) that DBUpdater takes over: table INTEZMENYEK and its version (Config GYFINT, the
-- Version of INTDB in the update files). Institutions are added as INSERT statements.
CREATE TABLE Config (ConfigPar NVARCHAR(100) NOT NULL, ConfigString NVARCHAR(MAX) NULL)
GO
INSERT INTO Config (ConfigPar, ConfigString) VALUES ('GYFINT', '20250101')
GO
CREATE TABLE INTEZMENYEK (KGY_KOD NVARCHAR(20) NOT NULL, KGY_NEV NVARCHAR(255) NULL, INTEZMENY NVARCHAR(255) NULL, MEGYE NVARCHAR(50) NULL, JEL NVARCHAR(10) NULL)
