Imports System.IO
Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common.DataModel
Imports Xunit

''' <summary>
''' The parts of the BNO statistic that the OSAP 1021 window does not show: the under-65 / 65
''' and over split of the influenza risk table and the age-breakdown switch of the own list.
''' </summary>
<Collection("NucleusApp")>
Public Class BNOStatTests

    <Fact>
    Public Sub RiskSplitAtSixtyFiveAndOwnListBreakdownSwitch()
        Dim app = NewTestDatabase()
        app.LoggedInUser.Praxis = 0
        Dim db = app.DBConn
        Assert.True(db.RunSqlCmd("CREATE TABLE [DIAG] ([DID] BIGINT NOT NULL PRIMARY KEY IDENTITY(1,1),[PID] BIGINT NOT NULL,[DGT] NCHAR(1) NOT NULL,[REF] BIGINT NULL,[BNO] NCHAR(5) NOT NULL,[BNT] NVARCHAR(100) NULL,[DTM] NCHAR(10) NULL,[RCD] NCHAR(1) NULL,[CMT] NVARCHAR(200) NULL,[RCR] datetime NOT NULL,[RCH] datetime NOT NULL)"))
        db.RunSqlAddRecord("BNOSTAT", 3, "", 0, 0, "<Record><List Name=""BNO_LISTA""><ListItem BETEGSEG=""COPD"" KEZD_BNO=""J44"" VEG_BNO=""""/></List></Record>")
        db.RunSqlAddRecord("BNOSTAT", 0, "", 0, 0, "<Record BETCSOP=""True""><List Name=""BNO_LISTA"" /></Record>")
        ' One man a month short of 65, one woman of 65 today.
        For Each p In {(1, "1", Today.AddYears(-65).AddMonths(1)), (2, "2", Today.AddYears(-65))}
            db.RunSqlAddRecord("SzemAdatok", 1, "", p.Item1, p.Item1, $"<Record NEM=""{p.Item2}"" SZUL_IDO=""{p.Item3:yyyy.MM.dd}"" />")
            db.RunSqlCmd($"INSERT INTO Kartonok (RecordID, Root, Type, DateOpen) VALUES ({p.Item1}, {p.Item1}, 'Törzskarton', '20200101')")
            Assert.True(New Diag("K", "J4490") With {.BNONev = "COPD"}.Save(p.Item1, 0))
        Next

        Dim betCsop As Boolean
        Dim risk = app.GetBNOStat("3", betCsop)
        Assert.False(betCsop)
        Assert.Equal({"COPD J44  F 0 1 0 1", "COPD J44  N 0 0 1 1"},
                     risk.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", {r(0), r(1), r(2), r(3), r(15), r(17), r(18), r(16)})))
        Assert.Equal(0, app.GetBNOStat("0", betCsop).Rows.Count)
        Assert.True(betCsop)
    End Sub

End Class
