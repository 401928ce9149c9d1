Imports System.IO
Imports System.Net
Imports telroZo.DBConn
Imports telroZo.Nucleus.Common.Database
Imports telroZo.Nucleus.Common.DBConnection

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Brings the practice database up to date, showing its progress in a small window.
    ''' ShowDialog(StreamReader) runs an update command file: a line "VERSION x" starts the T-SQL
    ''' statements that bring the database to version x (separated by lines holding only GO,
    ''' "--" lines are comments); every block above the database's Config "DBVersion" runs in its
    ''' own transaction and then sets DBVersion to x. ShowDialog(file) and ShowDialog("INT", file)
    ''' take the drug database (GYOGYSZ, ATC, the subsidies PUPHAX_TERMEK, PUPHAX_TAMALAP and PUPHAX_KATEGTAM where the
    ''' front-end's upgrade made them; Config "PUPHA_Dátum") or the institution table
    ''' (INTEZMENYEK; Config "GYFINT") from a SQL Server Compact file (a path or an address).
    ''' </summary>
    Public Class DBUpdater
        Inherits Form

        Private ReadOnly _label As New Label With {.Dock = DockStyle.Top, .Height = 40, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _bar As New ProgressBar With {.Dock = DockStyle.Top, .Height = 20}
        Private ReadOnly _db As NucleusDBConn

        ''' <summary>Why the last update failed ("" after success).</summary>
        Public Property LastError As String = ""

        ''' <summary>An updater for the program's database (NucleusApp.DBConn).</summary>
        Public Sub New()
            Me.New(NucleusApplication.NucleusApp.DBConn)
        End Sub

        ''' <summary>An updater for the given database.</summary>
        Public Sub New(db As NucleusDBConn)
            _db = db
            Text = "Adatbázis frissítése"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            ControlBox = False
            ClientSize = New Size(420, 70)
            Padding = New Padding(8)
            Controls.Add(_bar)
            Controls.Add(_label)
        End Sub

        Private Sub Progress(text As String, value As Integer, max As Integer)
            _label.Text = text
            _bar.Maximum = Math.Max(1, max)
            _bar.Value = Math.Min(_bar.Maximum, Math.Max(0, value))
            Application.DoEvents()
        End Sub

        Private Function Fail(msg As String) As String
            LastError = msg
            Hide()
            NucleusApplication.ShowError("Adatbázis frissítése", "Az adatbázis frissítése nem sikerült!<br/>" & msg, Nothing)
            Return ""
        End Function

        ''' <summary>Orders version texts by their numbers ("1.10" after "1.9").</summary>
        Private Shared Function CompareVersion(a As String, b As String) As Integer
            Dim va As Version = Nothing, vb As Version = Nothing
            If Version.TryParse(If(a, ""), va) AndAlso Version.TryParse(If(b, ""), vb) Then Return va.CompareTo(vb)
            Return String.CompareOrdinal(If(a, ""), If(b, ""))
        End Function

        ''' <summary>
        ''' Runs the blocks of the update command file that are newer than the database. Returns
        ''' the version the database has afterwards, "" when an update failed.
        ''' </summary>
        Public Overloads Function ShowDialog(commands As StreamReader) As String
            Dim current = _db.GetConfig("DBVersion")
            Dim blocks As New List(Of KeyValuePair(Of String, Text.StringBuilder))
            Dim line = commands.ReadLine()
            While line IsNot Nothing
                If line.Trim().StartsWith("VERSION ", StringComparison.OrdinalIgnoreCase) Then
                    blocks.Add(New KeyValuePair(Of String, Text.StringBuilder)(line.Trim().Substring(8).Trim(), New Text.StringBuilder))
                ElseIf blocks.Count > 0 Then
                    blocks.Last().Value.AppendLine(line)
                End If
                line = commands.ReadLine()
            End While
            Dim todo = blocks.Where(Function(b) CompareVersion(b.Key, current) > 0).ToList()
            If todo.Count = 0 Then Return current
            Show()
            Try
                Dim done = 0
                For Each b In todo
                    Progress($"Frissítés a {b.Key} verzióra ...", done, todo.Count)
                    Dim script = b.Value.ToString() & vbLf & "GO" & vbLf &
                                 $"UPDATE Config SET ConfigString='{b.Key.Replace("'", "''")}' WHERE ConfigPar='DBVersion'"
                    If Not DBSchema.RunScript(_db.DBClient, script) Then Return Fail($"{b.Key}: {_db.DBClient.LastError}")
                    current = b.Key
                    done += 1
                Next
                If _db.GetConfig("DBVersion") <> current Then _db.SetConfig("DBVersion", current)
                Progress("Kész.", todo.Count, todo.Count)
                Return current
            Finally
                Close()
            End Try
        End Function

        ''' <summary>Takes the drug database from the file; returns its date (Config "PUPHA_Dátum"), "" on failure.</summary>
        Public Overloads Function ShowDialog(file As String) As String
            Return Import(file, {"GYOGYSZ", "ATC", "PUPHAX_TERMEK", "PUPHAX_TAMALAP", "PUPHAX_KATEGTAM"}, "PUPHA_Dátum")
        End Function

        ''' <summary>
        ''' Takes a reference table from the file: kind "INT" the institutions (INTEZMENYEK,
        ''' Config "GYFINT"). Returns the new version, "" on failure.
        ''' </summary>
        Public Overloads Function ShowDialog(kind As String, file As String) As String
            If kind <> "INT" Then Return Fail("Ismeretlen frissítés: " & kind)
            Return Import(file, {"INTEZMENYEK"}, "GYFINT")
        End Function

        ''' <summary>
        ''' Replaces the rows of the tables with those of the SQL Server Compact file (the columns
        ''' both have) and copies its Config value, all in one transaction.
        ''' </summary>
        Private Function Import(file As String, tables As String(), configPar As String) As String
            Show()
            Try
                Progress("Frissítés letöltése ...", 0, tables.Length + 1)
                If file.StartsWith("http", StringComparison.OrdinalIgnoreCase) Then
                    Dim tmp = Path.Combine(Path.GetTempPath(), Path.GetFileName(New Uri(file).LocalPath))
                    Using wc As New WebClient
                        wc.DownloadFile(file, tmp)
                    End Using
                    file = tmp
                End If
                If Not IO.File.Exists(file) Then Return Fail("A frissítő fájl nem található: " & file)
                Using src As New DBClient(DBTypes.SqlServerCe, "System.Data.SqlServerCe.3.5", $"Data Source={file}")
                    If Not src.Open() Then Return Fail(src.LastError)
                    Dim ver = src.RunParametricScalar("SELECT ConfigString FROM Config WHERE ConfigPar=@Name", "@Name", configPar)
                    If ver Is Nothing OrElse IsDBNull(ver) Then Return Fail("A frissítő fájl nem tartalmaz verziót.")
                    Dim target = _db.DBClient
                    target.BeginTransaction()
                    Dim n = 0
                    For Each t In tables
                        n += 1
                        Progress($"{t} frissítése ...", n, tables.Length + 1)
                        Dim cols = target.RunSqlToList("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME=@T", "@T", t)
                        ' A table the front-end's upgrades never made (CO has no PUPHAX tables) is left out.
                        If cols.Count = 0 Then Continue For
                        Dim rows = src.RunSqlToTable("SELECT * FROM " & t)
                        If Not target.RunSqlCmd("DELETE FROM " & t) Then
                            target.RollbackTransaction()
                            Return Fail(target.LastError)
                        End If
                        If rows Is Nothing Then Continue For
                        Dim use = rows.Columns.Cast(Of DataColumn).Where(Function(c) cols.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase)).ToList()
                        Dim sql = $"INSERT INTO {t} ({String.Join(",", use.Select(Function(c) c.ColumnName))}) VALUES ({String.Join(",", use.Select(Function(c, i) "@p" & i))})"
                        For Each r As DataRow In rows.Rows
                            Dim pars As New List(Of Object)
                            For i = 0 To use.Count - 1
                                pars.Add("@p" & i)
                                pars.Add(r(use(i)))
                            Next
                            If Not target.RunParametricSql(sql, pars.ToArray()) Then
                                target.RollbackTransaction()
                                Return Fail(target.LastError)
                            End If
                        Next
                    Next
                    _db.SetConfig(configPar, CStr(ver))
                    If Not target.CommitTransaction() Then Return Fail(target.LastError)
                    Return CStr(ver)
                End Using
            Catch ex As Exception
                Return Fail(ex.Message)
            Finally
                Close()
            End Try
        End Function

    End Class

End Namespace
