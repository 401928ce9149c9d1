Imports Nucleus

''' <summary>
''' The on-call duty roster (UGY job 26), opened from the on-call menu and driven as a user drives it.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class UgyeletTervTests

    <Fact>
    Public Sub UGY26_DutyRoster_SavedWeekPlanComesBackWhenTheRosterIsOpenedAgain()
        Dim ugy = UGYSheetTests.Begin()
        ' A week without a plan opens (from the on-call menu) empty, with only Saturday flagged as a holiday.
        Click(ugy.MainMenu, "UGYTERV")
        Using terv = Application.OpenForms.OfType(Of UgyeletTerv)().Single()
            Assert.Equal("", Find(Of Label)(terv, "O11").Text)
            Assert.True(Find(Of CheckBox)(terv, "CB6").Checked)
            Find(Of CheckBox)(terv, "CB1").Checked = True
            Find(Of Label)(terv, "O11").Text = "Dr. Orvos Olga"
            Find(Of Label)(terv, "N73").Text = "Nővér Nóra"
            Find(Of Button)(terv, "B_SAVETERV").PerformClick()
            Find(Of Button)(terv, "B_SAVETERV").PerformClick()
        End Using

        Assert.Equal(1, CInt(App.DBConn.RunScalarQry("SELECT COUNT(*) FROM Data WHERE RecordType='UgyeletiTv'")))
        Click(ugy.MainMenu, "UGYTERV")
        Using terv = Application.OpenForms.OfType(Of UgyeletTerv)().Single()
            Assert.True(Find(Of CheckBox)(terv, "CB1").Checked)
            Assert.Equal("Dr. Orvos Olga", Find(Of Label)(terv, "O11").Text)
            Assert.Equal("Nővér Nóra", Find(Of Label)(terv, "N73").Text)
        End Using
    End Sub

End Class
