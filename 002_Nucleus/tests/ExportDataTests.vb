Imports System.IO
Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Nucleus
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The employee activity export (CO job 8), driven as a user drives it.
''' </summary>
Public Class ExportDataTests

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    <Fact>
    Public Sub EmployerListsItsEmployeesAndTheCurrentOnesFilter()
        Dim app = NucleusApplication.NucleusApp
        Dim dbFile = Path.Combine(Path.GetTempPath(), $"nucleus-exp-{Guid.NewGuid():N}.sdf")
        Assert.True(app.DBConnect("4.0", dbFile, ""), app.DBConnectError)
        ' An employer card, and two employees' cards under it; Kiss Éva has left.
        Dim employer = app.DBConn.RunSqlAddRecord("Munkaltato", 1, "Gyár Kft.", 0, 0, "<Record />")
        app.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID,Root,Type,DateOpen,ExtraID,Status) VALUES ({employer},{employer},'Munkáltató','20200101',0,0)")
        For Each p In {(500, "Kovács János (1970.01.01)", "NULL"), (600, "Kiss Éva (1980.02.02)", "'20240101'")}
            app.DBConn.RunSqlAddRecord("SzemAdatok", 1, p.Item2, p.Item1, p.Item1, "<Record />")
            app.DBConn.RunSqlCmd($"INSERT INTO Kartonok (RecordID,Root,Type,DateOpen,DateClose,ExtraID,Status) VALUES ({p.Item1},{p.Item1},'Törzskarton','20200101',{p.Item3},{employer},0)")
        Next

        Using exp As New ExportData
            exp.Show()
            Dim list = Find(Of ListView)(exp, "DolgozokList")
            Dim employers = Find(Of ComboBox)(exp, "Munkaltatok")
            Assert.Equal("Gyár Kft.", employers.Items(0).ToString())
            Find(Of CheckBox)(exp, "CB_Aktualis").Checked = False
            employers.SelectedIndex = 0
            Assert.Equal({"Kiss Éva (1980.02.02)", "Kovács János (1970.01.01)"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text))
            Find(Of CheckBox)(exp, "CB_Aktualis").Checked = True
            Assert.Equal({"Kovács János (1970.01.01)"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(2).Text))
            Find(Of Button)(exp, "B_Mindenki").PerformClick()
            Assert.Equal("Kiválasztva: 1", Find(Of Label)(exp, "L_Kiv").Text)
        End Using
    End Sub

End Class
