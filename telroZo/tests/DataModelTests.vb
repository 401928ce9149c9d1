' Builds a master card the way the GP front-end stores it and reads the person back through
' Person, with its addresses, TAJ, register number, practice and chronic diseases. It then checks
' age arithmetic in years, months and days. A second test creates the EVNT, XMLSD and DIAG tables
' and drives EllEvent, Diag, XmlData, DataXml and Data through save, change and delete against
' them. Some calls take the connection's DBClient explicitly, while others take no connection
' argument.
Imports System.IO
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel
Imports telroZo.Nucleus.Common.DBConnection
Imports Xunit

''' <summary>
''' The data model over the records the front-ends write: the person of a master card, ages,
''' care events, diagnoses and the deletion of records.
''' </summary>
<Collection("NucleusApp")>
Public Class DataModelTests

    Private Shared Function NewDB() As NucleusDBConn
        ' The application object is not kept, only its connection.
        Dim app = NewTestDatabase()
        Return app.DBConn
    End Function

    <Fact>
    Public Sub PersonIsReadBackFromTheMasterCardRecordsAndAgesCount()
        Dim db = NewDB()
        ' A master card as the GP front-end saves it: the 'Regiszter' root and its panels' records.
        Dim root = db.RunSqlAddRecord("Regiszter", 1, "123", 0, 0, "<Record REGISZTERSZAM=""123""/>")
        ' NEM is stored as a code with text, and Person reads back only the code "2".
        db.RunSqlAddRecord("SzemAdatok", 1, "Minta Éva (1980.05.17)", root, root,
            "<Record CSALADI_NEV=""Minta"" KERESZTNEV=""Éva"" SZULKORI_NEV=""Kiss Éva"" ANYJA_NEVE=""Nagy Ilona"" SZUL_HELY=""Pécs"" SZUL_IDO=""1980.05.17"" NEM=""2 - Nő"" TAJSZAM=""111 111 110""/>")
        db.RunSqlAddRecord("Lakcim", 1, "Ideiglenes lakcím", root, root, "<Record IR_SZAM=""1011"" HELYSEG=""Budapest"" CIMSOR1=""Fő u. 1."" CIMSOR2=""""/>")
        ' The address keyed "Állandó lakcím" becomes Lakcim and the other one TartozkHely; an
        ' empty CIMSOR2 leaves no trailing text.
        db.RunSqlAddRecord("Lakcim", 1, "Állandó lakcím", root, root, "<Record IR_SZAM=""7621"" HELYSEG=""Pécs"" CIMSOR1=""Király u. 2."" CIMSOR2=""3/4""/>")
        db.RunSqlAddRecord("KozgyogyEl", 1, "Közgyógyellátás", root, root, "<Record KOZGYOGYELL=""True"" KGY_SZAM=""K-77"" KGY_ERV=""2030.01.01""/>")
        db.RunSqlAddRecord("KronBetegs", 1, "Krónikus betegségek", root, root, "<Record><List Name=""KRON_BETEGSEGEK""><ListItem BNO=""I10H0"" BNO_NEV=""Hypertonia"" Felfedezve=""2010.01.02""/></List></Record>")
        ' TAJ is stored with spaces; Person gives it without them, and GetID finds the patient by
        ' the unspaced form.
        db.RunSqlCmd($"INSERT INTO TAJ (TAJ, ROOT) VALUES('111 111 110',{root})")
        ' The practice number that GetPraxis reports comes from Prx of this card row.
        db.RunSqlCmd($"INSERT INTO Kartonok (RecordID, ROOT, Type, DateOpen, Prx) VALUES({root},{root},'Törzskarton_NO','20200101',2)")

        Dim p = Person.GetPerson(db.DBClient, root)
        Assert.Equal("Minta Éva", p.Nev)
        Assert.Equal("111111110", p.TAJ)
        Assert.Equal("2", p.Nem)
        Assert.Equal("Kiss Éva", p.SzulNev)
        ' Postcode and town go on the first line, and the address lines are joined by a space on
        ' the second.
        Assert.Equal("7621 Pécs" & vbCrLf & "Király u. 2. 3/4", p.Lakcim)
        Assert.Equal("1011 Budapest" & vbCrLf & "Fő u. 1.", p.TartozkHely)
        ' AllLakcim puts the permanent address first, then the temporary one, each on one line
        ' with a comma.
        Assert.Equal("7621 Pécs, Király u. 2. 3/4" & vbCrLf & "1011 Budapest, Fő u. 1.", p.AllLakcim)
        Assert.Equal("K-77", p.KozgyogyIg)
        Assert.Equal("123", p.Regiszter)
        ' No occupation record exists, so the property stays Nothing.
        Assert.Null(p.Foglalkozas)
        ' An unknown root gives Nothing rather than an empty person.
        Assert.Null(Person.GetPerson(db.DBClient, root + 100))
        Assert.Equal(root, Person.GetID("111111110"))
        Assert.Equal(0L, Person.GetID("222 222 220"))
        Assert.Equal("123", Person.GetRegiszter(root)(0))
        Assert.Equal(2, Person.GetPraxis(root))
        Assert.Equal({"I10H0 - Hypertonia"}, Person.GetKronbetegsList(root))
        ' Format 2 puts the name first and the code in parentheses.
        Assert.Equal({"Hypertonia (BNO: I10H0)"}, Person.GetKronbetegsList(root, 2))

        ' Completed years and months, on and before the birthday.
        Assert.Equal(43, Person.CalcEletkor("1980.05.17", #2024-05-16#, DateIntervals.Years))
        ' On the birthday itself the new year counts, giving 44, while the day before still gives
        ' 43.
        Assert.Equal(44, Person.CalcEletkor(#1980-05-17#, #2024-05-17#, DateIntervals.Year))
        ' From the 31st to the 30th two months on, only one month is complete, because the 30th is
        ' short of the 31st.
        Assert.Equal(1, Person.CalcEletkor("2024.01.31", #2024-03-30#, DateIntervals.Months))
        ' January's 31 days plus 28 more to the 29th of February give 59.
        Assert.Equal(59, Person.CalcEletkor("2024.01.01", #2024-02-29#, DateIntervals.Days))
        ' An empty birth date gives 0.
        Assert.Equal(0, Person.CalcEletkor("", DateIntervals.Year))
        ' For this patient, GetSexAndAge returns the age in years with its sign reversed.
        Assert.Equal(-p.Eletkor(DateIntervals.Year), Person.GetSexAndAge(root))
    End Sub

    <Fact>
    Public Sub EventsDiagnosesAndRecordsAreSavedChangedAndDeleted()
        Dim db = NewDB()
        ' The tables as the programs' own upgrades create them.
        Assert.True(db.RunSqlCmd("CREATE TABLE [EVNT] ([EID] [int] IDENTITY(1,1) NOT NULL,[PID] [bigint] NOT NULL,[EVG] [nchar](2) NOT NULL,[EVT] [nchar](1) NOT NULL,[DTM] DATETIME NOT NULL,[REF] [bigint] NOT NULL,[KEY] NVARCHAR(36) NULL,[CMT] NVARCHAR(200) NULL,[STA] [int] NOT NULL DEFAULT 0,[Prx] [int] NOT NULL DEFAULT 0,CONSTRAINT [PK_EVNT] PRIMARY KEY ([EID]))"), db.LastError)
        Assert.True(db.RunSqlCmd("CREATE TABLE XMLSD ([XID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), [PID] BIGINT NOT NULL, [XTY] NCHAR(2) NOT NULL, [REF] BIGINT NULL, [KEY] NVARCHAR(50) NOT NULL, [XML] NTEXT NOT NULL, [RCR] datetime NOT NULL, [RCH] datetime NOT NULL)"), db.LastError)
        Assert.True(db.RunSqlCmd("CREATE TABLE [DIAG] ([DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[DGT] NCHAR(1) NOT NULL,[REF] BIGINT NULL,[BNO] NCHAR(5) NOT NULL,[BNT] NVARCHAR(100) NULL,[DTM] NCHAR(10) NULL,[RCD] NCHAR(1) NULL,[CMT] NVARCHAR(200) NULL,[RCR] datetime NOT NULL,[RCH] datetime NOT NULL)"), db.LastError)

        ' A CoVid test event, found the way the start-up clean-up looks for it.
        Dim eid = EllEvent.SaveNewEvent(db.DBClient, 5, "CV", "S", #2024-05-01#, 77, "2024.05.01", "", 3)
        Assert.True(eid > 0, db.LastError)
        ' REF, KEY and Prx are stored as passed.
        Assert.Equal("77|2024.05.01|3", db.RunSqlQuery($"SELECT CAST(REF AS NVARCHAR(20)) + '|' + [KEY] + '|' + CAST(Prx AS NVARCHAR(5)) FROM EVNT WHERE EVG='CV' AND EVT='S' AND PID=5 AND EID={eid}"))

        ' A chronic disease once; a case's diagnoses recorded before the case get its ID.
        db.RunSqlCmd("INSERT INTO BNO (BNO, NEV) VALUES ('I10H0','Hypertonia')")
        Dim d As New Diag("K", "I10H0") With {.Felfedezve = "2024.05.01"}
        ' Case reference 0 saves a chronic disease that is not yet tied to a case.
        Assert.True(d.Save(5, 0))
        Assert.True(Diag.IsExists(5, "K", "I10H0"))
        ' IsExists also matches on the diagnosis type, so the same code under A is not found.
        Assert.False(Diag.IsExists(5, "A", "I10H0"))
        Assert.Equal({"Hypertonia (BNO: I10H0)"}, Person.GetKronbetegsList(5, 2))
        ' Rows of patient 5 with REF 0 are moved to case 900; the BIGINT column reads back as a
        ' Long.
        Diag.UpdateCaseDiagRef(5, 0, 900)
        Assert.Equal(Of Object)(900L, db.RunScalarQry("SELECT REF FROM DIAG WHERE PID=5"))

        ' The prescription's structured rows go with it; a vaccination row by its XID.
        db.RunSqlCmd("INSERT INTO XMLSD (PID,XTY,REF,[KEY],[XML],RCR,RCH) VALUES (5,'RS',40,'1','<Record/>',GETDATE(),GETDATE())")
        db.RunSqlCmd("INSERT INTO XMLSD (PID,XTY,REF,[KEY],[XML],RCR,RCH) VALUES (5,'OL',0,'1','<Record A=""1""/>',GETDATE(),GETDATE())")
        Dim olt = CLng(db.RunScalarQry("SELECT XID FROM XMLSD WHERE XTY='OL'"))
        Assert.Equal("<Record A=""1""/>", XmlData.GetXML(olt))
        ' This overload deletes by type, patient and reference; the overload below deletes by XID
        ' given as text.
        Assert.True(XmlData.Delete(db.DBClient, "RS", 5, 40))
        Assert.True(XmlData.Delete(db.DBClient, olt.ToString()))
        Assert.Equal(Of Object)(0, db.RunScalarQry("SELECT COUNT(1) FROM XMLSD"))

        ' A record changed through DataXml, its key and its creation time, then deleted.
        Dim id = db.RunSqlAddRecord("NgyStat", 1, "Nőgyógyászati státusz", 5, 5, "<Record CIKLSZ=""28""/>")
        Dim x As New DataXml(db.GetDataXML(5, "NgyStat"))
        x("CIKLSZ") = "28"
        ' Setting an attribute to its current value does not count as a change.
        Assert.False(x.HasChanged)
        x.Add("ANTCP", "Nincs")
        ' Adding an attribute that was not there does.
        Assert.True(x.HasChanged)
        Assert.True(Data.Update(5, "NgyStat", x.XML))
        Data.UpdateKey(5, "NgyStat", "2024.05.01")
        ' The creation time is set from dotted text that includes a time of day.
        Data.UpdateCrea(id, "2024.05.01 08:00")
        Dim r = Data.Get("ID=" & id)
        Assert.Equal("2024.05.01", r.RecordKey)
        ' The existing attribute keeps its place and the added one follows, serialized with a
        ' space before the closing "/>".
        Assert.Equal("<Record CIKLSZ=""28"" ANTCP=""Nincs"" />", r.Xml)
        Assert.Equal(New Date(2024, 5, 1, 8, 0, 0), db.RunScalarQry("SELECT Created FROM Data WHERE ID=" & id))
        ' A Nothing input gives an empty Record element.
        Assert.Equal("<Record />", New DataXml(CStr(Nothing)).XML)
        Data.Delete(id)
        ' After the delete, GetDataXML returns Nothing for the ID.
        Assert.Null(db.GetDataXML(id))
    End Sub

End Class
