Imports Nucleus

''' <summary>
''' The on-call duty roster (UGY job 26), driven as a user drives it.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class UgyeletTervTests

    <Fact>
    Public Sub SavedWeekPlanComesBackWhenTheRosterIsOpenedAgain()
        Dim app = NucleusApplication.NucleusApp
        Dim dbFile = Path.Combine(Path.GetTempPath(), $"nucleus-ugy-{Guid.NewGuid():N}.sdf")
        Assert.True(app.DBConnect("3.5", dbFile, ""), app.DBConnectError)

        ' A week without a plan opens empty, with only Saturday flagged as a holiday.
        Using terv As New UgyeletTerv(New List(Of String) From {"Dr. Orvos Olga"}, New List(Of String) From {"Nővér Nóra"})
            terv.Show()
            Assert.Equal("", Find(Of Label)(terv, "O11").Text)
            Assert.True(Find(Of CheckBox)(terv, "CB6").Checked)
            Find(Of CheckBox)(terv, "CB1").Checked = True
            Find(Of Label)(terv, "O11").Text = "Dr. Orvos Olga"
            Find(Of Label)(terv, "N73").Text = "Nővér Nóra"
            Find(Of Button)(terv, "B_SAVETERV").PerformClick()
            Find(Of Button)(terv, "B_SAVETERV").PerformClick()
        End Using

        Assert.Equal(1, CInt(app.DBConn.RunScalarQry("SELECT COUNT(*) FROM Data WHERE RecordType='UgyeletiTv'")))
        Using terv As New UgyeletTerv(New List(Of String), New List(Of String))
            terv.Show()
            Assert.True(Find(Of CheckBox)(terv, "CB1").Checked)
            Assert.Equal("Dr. Orvos Olga", Find(Of Label)(terv, "O11").Text)
            Assert.Equal("Nővér Nóra", Find(Of Label)(terv, "N73").Text)
        End Using
    End Sub

End Class
