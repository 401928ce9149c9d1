Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The common part of the prescription list windows: a checkable list of Receptek rows
    ''' (item Tag = Receptek ID; columns date, drug, quantity, EESZT identifier) and an action button.
    ''' </summary>
    Public MustInherit Class ReceptListForm
        Inherits Form

        ''' <summary>The list of prescriptions.</summary>
        Protected ReadOnly List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .CheckBoxes = True}
        ''' <summary>The window's action button.</summary>
        Protected ReadOnly Action As New Button With {.Dock = DockStyle.Right, .Width = 140}

        ''' <summary>A window titled <paramref name="title"/> whose button reads <paramref name="actionText"/>.</summary>
        Protected Sub New(title As String, actionText As String)
            Text = title
            Size = New Size(720, 420)
            StartPosition = FormStartPosition.CenterParent
            For Each c In {"Dátum", "Gyógyszer", "Mennyiség", "EESZT azonosító"}
                List.Columns.Add(c, If(c = "Gyógyszer", 300, 120))
            Next
            Action.Text = actionText
            Dim bottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 30}
            Dim bClose As New Button With {.Text = "Bezárás", .Dock = DockStyle.Right, .Width = 100, .DialogResult = DialogResult.Cancel}
            bottom.Controls.AddRange({Action, bClose})
            Controls.AddRange({List, bottom})
            CancelButton = bClose
            AddHandler Action.Click, Sub() DoAction(List.CheckedItems.Cast(Of ListViewItem).ToList())
        End Sub

        ''' <summary>The button was pressed with these items checked.</summary>
        Protected MustOverride Sub DoAction(items As List(Of ListViewItem))

        ''' <summary>
        ''' Fills the list with the Receptek rows matching <paramref name="where"/> (on Receptek R;
        ''' parameters as name/value pairs), with the EESZT identifier of their sent eRecept.
        ''' </summary>
        Protected Sub Fill(where As String, ParamArray args() As Object)
            List.Items.Clear()
            Dim rows = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT R.ID, R.Printed, D.Created, D.XML, (SELECT MAX(EID) FROM EESZTTasks T WHERE T.TaskType='RS' AND T.RefID=R.ID AND T.Status=1) AS EID " &
                "FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE " & where & " ORDER BY R.ID", args)
            If rows Is Nothing Then Return
            For Each r As DataRow In rows.Rows
                Dim x As New nedRecept(0, 0, 0, Nothing, If(IsDBNull(r("XML")), "", CStr(r("XML"))), "", "", "")
                Dim d = If(IsDBNull(r("Printed")), r("Created"), r("Printed"))
                List.Items.Add(New ListViewItem({If(IsDBNull(d), "", CDate(d).ToString("yyyy.MM.dd")), If(x.GYOGYSZER_NEV <> "", x.GYOGYSZER_NEV, x.MAGISZT_NEV),
                                                 x.MENNYISEG, If(IsDBNull(r("EID")), "", CStr(r("EID")))}) With {.Tag = CLng(r("ID"))})
            Next
        End Sub

    End Class

    ''' <summary>Revokes sent eRecepts of a sheet (those not revoked yet): raises <see cref="RcptRevoking"/> for each checked one (sender: its list item, Tag the Receptek ID).</summary>
    Partial Public Class RevokeERcpt
        Inherits ReceptListForm

        ''' <summary>The eRecept of the item (sender) is to be revoked.</summary>
        Public Event RcptRevoking As EventHandler

        ''' <summary>The sent eRecepts of sheet <paramref name="recID"/> that were not revoked (task RR).</summary>
        Public Sub New(recID As Long)
            MyBase.New("eRecept visszavonása", "Visszavonás")
            Fill("R.Parent=@P AND EXISTS (SELECT 1 FROM EESZTTasks T WHERE T.TaskType='RS' AND T.RefID=R.ID AND T.Status=1) " &
                 "AND NOT EXISTS (SELECT 1 FROM EESZTTasks T WHERE T.TaskType='RR' AND T.RefID=R.ID AND T.Status=1)", "@P", recID)
        End Sub

        Protected Overrides Sub DoAction(items As List(Of ListViewItem))
            If items.Count = 0 OrElse Not NucleusApplication.ShowYesNoQuestion("eRecept visszavonása", "Visszavonja a kijelölt eRecepteket?", Me) Then Return
            For Each it In items
                RaiseEvent RcptRevoking(it, EventArgs.Empty)
                it.Checked = False
                it.ForeColor = Color.Gray
            Next
        End Sub
    End Class

    ''' <summary>Hand pharmacy: records the dispensing of a sheet's eRecepts from the practice's own stock (<see cref="RcptSetKeziKiad"/> per checked one).</summary>
    Partial Public Class Kezipatika
        Inherits ReceptListForm

        ''' <summary>The eRecept of the item (sender, Tag the Receptek ID) is dispensed from the hand pharmacy.</summary>
        Public Event RcptSetKeziKiad As EventHandler

        ''' <summary>The sent eRecepts of sheet <paramref name="recID"/>.</summary>
        Public Sub New(recID As Long)
            MyBase.New("Kézipatika", "Kiadás")
            Fill("R.Parent=@P AND EXISTS (SELECT 1 FROM EESZTTasks T WHERE T.TaskType='RS' AND T.RefID=R.ID AND T.Status=1)", "@P", recID)
        End Sub

        Protected Overrides Sub DoAction(items As List(Of ListViewItem))
            For Each it In items
                RaiseEvent RcptSetKeziKiad(it, EventArgs.Empty)
                it.Checked = False
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Chooses the sent eRecepts of a sheet whose certificate (igazolás) is to be printed:
    ''' <see cref="IDsToPrint"/> lists their Receptek IDs.
    ''' </summary>
    Partial Public Class ERcptIgazolas
        Inherits ReceptListForm

        ''' <summary>The chosen Receptek IDs, comma separated ("" = none).</summary>
        Public ReadOnly Property IDsToPrint As String = ""
        ''' <summary>The sheet has eRecepts that were sent or printed.</summary>
        Public ReadOnly Property AnyPrinted As Boolean

        ''' <summary>The sent eRecepts of sheet <paramref name="recID"/>.</summary>
        Public Sub New(recID As Long)
            MyBase.New("eRecept igazolás", "Igazolás nyomtatása")
            Fill("R.Parent=@P AND EXISTS (SELECT 1 FROM EESZTTasks T WHERE T.TaskType='RS' AND T.RefID=R.ID AND T.Status=1)", "@P", recID)
            _AnyPrinted = List.Items.Count > 0
        End Sub

        Protected Overrides Sub DoAction(items As List(Of ListViewItem))
            _IDsToPrint = String.Join(",", items.Select(Function(i) CLng(i.Tag).ToString()))
            If _IDsToPrint <> "" Then DialogResult = DialogResult.OK
        End Sub
    End Class

    ''' <summary>The group eRecept sender under the name the front-ends importing this namespace use.</summary>
    Public Class ERcptSender
        Inherits solveLin.ERcptSender

        ''' <summary>The unsent prescriptions, sent through <paramref name="eeszt"/>.</summary>
        Public Sub New(eeszt As EESZT.EESZTService)
            MyBase.New(eeszt)
        End Sub
    End Class

End Namespace
