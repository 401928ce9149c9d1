' Edits a whole table. OnLoad reads every row into a DataTable bound to the grid, and Save turns
' each row's RowState into one parameterized INSERT, UPDATE or DELETE. The column names given as
' keys build the WHERE clause of updates and deletes, so they must be columns of the table. The
' DataTable's change tracking carries the edits from the grid to Save, and it is reset once Save
' has run.
Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Edits the rows of a database table (e.g. Config) in a grid. Save writes the changed, added
    ''' and deleted rows back, finding each row by its key columns; the values go as parameters.
    ''' </summary>
    Public Class ConfigDlg
        Inherits Form

        Private ReadOnly _table As String
        Private ReadOnly _keys As String()
        Private ReadOnly _grid As New DataGridView With {.Name = "Grid", .Dock = DockStyle.Fill, .AllowUserToAddRows = True, .AllowUserToDeleteRows = True}
        ''' <summary>
        ''' Stays Nothing until OnLoad has run; until then Save returns at once.
        ''' </summary>
        Private _data As DataTable

        ''' <summary>Creates the editor of the table; keys name the columns that identify a row.</summary>
        Public Sub New(table As String, keys As String())
            _table = table
            _keys = keys
            Text = $"{table} tábla szerkesztése"
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(760, 480)
            Dim saveBtn As New Button With {.Name = "Save", .Text = "Mentés"}
            Dim close As New Button With {.Name = "Close", .Text = "Bezár", .DialogResult = DialogResult.Cancel}
            Dim btns As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            btns.Controls.AddRange({close, saveBtn})
            Controls.AddRange(New Control() {_grid, btns})
            CancelButton = close
            AddHandler saveBtn.Click, Sub() Save()
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            _data = NucleusApplication.NucleusApp.DBConn.RunSqlToTable($"SELECT * FROM [{_table}]")
            _grid.DataSource = _data
        End Sub

        ''' <summary>Writes the grid's changes to the table.</summary>
        Private Sub Save()
            If _data Is Nothing Then Return
            ' Commits the cell and row still being edited, so their RowState is set before the
            ' rows are read.
            _grid.EndEdit()
            BindingContext(_data).EndCurrentEdit()
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim cols = _data.Columns.Cast(Of DataColumn)().ToList()
            For Each r In _data.Rows.Cast(Of DataRow)().ToList()
                Dim pars As New List(Of Object)
                ' For the keys {"Name", "Code"} this gives "[Name]=@k0 AND [Code]=@k1".
                Dim where = String.Join(" AND ", _keys.Select(Function(k, i) $"[{k}]=@k{i}"))
                If r.RowState = DataRowState.Modified OrElse r.RowState = DataRowState.Deleted Then
                    ' The key values come from the Original version because a deleted row has no
                    ' current values, and a row whose key was edited must still match the stored
                    ' row.
                    For i = 0 To _keys.Length - 1
                        pars.AddRange({"@k" & i, r(_keys(i), DataRowVersion.Original)})
                    Next
                End If
                Select Case r.RowState
                    Case DataRowState.Added
                        For i = 0 To cols.Count - 1
                            pars.AddRange({"@p" & i, r(i)})
                        Next
                        db.RunParametricSql($"INSERT INTO [{_table}] ({String.Join(",", cols.Select(Function(c) $"[{c.ColumnName}]"))}) VALUES ({String.Join(",", cols.Select(Function(c, i) "@p" & i))})", pars.ToArray())
                    Case DataRowState.Modified
                        For i = 0 To cols.Count - 1
                            pars.AddRange({"@p" & i, r(i)})
                        Next
                        ' Every column is written, keys included, while the WHERE clause matches
                        ' the old key values.
                        db.RunParametricSql($"UPDATE [{_table}] SET {String.Join(",", cols.Select(Function(c, i) $"[{c.ColumnName}]=@p{i}"))} WHERE {where}", pars.ToArray())
                    Case DataRowState.Deleted
                        db.RunParametricSql($"DELETE FROM [{_table}] WHERE {where}", pars.ToArray())
                End Select
            Next
            ' Marks all rows Unchanged and drops the deleted ones, so a second Save does not write
            ' them again.
            _data.AcceptChanges()
        End Sub

    End Class

End Namespace
