Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' Marks printed prescriptions of a sheet as wrong (hibás, spoilt): their Receptek Status
    ''' becomes -1, so they count neither as open (Status 0) nor as printed for the reports
    ''' (Status &gt; 0); unmarking gives them back Status 1 (printed). Prescriptions already
    ''' reported (Status bit 2) are not listed. The checked items are the marked ones.
    ''' </summary>
    Partial Public Class MarkWrong
        Inherits ReceptListForm

        ''' <summary>The printed prescriptions of sheet <paramref name="recID"/>; with <paramref name="withPermanent"/> those of the permanent drugs (type "A", Status 1) too.</summary>
        Public Sub New(recID As Long, withPermanent As Boolean)
            MyBase.New("Hibás receptek bejelölése", "Jelölés mentése")
            Fill("R.Parent=@P AND R.Printed IS NOT NULL AND R.Status IN (-1, 0, 1) AND (R.Type<>'A' OR R.Status<>0)" & If(withPermanent, "", " AND (R.Type IS NULL OR R.Type<>'A')"), "@P", recID)
            Dim wrong = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToList("SELECT ID FROM Receptek WHERE Parent=@P AND Status=-1", "@P", recID)
            For Each it As ListViewItem In List.Items
                it.Checked = wrong IsNot Nothing AndAlso wrong.Contains(CStr(it.Tag))
            Next
        End Sub

        Protected Overrides Sub DoAction(items As List(Of ListViewItem))
            Dim db = NucleusApplication.NucleusApp.DBConn?.DBClient
            If db Is Nothing Then Return
            For Each it As ListViewItem In List.Items
                If it.Checked Then
                    db.RunParametricSql("UPDATE Receptek SET Status=-1 WHERE ID=@ID AND Status IN (0, 1)", "@ID", CLng(it.Tag))
                Else
                    db.RunParametricSql("UPDATE Receptek SET Status=1 WHERE ID=@ID AND Status=-1", "@ID", CLng(it.Tag))
                End If
            Next
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
