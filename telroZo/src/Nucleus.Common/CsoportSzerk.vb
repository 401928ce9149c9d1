Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' MD "Csoport szerkesztő": the editor of the groups of the code lists. A group is a Name of
    ''' the dictionary table (as the template editor's "Csoport" is a Lists Name): the rows with
    ''' that Name, each a Code and a Value, read by the program's pick lists and F2 lists. A group
    ''' is chosen or a new name typed; its rows are edited in the grid (new rows at the bottom,
    ''' Delete removes one) and saved in one transaction (new rows get the group's ListType). A
    ''' group of NucleusApp.PrivateLists lives in the user's own table (SzotarTable), any other in
    ''' Lists, as the lists are read.
    ''' </summary>
    Public Class CsoportSzerk
        Inherits Form

        Private ReadOnly _Csoport As New ComboBox With {.Width = 300, .DropDownStyle = ComboBoxStyle.DropDown}
        Private ReadOnly _Grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True,
                                                         .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .RowHeadersWidth = 24}
        Private _Sorok As DataTable
        Private _Nev As String = ""

        ''' <summary>The group editor.</summary>
        Public Sub New()
            Text = "Csoport szerkesztő"
            Size = New Size(760, 520)
            StartPosition = FormStartPosition.CenterParent
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 34}
            Dim bLoad As New Button With {.Text = "Megnyitás", .AutoSize = True}
            Dim bSave As New Button With {.Text = "Mentés", .AutoSize = True}
            bar.Controls.AddRange({New Label With {.Text = "Csoport:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, _Csoport, bLoad, bSave})
            Controls.Add(_Grid)
            Controls.Add(bar)
            Dim app = NucleusApplication.NucleusApp
            Dim nevek = app.DBConn.RunSqlToList("SELECT DISTINCT Name FROM Lists ORDER BY Name")
            If app.SzotarTable <> "Lists" Then nevek.AddRange(app.PrivateLists.Except(nevek))
            _Csoport.Items.AddRange(nevek.ToArray())
            AddHandler _Csoport.SelectionChangeCommitted, Sub() BeginInvoke(New Action(AddressOf LoadGroup))
            AddHandler bLoad.Click, Sub() LoadGroup()
            AddHandler bSave.Click, Sub() Save()
            AddHandler FormClosing, Sub(s, e) e.Cancel = Not AskSave()
        End Sub

        ''' <summary>The table the group is kept in.</summary>
        Private Shared Function Tabla(nev As String) As String
            Dim app = NucleusApplication.NucleusApp
            Return If(Array.IndexOf(app.PrivateLists, nev) >= 0, app.SzotarTable, "Lists")
        End Function

        ''' <summary>Loads the group named in the box (after asking to save the open one).</summary>
        Private Sub LoadGroup()
            Dim nev = _Csoport.Text.Trim()
            If nev = "" OrElse Not AskSave() Then Return
            _Nev = nev
            _Sorok = New DataTable
            _Sorok.Columns.Add("ID", GetType(Long))
            _Sorok.Columns.Add("Code", GetType(String))
            _Sorok.Columns.Add("Value", GetType(String))
            Dim rows = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable($"SELECT ID, Code, Value FROM {Tabla(nev)} WHERE Name=@N ORDER BY Code", "@N", nev)
            If rows IsNot Nothing Then
                For Each r As DataRow In rows.Rows
                    _Sorok.Rows.Add(r(0), r(1), r(2))
                Next
            End If
            _Sorok.AcceptChanges()
            _Grid.DataSource = _Sorok
            _Grid.Columns("ID").Visible = False
            _Grid.Columns("Code").HeaderText = "Kód"
            _Grid.Columns("Value").HeaderText = "Érték"
            Text = "Csoport szerkesztő - " & nev
        End Sub

        ''' <summary>True when there is nothing unsaved, or the user saved or dropped it; False to stay.</summary>
        Private Function AskSave() As Boolean
            _Grid.EndEdit()
            If _Sorok Is Nothing OrElse _Sorok.GetChanges() Is Nothing Then Return True
            If NucleusApplication.ShowYesNoQuestion(Text, $"A(z) {_Nev} csoport módosításai nincsenek mentve. Menti őket?", Me) Then Return Save()
            _Sorok.RejectChanges()
            Return True
        End Function

        ''' <summary>Writes the changed rows of the group; True when saved.</summary>
        Private Function Save() As Boolean
            If _Sorok Is Nothing Then Return True
            _Grid.EndEdit()
            BindingContext(_Sorok).EndCurrentEdit()
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim t = Tabla(_Nev)
            Dim listType = db.DBClient.RunParametricScalar($"SELECT MAX(ListType) FROM {t} WHERE Name=@N", "@N", _Nev)
            Dim ok = True
            db.BeginTransaction()
            For Each r As DataRow In _Sorok.Rows
                Select Case r.RowState
                    Case DataRowState.Added
                        ' The grid's empty new-row line (Mono's grid commits it as a row) is no row of the group.
                        If IsDBNull(r("Code")) AndAlso IsDBNull(r("Value")) Then Continue For
                        ok = ok AndAlso db.RunParametricSql($"INSERT INTO {t} (Name, ListType, Code, Value) VALUES (@N, @T, @C, @V)", "@N", _Nev, "@T", listType, "@C", r("Code"), "@V", r("Value"))
                    Case DataRowState.Modified
                        ok = ok AndAlso db.RunParametricSql($"UPDATE {t} SET Code=@C, Value=@V WHERE ID=@ID", "@C", r("Code"), "@V", r("Value"), "@ID", r("ID"))
                    Case DataRowState.Deleted
                        ok = ok AndAlso db.RunParametricSql($"DELETE FROM {t} WHERE ID=@ID", "@ID", r("ID", DataRowVersion.Original))
                End Select
            Next
            If Not ok Then
                db.RollbackTransaction()
                NucleusApplication.ShowError(Text, "A csoport mentése nem sikerült: " & db.LastError, Me)
                Return False
            End If
            db.CommitTransaction()
            If Not _Csoport.Items.Contains(_Nev) Then _Csoport.Items.Add(_Nev)
            _Sorok.AcceptChanges()
            LoadGroup()
            Return True
        End Function

    End Class

End Namespace
