-- The institution table (INT) that DBUpdater takes over: table INTEZMENYEK and its version (Config GYFINT, the
-- Version of INTDB in the update files). Institutions are added as INSERT statements.
CREATE TABLE Config (ConfigPar NVARCHAR(100) NOT NULL, ConfigString NVARCHAR(MAX) NULL)
GO
INSERT INTO Config (ConfigPar, ConfigString) VALUES ('GYFINT', '20250101')
GO
CREATE TABLE INTEZMENYEK (KGY_KOD NVARCHAR(20) NOT NULL, KGY_NEV NVARCHAR(255) NULL, INTEZMENY NVARCHAR(255) NULL, MEGYE NVARCHAR(50) NULL, JEL NVARCHAR(10) NULL)
GO
-- A sample of the institutions: real hospitals, their counties and specialties, of the outpatient kind (JEL 'JAR') that
-- the institution finders ask for; the codes (KGY_KOD) are the sample's own numbers, as NEAK's list is served by no registry.
INSERT INTO INTEZMENYEK (KGY_KOD, KGY_NEV, INTEZMENY, MEGYE, JEL) VALUES
('010000011', N'Kardiológia', N'Semmelweis Egyetem', N'Budapest', 'JAR'),
('010000028', N'Szemészet', N'Semmelweis Egyetem', N'Budapest', 'JAR'),
('060000019', N'Bőrgyógyászat', N'Szegedi Tudományegyetem Szent-Györgyi Albert Klinikai Központ', N'Csongrád-Csanád', 'JAR'),
('090000016', N'Belgyógyászat', N'Debreceni Egyetem Klinikai Központ', N'Hajdú-Bihar', 'JAR'),
('020000014', N'Neurológia', N'Pécsi Tudományegyetem Klinikai Központ', N'Baranya', 'JAR'),
('080000012', N'Ortopédia', N'Petz Aladár Egyetemi Oktató Kórház', N'Győr-Moson-Sopron', 'JAR')
