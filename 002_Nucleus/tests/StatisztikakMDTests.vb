Imports System.IO
Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Nucleus
Imports Xunit

''' <summary>
''' The MD statistics (MD job 15), driven as a user drives it.
''' </summary>
Public Class StatisztikakMDTests

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub VisitsByCareTypeOpenInADocumentWindowWithTheirCounts()
        Dim app = NucleusApplication.NucleusApp
        Dim dbFile = Path.Combine(Path.GetTempPath(), $"nucleus-stat-{Guid.NewGuid():N}.sdf")
        Assert.True(app.DBConnect("4.0", dbFile, ""), app.DBConnectError)
        app.ExtCallBackHandler = Sub(s, e) app.CallBackHandler(s, e)
        ' Three exam sheets in March 2024 (two first visits, one check-up) and one in April.
        For Each v In {("Első vizsgálat", "20240305"), ("Kontroll", "20240310"), ("Első vizsgálat", "20240331"), ("Kontroll", "20240401")}
            Dim id = app.DBConn.RunSqlAddRecord("VizsgalatiLap", 1, v.Item2, 0, 0, $"<Record ELL_TIP=""{v.Item1}"" />")
            app.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID,Root,Type,DateOpen,ExtraID,Status) VALUES ({id},{id},'VizsgalatiLap','{v.Item2}',0,0)")
        Next

        Using stat As New StatisztikakMD
            stat.Show()
            Find(Of RadioButton)(stat, "RB_ELLATAS").Checked = True
            Find(Of DateTimePicker)(stat, "FROM_ELL").Value = New Date(2024, 3, 1)
            Find(Of DateTimePicker)(stat, "TO_ELL").Value = New Date(2024, 3, 31)
            Find(Of Button)(stat, "OK_Button").PerformClick()
        End Using

        Dim doc = app.FormMgr.Forms.OfType(Of telroZo.Nucleus.Common.RTFDocument).Last()
        Try
            Assert.StartsWith("Ellátások száma ellátási okok szerint", doc.Text)
            Dim lines = Find(Of RichTextBox)(doc, "RTB").Lines.Select(Function(l) String.Join(" ", l.Split({ControlChars.Tab, " "c}, StringSplitOptions.RemoveEmptyEntries))).ToList()
            Assert.Contains("Első vizsgálat 2", lines)
            Assert.Contains("Kontroll 1", lines)
            Assert.Contains("Összesen: 3", lines)
        Finally
            doc.Close()
        End Try
    End Sub

End Class
