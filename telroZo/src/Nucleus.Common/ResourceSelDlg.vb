' Lists the newest version of every 'nedReport' resource, in one of two modes fixed by the
' constructor. In one mode the user ticks which templates stay offered. In the other the user
' manages the "rtf_" templates as files. _own decides the checkboxes, the buttons and the name
' filter in FillList. Each item's Tag holds the row ID, which saving and exporting use; deleting
' goes by the name in the second column. Adding and deleting reload the list through FillList,
' while saving the offered set closes the dialog with OK instead.
Imports System.IO

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The document templates (Resources 'nedReport', latest version of each name): either which
    ''' of them are offered (a hidden template's Status is negated, so Status &gt; 0 no longer
    ''' finds it and unhiding restores it), or the practice's own RTF templates ("rtf_" names),
    ''' added from an RTF file as a new version, saved to a file or deleted.
    ''' </summary>
    Partial Public Class ResourceSelDlg
        Inherits Form

        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .HideSelection = False}
        ''' <summary>
        ''' True in the own-templates mode: only "rtf_" names are listed, and the file buttons
        ''' replace the Save button.
        ''' </summary>
        Private ReadOnly _own As Boolean

        ''' <summary>
        ''' The dialog: <paramref name="ownTemplates"/> the practice's own RTF templates, else the
        ''' choice of the offered templates. <paramref name="option2"/> is taken as the callers give it.
        ''' </summary>
        Public Sub New(ownTemplates As Boolean, option2 As Boolean)
            _own = ownTemplates
            Text = If(ownTemplates, "Saját iratsablonok", "Iratminták rendezése")
            Size = New Size(620, 520)
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False : ShowInTaskbar = False
            ' Checkboxes appear only when choosing the offered templates; FillList still sets
            ' Checked in the other mode, but it is not shown there.
            _list.CheckBoxes = Not ownTemplates
            _list.Columns.Add("Iratminta", 360)
            _list.Columns.Add("Név", 140)
            _list.Columns.Add("Verzió", 60)
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            Dim bClose As New Button With {.Text = "Bezárás", .Width = 100, .DialogResult = DialogResult.Cancel}
            bar.Controls.Add(bClose)
            If ownTemplates Then
                Dim bAdd As New Button With {.Text = "Betöltés fájlból", .AutoSize = True}
                Dim bExp As New Button With {.Text = "Mentés fájlba", .AutoSize = True}
                Dim bDel As New Button With {.Text = "Törlés", .AutoSize = True}
                AddHandler bAdd.Click, Sub() AddFromFile()
                AddHandler bExp.Click, Sub() SaveToFile()
                AddHandler bDel.Click, Sub() DeleteSelected()
                ' With right-to-left flow the buttons run from the right as Close, Delete, Save to
                ' file, Load from file.
                bar.Controls.AddRange({bDel, bExp, bAdd})
            Else
                Dim bSave As New Button With {.Text = "Mentés", .Width = 100}
                AddHandler bSave.Click, Sub() SaveOffered()
                bar.Controls.Add(bSave)
            End If
            CancelButton = bClose
            Controls.Add(_list)
            Controls.Add(bar)
            FillList()
        End Sub

        Private ReadOnly Property Db As DBConn.DBClient
            Get
                ' Read on every use, so it is Nothing while there is no connection; FillList then
                ' leaves the list empty.
                Return NucleusApplication.NucleusApp.DBConn?.DBClient
            End Get
        End Property

        Private Sub FillList()
            _list.Items.Clear()
            If Db Is Nothing Then Return
            ' The MAX subquery has no Status filter, so a name whose newest version is hidden is
            ' still listed (unchecked) and can be restored; older versions never appear.
            Dim rows = Db.RunSqlToTable("SELECT R.ID, R.ResourceName, R.Version, R.Status, R.XML FROM Resources R WHERE R.ResourceType='nedReport' AND R.Version=" &
                "(SELECT MAX(X.Version) FROM Resources X WHERE X.ResourceType='nedReport' AND X.ResourceName=R.ResourceName) ORDER BY R.ResourceName")
            If rows Is Nothing Then Return
            For Each r As DataRow In rows.Rows
                Dim name = CStr(r("ResourceName"))
                ' The prefix test ignores case, so "RTF_x" counts as an own template too.
                If _own AndAlso Not name.StartsWith("rtf_", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim it As New ListViewItem({ResourceList.TemplateTitle(name, If(IsDBNull(r("XML")), "", CStr(r("XML")))), name, CStr(r("Version"))}) With {.Tag = CLng(r("ID"))}
                ' A hidden row has a negated status, so for example Status -2 shows unchecked and
                ' Status 2 checked.
                it.Checked = CInt(r("Status")) > 0
                _list.Items.Add(it)
            Next
        End Sub

        Private Sub SaveOffered()
            For Each it As ListViewItem In _list.Items
                If it.Checked Then
                    ' Each update is guarded by the current sign, so saving twice changes nothing:
                    ' a checked row at -2 becomes 2, a row already at 2 is left alone, and a row
                    ' at 0 is never touched by either branch.
                    Db.RunParametricSql("UPDATE Resources SET Status=-Status WHERE ID=@ID AND Status<0", "@ID", CLng(it.Tag))
                Else
                    Db.RunParametricSql("UPDATE Resources SET Status=-Status WHERE ID=@ID AND Status>0", "@ID", CLng(it.Tag))
                End If
            Next
            DialogResult = DialogResult.OK
        End Sub

        Private Sub AddFromFile()
            Using dlg As New OpenFileDialog With {.Filter = "RTF dokumentum|*.rtf"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The resource name comes from the file name, so "My letter.rtf" becomes
                ' "rtf_My_letter".
                Dim name = "rtf_" & Path.GetFileNameWithoutExtension(dlg.FileName).Replace(" ", "_")
                Dim ver = Db.RunParametricScalar("SELECT MAX(Version) FROM Resources WHERE ResourceType='nedReport' AND ResourceName=@N", "@N", name)
                ' With no earlier version MAX gives NULL and the version is 1; otherwise it is the
                ' newest plus one, for example 3 becomes 4, and the older rows stay in the table
                ' unlisted.
                Dim next_ = If(ver Is Nothing OrElse IsDBNull(ver), 1, CInt(ver) + 1)
                ' Status 2 is active (above 0) but not the Status 1 exam-sheet kind; the whole
                ' file goes into the XML column, and since RTF text does not start with "<",
                ' TemplateTitle shows the name without "rtf_".
                Db.RunParametricSql("INSERT INTO Resources (ResourceType, ResourceName, Version, Status, XML) VALUES ('nedReport', @N, @V, 2, @X)",
                                    "@N", name, "@V", next_, "@X", File.ReadAllText(dlg.FileName))
            End Using
            FillList()
        End Sub

        Private Sub SaveToFile()
            If _list.SelectedItems.Count = 0 Then Return
            Dim it = _list.SelectedItems(0)
            ' The suggested file name is the raw resource name from the second column, prefix
            ' included.
            Using dlg As New SaveFileDialog With {.Filter = "RTF dokumentum|*.rtf", .FileName = it.SubItems(1).Text & ".rtf"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                ' Exports exactly the listed version by its ID; Convert.ToString turns a NULL
                ' value into an empty file.
                File.WriteAllText(dlg.FileName, Convert.ToString(Db.RunParametricScalar("SELECT XML FROM Resources WHERE ID=@ID", "@ID", CLng(it.Tag))))
            End Using
        End Sub

        Private Sub DeleteSelected()
            If _list.SelectedItems.Count = 0 Then Return
            Dim it = _list.SelectedItems(0)
            If Not NucleusApplication.ShowYesNoQuestion(Text, $"Biztos, hogy törli a(z) {it.Text} iratsablont?", Me) Then Return
            ' Removes every version of the name, not only the listed row, so the template
            ' disappears completely.
            Db.RunParametricSql("DELETE FROM Resources WHERE ResourceType='nedReport' AND ResourceName=@N", "@N", it.SubItems(1).Text)
            FillList()
        End Sub

    End Class

End Namespace
