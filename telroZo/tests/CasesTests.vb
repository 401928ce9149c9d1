Imports System.IO
Imports telroZo.Nucleus
Imports Xunit

''' <summary>
''' CoVid cases, access lists and the cytology referral text.
''' </summary>
<Collection("NucleusApp")>
Public Class CasesTests


    <Fact>
    Public Sub CoVidCasesAreFoundMovedToTheirCardAndDeleted()
        Dim app = NewTestDatabase()
        Dim db = app.DBConn
        Assert.True(db.RunSqlCmd("CREATE TABLE [EVNT] ([EID] [int] IDENTITY(1,1) NOT NULL,[PID] [bigint] NOT NULL,[EVG] [nchar](2) NOT NULL,[EVT] [nchar](1) NOT NULL,[DTM] DATETIME NOT NULL,[REF] [bigint] NOT NULL,[KEY] NVARCHAR(36) NULL,[CMT] NVARCHAR(200) NULL,[STA] [int] NOT NULL DEFAULT 0,[Prx] [int] NOT NULL DEFAULT 0,CONSTRAINT [PK_EVNT] PRIMARY KEY ([EID]))"), db.LastError)
        Assert.True(db.RunSqlCmd("CREATE TABLE XMLSD ([XID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1), [PID] BIGINT NOT NULL, [XTY] NCHAR(2) NOT NULL, [REF] BIGINT NULL, [KEY] NVARCHAR(50) NOT NULL, [XML] NTEXT NOT NULL, [RCR] datetime NOT NULL, [RCH] datetime NOT NULL)"), db.LastError)
        ' Two cases of patient 5: an older closed one and a newer open one, each with its data sheet.
        For Each c In {New With {.Day = #2024-01-10#, .Sta = 1, .Bno = "U0710"}, New With {.Day = #2024-03-01#, .Sta = 0, .Bno = "U0720"}}
            Dim xid = db.RunSqlCmdID("INSERT INTO XMLSD (PID,XTY,REF,[KEY],[XML],RCR,RCH) VALUES (5,'CV',0,'1','<Record/>',GETDATE(),GETDATE())")
            Dim a = db.RunSqlCmdID($"INSERT INTO EVNT (PID,EVG,EVT,DTM,REF,[KEY],CMT,STA,Prx) VALUES (5,'CV','A','{c.Day:yyyy-MM-dd}',{xid},'','',0,1)")
            db.RunSqlCmd($"INSERT INTO EVNT (PID,EVG,EVT,DTM,REF,[KEY],CMT,STA,Prx) VALUES (5,'CV','B','{c.Day:yyyy-MM-dd}',{a},'0','{c.Bno}',{c.Sta},1)")
        Next
        Dim open = app.GetLastCoVidCase(5)
        Assert.True(open > 0)
        Assert.Equal("U0720", app.GetCoVidDiag(open))
        Assert.Equal(0L, app.GetLastCoVidCase(6))

        ' The first save of the card ties the cases recorded before it to the card.
        Assert.True(app.UpdateCoVidCase(5, 0, 900))
        Assert.Equal(Of Object)(2, db.RunScalarQry("SELECT COUNT(1) FROM EVNT WHERE EVT='B' AND [KEY]='900'"))

        ' Deleting the open case takes its data sheet with it; the closed case stays.
        Assert.True(app.DeleteCoVidCase(open, Nothing))
        Assert.Equal(0L, app.GetLastCoVidCase(5))
        Assert.Equal(Of Object)(2, db.RunScalarQry("SELECT COUNT(1) FROM EVNT"))
        Assert.Equal(Of Object)(1, db.RunScalarQry("SELECT COUNT(1) FROM XMLSD"))
    End Sub

    <Fact>
    Public Sub AccessListsKeepTheOwnerAndTheFormVersion()
        Dim app = NewTestDatabase()
        Dim user = app.LoggedInUser
        Try
            app.UseACLs = True
            app.LoggedInUser = New telroZo.Nucleus.Common.UserInfo("") With {.UserID = 7, .UserLevel = 2}
            Assert.True(app.AddACL(300, 52))
            Assert.Equal(52, app.GetACLObjVer(300))
            Dim registered = False
            Assert.True(app.CheckACL(300, 0, 0, registered))
            Assert.False(registered)
            ' The administrator opens another user's card only to read it.
            app.LoggedInUser = New telroZo.Nucleus.Common.UserInfo("") With {.UserID = 8, .UserLevel = 1}
            Assert.True(app.CheckACL(300, 0, 0, registered))
            Assert.True(registered)
        Finally
            app.UseACLs = False
            app.LoggedInUser = user
        End Try
    End Sub

    <Fact>
    Public Sub CytologyReferralTextGivesTheSmearNumberAndTheResultPanelData()
        Dim txt = NucleusApplication.CytoText("<Record AZON=""17"" MINTA=""2024.05.02"" ORVOS=""12345"" UTMENS=""2024.04.20""/>", "<Record ANTCP=""Nincs"" PARTUS=""""/>")
        ' The cytology side reads the smear number and the sample day out of the text.
        Assert.Equal("12345/2024/17", NucleusApplication.GetTextDataPart(txt, "Kenetszám"))
        Assert.Equal("2024.05.02", NucleusApplication.GetTextDataPart(txt, "Mintavétel"))
        Assert.DoesNotContain("Szülések", txt)
        Dim x = XElement.Parse(NucleusApplication.NucleusApp.CreateCytoXmlFromTxt(txt & vbCrLf & "Egyéb: x"))
        Assert.Equal("12345/2024/17", x.@KENETSZ)
        Assert.Equal("2024.05.02", x.@MINTADAT)
        Assert.Equal("Nincs", x.@ANTCP)
        Assert.Equal(5, x.Attributes().Count())
        Assert.Null(NucleusApplication.NucleusApp.CreateCytoXmlFromTxt("nincs címke"))
    End Sub

End Class
