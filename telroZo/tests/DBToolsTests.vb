' Converts old XML list records in Data into rows of the DIAG and XMLSD tables through DBConvert,
' then checks the converted fields and that the old records are gone. Both target tables are
' created first, as the conversion writes into them.
Imports telroZo.Nucleus.Common
Imports Xunit

''' <summary>The conversion of old list records into the rows the current code reads.</summary>
<Collection("NucleusApp")>
Public Class DBToolsTests

    <Fact>
    Public Sub OldRecordsBecomeNewRowsAndAreRemoved()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn
        Assert.True(db.RunSqlCmd("CREATE TABLE XMLSD ([XID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), [PID] BIGINT NOT NULL, [XTY] NCHAR(2) NOT NULL, [REF] BIGINT NULL, [KEY] NVARCHAR(50) NOT NULL, [XML] NTEXT NOT NULL, [RCR] datetime NOT NULL, [RCH] datetime NOT NULL)"), db.LastError)
        Assert.True(db.RunSqlCmd("CREATE TABLE [DIAG] ([DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[DGT] NCHAR(1) NOT NULL,[REF] BIGINT NULL,[BNO] NCHAR(5) NOT NULL,[BNT] NVARCHAR(100) NULL,[DTM] NCHAR(10) NULL,[RCD] NCHAR(1) NULL,[CMT] NVARCHAR(200) NULL,[RCR] datetime NOT NULL,[RCH] datetime NOT NULL)"), db.LastError)
        ' Patient 5 with a sheet (card record 70); chronic diseases under the patient, vaccinations on the sheet.
        db.RunSqlCmd("INSERT INTO Kartonok (RecordID, Root, Type) VALUES (70, 5, 'VizsgalatiLap')")
        ' The single list item of this chronic-disease record should become one DIAG row carrying
        ' its code, discovery date and course.
        db.RunSqlAddRecord("KronBetegs", 1, "Krónikus betegségek", 5, 5, "<Record><List Name=""KRON_BETEGSEGEK""><ListItem Flag="""" BNO_NEV=""Magas vérnyomás"" BNO=""I10H0"" Felfedezve=""2019.03.01"" Lefolyása=""stabil""/></List></Record>")
        db.RunSqlAddRecord("Oltasok", 1, "Oltások", 70, 0, "<Record><List Name=""OLTASOK""><ListItem DATUM=""2021.05.02"" Oltóanyag=""Pfizer"" OLT_A_SZ=""AB12"" Megjegyzés=""""/></List></Record>")
        Using conv As New DBConvert
            ' Each Convert call is expected to return 1 here, with one old record of each kind
            ' present; the argument selects which conversion runs.
            Assert.Equal(1, conv.Convert(3))
            Assert.Equal(1, conv.Convert(1))
        End Using
        ' DGT is K for a chronic disease, and RTRIM drops the padding of the fixed-width BNO
        ' column.
        Assert.Equal(Of Object)("5|K|I10H0|2019.03.01|stabil", db.RunScalarQry("SELECT CAST(PID AS NVARCHAR(10)) + '|' + DGT + '|' + RTRIM(BNO) + '|' + DTM + '|' + CMT FROM DIAG"))
        ' The vaccination row takes PID from the card's root (70 gives patient 5), REF from the
        ' card record, and KEY from the vaccine name.
        Assert.Equal(Of Object)("5|70|Pfizer", db.RunScalarQry("SELECT CAST(PID AS NVARCHAR(10)) + '|' + CAST(REF AS NVARCHAR(10)) + '|' + [KEY] FROM XMLSD WHERE XTY='OL'"))
        ' RCR takes the vaccination date from the list item, not the time of conversion.
        Assert.Equal(#2021-05-02#, CDate(db.RunScalarQry("SELECT RCR FROM XMLSD WHERE XTY='OL'")).Date)
        ' TOP(1) 1 yields Nothing once no old record of either type is left.
        Assert.Null(db.RunScalarQry("SELECT TOP(1) 1 FROM Data WHERE RecordType IN ('KronBetegs','Oltasok')"))
    End Sub

End Class
