' Stand-in for SQL Server / SQL Server Compact: an ADO.NET provider over SQLite that takes the programs' T-SQL.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerCe

    ''' <summary>
    ''' The provider factory, registered in the programs' configuration under the invariant names
    ''' System.Data.SqlClient and System.Data.SqlServerCe.3.5/4.0.
    ''' </summary>
    Public NotInheritable Class SqlServerCeFactory
        Inherits DbProviderFactory

        ''' <summary>The instance that DbProviderFactories hands out.</summary>
        Public Shared ReadOnly Instance As New SqlServerCeFactory

        Public Overrides Function CreateConnection() As DbConnection
            Return New CeConnection
        End Function

        Public Overrides Function CreateCommand() As DbCommand
            Return New CeCommand
        End Function

        ''' <summary>
        ''' Parameters are SqliteParameter objects here, and CreateDbParameter makes the same kind,
        ''' not SqlParameter or SqlCeParameter, so code that casts a parameter to those classes
        ''' fails.
        ''' </summary>
        Public Overrides Function CreateParameter() As DbParameter
            Return New SqliteParameter
        End Function

    End Class

    ''' <summary>
    ''' A connection to a database file. "Data Source=file" opens that file (SQL Server Compact);
    ''' "Data Source=server;Initial Catalog=database" opens the file database in the folder server,
    ''' AttachDBFilename=file the given file. A missing file is made. Another database of the same
    ''' server (X.dbo.T) is the file X in the same folder (<see cref="Attach"/>).
    ''' </summary>
    Public Class CeConnection
        Inherits DbConnection

        Friend ReadOnly Inner As New SqliteConnection
        Private _connString As String = ""
        Private _dateCols As Dictionary(Of String, HashSet(Of String))

        Shared Sub New()
            TSqlFunctions.Register()
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return _connString
            End Get
            Set(value As String)
                ' The value is stored as given and is read only when FileName is asked for;
                ' SqlConnection parses the string when it is set and throws ArgumentException for
                ' an unknown keyword.
                _connString = value
            End Set
        End Property

        ''' <summary>The database file that the connection string names.</summary>
        Public ReadOnly Property FileName As String
            Get
                Dim b As New DbConnectionStringBuilder With {.ConnectionString = _connString}
                Dim pick = Function(keys() As String) As String
                               For Each k In keys
                                   If b.ContainsKey(k) AndAlso CStr(b(k)) <> "" Then Return CStr(b(k))
                               Next
                               Return ""
                           End Function
                Dim f = pick({"AttachDBFilename"})
                If f = "" Then
                    Dim catalog = pick({"Initial Catalog", "Database"})
                    f = pick({"Data Source", "Server"})
                    If catalog <> "" Then f = Path.Combine(f.Replace("\", "/"), catalog)
                End If
                Return f.Replace("\", "/")
            End Get
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Path.GetFileNameWithoutExtension(FileName)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return FileName
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' Gives the SQLite library's version, not a SQL Server version string.
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            ' Throws NotSupportedException, whereas SqlConnection.ChangeDatabase switches the open
            ' connection to another database.
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Open()
            Dim f = FileName
            Dim dir = Path.GetDirectoryName(Path.GetFullPath(f))
            If dir <> "" AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
            Inner.ConnectionString = "Data Source=" & f & ";Version=3;Default Timeout=30"
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level is ignored and SQLite's own transaction is returned;
            ' SqlConnection begins the transaction at the level asked for.
            Return Inner.BeginTransaction()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New CeCommand With {.Connection = Me}
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Attaches the database <paramref name="name"/> of the same server, the file of that name in this database's
        ''' folder, under its name (SQLite's ATTACH), unless it is attached already or there is no such file.
        ''' </summary>
        Friend Sub Attach(name As String)
            Dim f = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(FileName)), name)
            Using cmd = Inner.CreateCommand()
                cmd.CommandText = "SELECT COUNT(*) FROM pragma_database_list WHERE name=@n COLLATE NOCASE"
                cmd.Parameters.AddWithValue("@n", name)
                If CLng(cmd.ExecuteScalar()) > 0 OrElse Not File.Exists(f) Then Return
                cmd.CommandText = $"ATTACH DATABASE @f AS ""{name}"""
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@f", f)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>The datetime columns of each table (and view), for comparing date literals with them.</summary>
        Friend Function DateColumns() As Dictionary(Of String, HashSet(Of String))
            If _dateCols Is Nothing Then
                Dim d As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
                Using cmd = Inner.CreateCommand()
                    cmd.CommandText = "SELECT m.name, p.name, p.type FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type IN ('table','view')"
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            If Not d.ContainsKey(r.GetString(0)) Then d(r.GetString(0)) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            If TSql.IsDateType(If(r.IsDBNull(2), "", r.GetString(2))) Then d(r.GetString(0)).Add(r.GetString(1))
                        End While
                    End Using
                End Using
                _dateCols = d
            End If
            Return _dateCols
        End Function

        ''' <summary>After DDL: the datetime columns of table get triggers that store every value as yyyy-MM-dd HH:mm:ss.</summary>
        Friend Sub TableChanged(table As String, tran As SqliteTransaction)
            _dateCols = Nothing
            If table = "" Then Return
            Dim cols As New List(Of String)
            Using cmd = Inner.CreateCommand()
                cmd.Transaction = tran
                cmd.CommandText = "SELECT name, type FROM pragma_table_info(@t)"
                cmd.Parameters.AddWithValue("@t", table)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        If TSql.IsDateType(r.GetString(1)) Then cols.Add("""" & r.GetString(0) & """")
                    End While
                End Using
                Dim setList = String.Join(",", cols.Select(Function(c) $"{c}=NORMDATE({c})"))
                Dim t = """" & table & """"
                cmd.Parameters.Clear()
                cmd.CommandText = $"DROP TRIGGER IF EXISTS ""__dt_{table}_i""; DROP TRIGGER IF EXISTS ""__dt_{table}_u"";"
                If cols.Count > 0 Then
                    cmd.CommandText &= $"CREATE TRIGGER ""__dt_{table}_i"" AFTER INSERT ON {t} BEGIN UPDATE {t} SET {setList} WHERE rowid=NEW.rowid; END;" &
                        $"CREATE TRIGGER ""__dt_{table}_u"" AFTER UPDATE OF {String.Join(",", cols)} ON {t} BEGIN UPDATE {t} SET {setList} WHERE rowid=NEW.rowid; END;"
                End If
                cmd.ExecuteNonQuery()
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' A command: its T-SQL is turned into SQLite's dialect when it runs; EXEC runs a procedure
    ''' that CREATE PROCEDURE stored (its statements in order, the arguments bound to its parameters).
    ''' </summary>
    Public Class CeCommand
        Inherits DbCommand

        Private ReadOnly _inner As New SqliteCommand
        Private _conn As CeConnection

        Public Overrides Property CommandText As String = ""
        Public Overrides Property CommandTimeout As Integer = 30
        ''' <summary>
        ''' CommandType is stored but never read, so a StoredProcedure command whose text is only
        ''' the procedure's name runs as SQL text, where SqlCommand would call the procedure; here
        ''' only text that starts with EXEC runs one.
        ''' </summary>
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _conn
            End Get
            Set(value As DbConnection)
                _conn = DirectCast(value, CeConnection)
                _inner.Connection = If(_conn Is Nothing, Nothing, _conn.Inner)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return _inner.Parameters
            End Get
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _inner.Transaction
            End Get
            Set(value As DbTransaction)
                _inner.Transaction = DirectCast(value, SqliteTransaction)
            End Set
        End Property

        Public Overrides Sub Cancel()
            _inner.Cancel()
        End Sub

        ''' <summary>
        ''' Empty body: nothing is prepared, unlike SqlCommand.Prepare, which makes a prepared
        ''' statement on the server.
        ''' </summary>
        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqliteParameter
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Return Execute(Function(c) c.ExecuteNonQuery())
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Return Execute(Function(c)
                               Using r As New CeDataReader(c.ExecuteReader())
                                   Return If(r.Read(), r.GetValue(0), Nothing)
                               End Using
                           End Function)
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return Execute(Function(c) CType(New CeDataReader(c.ExecuteReader(behavior)), DbDataReader))
        End Function

        Private Shared ReadOnly ReExec As New Regex("^\s*EXEC(UTE)?\s+(dbo\.)?\[?(\w+)\]?\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly ReDdlTable As New Regex("^\s*(CREATE\s+TABLE|ALTER\s+TABLE)\s+(dbo\.)?\[?(\w+)\]?", RegexOptions.IgnoreCase)

        ''' <summary>Runs the command text (or the procedure it calls); the last statement runs with run.</summary>
        Private Function Execute(Of T)(run As Func(Of SqliteCommand, T)) As T
            _inner.CommandTimeout = CommandTimeout
            Dim m = ReExec.Match(CommandText)
            If m.Success Then Return RunProcedure(m.Groups(3).Value, m.Groups(4).Value, run)
            If TSql.StoreProcedure(CommandText, _conn.Inner, _inner.Transaction) Then
                _inner.CommandText = "SELECT 0 WHERE 0"
                Return run(_inner)
            End If
            _inner.CommandText = TSql.Translate(CommandText, _conn)
            Dim result = run(_inner)
            Dim ddl = ReDdlTable.Match(CommandText)
            If ddl.Success Then
                _conn.TableChanged(ddl.Groups(3).Value, _inner.Transaction)
            ElseIf Regex.IsMatch(CommandText, "^\s*(DROP|CREATE)\s", RegexOptions.IgnoreCase) Then
                _conn.TableChanged("", Nothing)
            End If
            Return result
        End Function

        Private Function RunProcedure(Of T)(name As String, argText As String, run As Func(Of SqliteCommand, T)) As T
            Dim proc = TSql.LoadProcedure(name, _conn.Inner, _inner.Transaction)
            ' A missing procedure throws SqliteException, not SqlException, so a handler that
            ' catches only SqlException does not see it.
            If proc Is Nothing Then Throw New SqliteException($"Could not find stored procedure '{name}'.")
            Dim args = TSql.SplitArguments(argText)
            Dim saved = _inner.Parameters.Cast(Of SqliteParameter).ToList()
            _inner.Parameters.Clear()
            For i As Integer = 0 To proc.Item1.Count - 1
                _inner.Parameters.AddWithValue(proc.Item1(i), If(i < args.Count, args(i), DBNull.Value))
            Next
            Try
                Dim stmts = proc.Item2
                For i As Integer = 0 To stmts.Count - 2
                    _inner.CommandText = TSql.Translate(stmts(i), _conn)
                    _inner.ExecuteNonQuery()
                Next
                _inner.CommandText = If(stmts.Count = 0, "SELECT 0 WHERE 0", TSql.Translate(stmts(stmts.Count - 1), _conn))
                Return run(_inner)
            Finally
                _inner.Parameters.Clear()
                For Each p In saved
                    _inner.Parameters.Add(p)
                Next
            End Try
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
