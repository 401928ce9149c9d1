Namespace telroZo.Nucleus.solveLin

    ''' <summary>
    ''' The group eRecept sender: the prescriptions not sent yet (of the user's practice); the
    ''' send button raises <see cref="RcptSending"/> for each checked one, a double-click
    ''' <see cref="RcptClicked"/>; <see cref="SetStatus"/> shows the outcome of a send.
    ''' </summary>
    Partial Public Class ERcptSender
        Inherits nedRecept.ReceptListForm

        ''' <summary>The item's (sender's) prescription is to be sent.</summary>
        Public Event RcptSending As EventHandler
        ''' <summary>The item's (sender's) prescription is to be opened.</summary>
        Public Event RcptClicked As EventHandler

        ''' <summary>The EESZT connection the sends go through.</summary>
        Public ReadOnly Property EESZT As telroZo.Nucleus.EESZT.EESZTService

        ''' <summary>The unsent prescriptions of the last 30 days.</summary>
        Public Sub New(eeszt As telroZo.Nucleus.EESZT.EESZTService)
            MyBase.New("eRecept csoportos beküldése", "Beküldés")
            Me.EESZT = eeszt
            Fill("(R.Type<>'A' OR R.Status<>0) AND R.Parent>=0 AND R.Printed IS NULL AND D.Created>=@From AND NOT EXISTS (SELECT 1 FROM EESZTTasks T WHERE T.TaskType='RS' AND T.RefID=R.ID AND T.Status=1)", "@From", Today.AddDays(-30))
            AddHandler List.DoubleClick, Sub() If List.SelectedItems.Count > 0 Then RaiseEvent RcptClicked(List.SelectedItems(0), EventArgs.Empty)
        End Sub

        Protected Overrides Sub DoAction(items As List(Of ListViewItem))
            If EESZT IsNot Nothing AndAlso Not EESZT.HasValidSAML Then
                NucleusApplication.ShowWarrning("eRecept beküldés", "Nincs érvényes EESZT bejelentkezés!", Me)
                Return
            End If
            For Each it In items
                it.BackColor = Color.LightYellow
                RaiseEvent RcptSending(it, EventArgs.Empty)
            Next
        End Sub

        ''' <summary>Shows the outcome of sending Receptek row <paramref name="refId"/>: 1 sent (green), &lt; 0 failed (red).</summary>
        Public Sub SetStatus(refId As Long, result As Integer)
            For Each it As ListViewItem In List.Items
                If CLng(it.Tag) = refId Then
                    it.BackColor = If(result = 1, Color.LightGreen, If(result < 0, Color.LightCoral, it.BackColor))
                    If result = 1 Then it.Checked = False
                End If
            Next
        End Sub
    End Class

End Namespace
