-- The drug database (PUPHA) that DBUpdater takes over: tables GYOGYSZ and ATC, and its date (Config PUPHA_Dátum,
-- the Version of PUPHADB in the update files). Drugs are added as INSERT statements.
CREATE TABLE Config (ConfigPar NVARCHAR(100) NOT NULL, ConfigString NVARCHAR(MAX) NULL)
GO
INSERT INTO Config (ConfigPar, ConfigString) VALUES ('PUPHA_Dátum', '20250101')
GO
CREATE TABLE GYOGYSZ (OEP_TTT NVARCHAR(9) NOT NULL, OEP_NEV NVARCHAR(255) NULL, OEP_KSZ NVARCHAR(255) NULL, OEP_ATC NVARCHAR(10) NULL, ADAG_MENNY INT NULL, OEP_KGY NCHAR(1) NULL)
GO
CREATE TABLE ATC (ATCKOD NVARCHAR(10) NOT NULL, ATCNEV NVARCHAR(255) NULL)
GO
-- A sample of the drug database: real products with their ATC codes; the TTT codes (OEP_TTT) are the sample's own
-- numbers, as NEAK's list is served by no registry.
INSERT INTO GYOGYSZ (OEP_TTT, OEP_NEV, OEP_KSZ, OEP_ATC, ADAG_MENNY, OEP_KGY) VALUES
('100000011', N'ALGOPYRIN 500 MG TABLETTA', N'20x', 'N02BB02', '20', NULL),
('100000028', N'RUBOPHEN 500 MG TABLETTA', N'20x', 'N02BE01', '20', NULL),
('100000035', N'NO-SPA 40 MG TABLETTA', N'24x', 'A03AD02', '24', NULL),
('100000042', N'NO-SPA FORTE 80 MG TABLETTA', N'20x', 'A03AD02', '20', NULL),
('100000059', N'BERODUAL N INHALÁCIÓS AEROSZOL', N'1x10 ml (200 adag)', 'R03AL01', '200', NULL),
('100000066', N'CONTROLOC 40 MG GYOMORNEDV-ELLENÁLLÓ TABLETTA', N'28x', 'A02BC02', '28', NULL),
('100000073', N'ASPIRIN PROTECT 100 MG GYOMORNEDV-ELLENÁLLÓ TABLETTA', N'28x', 'B01AC06', '28', NULL),
('100000080', N'TRITACE 5 MG TABLETTA', N'28x', 'C09AA05', '28', NULL)
GO
INSERT INTO ATC (ATCKOD, ATCNEV) VALUES
('N02BB02', N'metamizol-nátrium'), ('N02BE01', N'paracetamol'), ('A03AD02', N'drotaverin'),
('R03AL01', N'fenoterol és ipratropium-bromid'), ('A02BC02', N'pantoprazol'), ('B01AC06', N'acetilszalicilsav'),
('C09AA05', N'ramipril')
