' Runs the typed SQL text on the practice database when Run is pressed. Text starting with SELECT,
' in any case, is read into a table shown in the grid. Anything else is executed, and only whether
' it succeeded is shown in the status label. Only the first word decides the path.
Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The administrator's SQL window: runs the typed command on the practice database; a query
    ''' (SELECT) shows its rows, any other command reports whether it ran.
    ''' </summary>
    Public Class DBCommandDlg
        Inherits Form

        Private ReadOnly _sql As New TextBox With {.Name = "Sql", .Dock = DockStyle.Top, .Multiline = True, .Height = 110, .ScrollBars = ScrollBars.Vertical, .Font = New Font(FontFamily.GenericMonospace, 9)}
        Private ReadOnly _grid As New DataGridView With {.Name = "Result", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False}
        Private ReadOnly _result As New Label With {.Name = "Status", .AutoSize = True, .Anchor = AnchorStyles.Left}

        ''' <summary>Creates the window.</summary>
        Public Sub New()
            Text = "SQL parancs futtatása"
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(760, 480)
            Dim run As New Button With {.Name = "Run", .Text = "Futtatás"}
            Dim close As New Button With {.Name = "Close", .Text = "Bezár", .DialogResult = DialogResult.Cancel}
            Dim btns As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
            btns.Controls.AddRange(New Control() {run, close, _result})
            ' In this add order the grid is docked last, so the text box and the button bar take
            ' their space first and the grid fills what is left.
            Controls.AddRange(New Control() {_grid, btns, _sql})
            CancelButton = close
            AddHandler run.Click, Sub() RunCommand()
        End Sub

        Private Sub RunCommand()
            Dim sql = _sql.Text.Trim()
            If sql = "" Then Return
            Dim db = NucleusApplication.NucleusApp.DBConn
            Cursor = Cursors.WaitCursor
            Try
                If sql.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    Dim dt As DataTable = db.RunSqlToTable(sql)
                    _grid.DataSource = dt
                    ' A Nothing table stands for both an empty result and a failed query.
                    _result.Text = If(dt Is Nothing, "Nincs eredmény (vagy hibás lekérdezés).", $"{dt.Rows.Count} sor.")
                Else
                    ' Clears the previous query's rows so they are not read as this command's
                    ' result.
                    _grid.DataSource = Nothing
                    _result.Text = If(db.RunSqlCmd(sql), "A parancs végrehajtva.", "A parancs végrehajtása nem sikerült!")
                End If
            Finally
                ' Runs even when the database call throws, so the wait cursor is never left on.
                Cursor = Cursors.Default
            End Try
        End Sub

    End Class

End Namespace
