Imports telroZo.Common

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A journal window whose records hang in a tree of groups: the eDocument manager
    ''' (eDokumentum kezelő, data source 1). Its records are the stored documents (Dokumentumok)
    ''' of the eDocument kinds, a group per kind: check box 1 the driving fitness certificates
    ''' (ReportName 'rtf_Jogsi'), check box 2 the school certificates ('rtf_Iga'); their state
    ''' comes from the eDocument tasks (EESZTTasks DS send, DR revoke, DC check). The buttons go to
    ''' the front-end as <see cref="Naplo"/>'s do, with the chosen document's ID in Id.
    ''' </summary>
    Partial Public Class TreeNaplo
        Inherits Form

        ''' <summary>The names (nedEventArgs.Refer) of the buttons, in the order of the buttons' labels.</summary>
        Public Shared ReadOnly ButtonNames As String() = {"BtnAdd", "BtnDel", "BtnPrint", "BtnOpt", "BtnCheck"}
        ''' <summary>The ReportName of the documents of each check box's kind.</summary>
        Private Shared ReadOnly Kinds As String() = {"rtf_Jogsi", "rtf_Iga", ""}

        ''' <summary>The tree of the records: a node per group, a child per record (Tag its ID).</summary>
        Public ReadOnly Property Tree As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        ''' <summary>The window's data source (1: the eDocuments).</summary>
        Public ReadOnly Property Connection As Integer

        Private ReadOnly _checks As New List(Of CheckBox)
        Private ReadOnly _from As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy.MM.dd", .Width = 100}
        Private ReadOnly _to As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "yyyy.MM.dd", .Width = 100}
        Private ReadOnly _widths As Integer()
        Private ReadOnly _withPeriod As Boolean

        ''' <summary>
        ''' Builds the window. Labels that are Nothing or "" leave their check box or button out
        ''' (they keep their place in the order).
        ''' </summary>
        ''' <param name="title">The window title (the front-ends tell the journals apart by it).</param>
        ''' <param name="checkBoxes">Labels of the group filter check boxes.</param>
        ''' <param name="columns">The column headers.</param>
        ''' <param name="widths">The column widths in percent of the list's width (0: hidden).</param>
        ''' <param name="withPeriod">Show the period (from, to) filter.</param>
        ''' <param name="option2">Taken as the callers give it.</param>
        ''' <param name="checked">The check boxes start checked.</param>
        ''' <param name="buttons">Labels of the action buttons, named by <see cref="ButtonNames"/>.</param>
        ''' <param name="connection">The data source (see <see cref="Connection"/>).</param>
        Public Sub New(title As String, checkBoxes As String(), columns As String(), widths As Integer(), withPeriod As Boolean, option2 As Boolean,
                       checked As Boolean, buttons As String(), connection As Integer)
            Text = title
            Me.Connection = connection
            _widths = If(widths, New Integer() {})
            _withPeriod = withPeriod
            Size = New Size(1000, 600)
            StartPosition = FormStartPosition.CenterScreen
            Dim top As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
            If withPeriod Then
                _from.Value = Today.AddMonths(-3)
                _to.Value = Today
                top.Controls.AddRange({New Label With {.Text = "Időszak:", .AutoSize = True}, _from, _to})
                AddHandler _from.ValueChanged, Sub() ReloadData()
                AddHandler _to.ValueChanged, Sub() ReloadData()
            End If
            For i = 0 To If(checkBoxes, {}).Length - 1
                Dim cb As CheckBox = Nothing
                If Not String.IsNullOrEmpty(checkBoxes(i)) Then
                    cb = New CheckBox With {.Text = checkBoxes(i), .AutoSize = True, .Checked = checked}
                    AddHandler cb.CheckedChanged, Sub() ReloadData()
                    top.Controls.Add(cb)
                End If
                _checks.Add(cb)
            Next
            For Each c In If(columns, {})
                Tree.Columns.Add(If(c, ""))
            Next
            AddHandler Tree.Resize, Sub() SizeColumns()
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Right, .FlowDirection = FlowDirection.TopDown, .Width = 170}
            For i = 0 To Math.Min(If(buttons, {}).Length, ButtonNames.Length) - 1
                If String.IsNullOrEmpty(buttons(i)) Then Continue For
                Dim b As New Button With {.Name = ButtonNames(i), .Text = buttons(i), .Width = 160, .Height = 30}
                AddHandler b.Click, AddressOf ButtonClicked
                bar.Controls.Add(b)
            Next
            Controls.Add(Tree)
            Controls.Add(bar)
            Controls.Add(top)
            SizeColumns()
        End Sub

        Private Sub SizeColumns()
            For i = 0 To Tree.Columns.Count - 1
                Tree.Columns(i).Width = If(i < _widths.Length, CInt(Tree.ClientSize.Width * _widths(i) / 100), 0)
            Next
        End Sub

        ''' <summary>The ID of the chosen record; 0 when none (or a group) is chosen.</summary>
        Public ReadOnly Property SelectedID As Long
            Get
                If Tree.SelectedItems.Count = 0 OrElse Tree.SelectedItems(0).Tag Is Nothing Then Return 0
                Return CLng(Tree.SelectedItems(0).Tag)
            End Get
        End Property

        ''' <summary>Fills the tree again from the data source and enables the window.</summary>
        Public Sub ReloadData()
            Tree.BeginUpdate()
            Tree.Items.Clear()
            Tree.Groups.Clear()
            If Connection = 1 Then FillEDocs()
            Tree.EndUpdate()
            Enabled = True
        End Sub

        Private Sub FillEDocs()
            Dim app = NucleusApplication.NucleusApp
            Dim db = app.DBConn?.DBClient
            If db Is Nothing Then Return
            Dim sender = If(app.SzolgaltatoAdatok?.Nev, "")
            For i = 0 To Math.Min(_checks.Count, Kinds.Length) - 1
                If _checks(i) Is Nothing OrElse Not _checks(i).Checked OrElse Kinds(i) = "" Then Continue For
                Dim group = Tree.Groups.Add(Kinds(i), _checks(i).Text)
                Dim rows = db.RunSqlToTable("SELECT D.ID, D.Root, D.Description, D.Created FROM Dokumentumok D WHERE D.ReportName=@R AND D.Created>=@From AND D.Created<@To ORDER BY D.Created DESC",
                                            "@R", Kinds(i), "@From", If(_withPeriod, _from.Value.Date, New Date(1900, 1, 1)), "@To", If(_withPeriod, _to.Value.Date.AddDays(1), New Date(9999, 1, 1)))
                If rows Is Nothing Then Continue For
                For Each r As DataRow In rows.Rows
                    Dim id = CLng(r("ID"))
                    Dim p = DataModel.Person.GetPerson(CLng(r("Root")), False)
                    Dim task = db.RunSqlToRow("SELECT TOP(1) TaskType, Status, Processed, Message FROM EESZTTasks WHERE TaskType IN ('DS','DR','DC') AND RefID=@ID ORDER BY ID DESC", "@ID", id)
                    Dim created = If(IsDBNull(r("Created")), "", CDate(r("Created")).ToString("yyyy.MM.dd HH:mm"))
                    Dim last = If(task Is Nothing OrElse IsDBNull(task(2)), "", CDate(task(2)).ToString("yyyy.MM.dd HH:mm"))
                    Dim cells = {If(p Is Nothing, "", $"{p.Nev} ({p.SzulIdo})"), sender, Convert.ToString(r("Description")), id.ToString(), created, TaskState(task), last}
                    Tree.Items.Add(New ListViewItem(cells.Take(Math.Max(1, Tree.Columns.Count)).ToArray(), group) With {.Tag = id})
                Next
            Next
        End Sub

        ''' <summary>The state of a document from its last eDocument task (TaskType, Status, Processed, Message).</summary>
        Private Shared Function TaskState(task As Object()) As String
            If task Is Nothing Then Return "Nincs beküldve"
            Dim status = CInt(task(1))
            If status = 0 Then Return "Folyamatban"
            If status < 0 Then Return "Hiba: " & Convert.ToString(task(3))
            Select Case CStr(task(0))
                Case "DS" : Return "Beküldve"
                Case "DR" : Return "Visszavonva"
                Case Else : Return If(IsDBNull(task(3)), "Ellenőrizve", CStr(task(3)))
            End Select
        End Function

        ''' <summary>
        ''' A button: the front-end gets it (GP/UGY as SideBarButtonClick, MD as PanelToolClicked,
        ''' CO as onNaploButtonClick) with the button's name in Refer and the chosen record's ID in Id.
        ''' </summary>
        Private Sub ButtonClicked(sender As Object, e As EventArgs)
            Dim id = SelectedID
            If id = 0 Then Return
            Dim kind As EventTypes
            Select Case NucleusApplication.NucleusApp.FrontEnd
                Case NucleusApplication.FE.GP, NucleusApplication.FE.UGY : kind = EventTypes.SideBarButtonClick
                Case NucleusApplication.FE.CO : kind = EventTypes.onNaploButtonClick
                Case Else : kind = EventTypes.PanelToolClicked
            End Select
            NucleusApplication.NucleusApp.ExtCallBackHandler?.Invoke(Me, New nedEventArgs(kind, id) With {.Refer = CType(sender, Control).Name})
        End Sub

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            SizeColumns()
            ReloadData()
        End Sub

    End Class

End Namespace
