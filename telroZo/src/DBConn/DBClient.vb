Imports System.Data.Common
Imports telroZo.Nucleus.Common

Namespace telroZo.DBConn

    ''' <summary>
    ''' Runs SQL against one database through the ADO.NET provider named by its invariant name
    ''' (DbProviderFactories). It holds one open connection; a transaction begun on it is joined
    ''' by every later call until it is committed or rolled back. Calls are serialised, so timers
    ''' and workers may share one client.
    ''' </summary>
    Public Class DBClient
        Implements IDisposable

        Private ReadOnly _lock As New Object
        Private _conn As DbConnection
        Private _trans As DbTransaction
        Private _transDepth As Integer

        ''' <summary>The provider factory that makes connections and commands.</summary>
        Public ReadOnly Property Factory As DbProviderFactory
        ''' <summary>The connection string handed to the provider.</summary>
        Public ReadOnly Property ConnectionString As String
        ''' <summary>The kind of server behind the connection.</summary>
        Public ReadOnly Property ConnectionType As DBTypes
        ''' <summary>The message of the last failed call ("" when the last call succeeded).</summary>
        Public Property LastError As String = ""
        ''' <summary>Seconds a command may run.</summary>
        Public Property CommandTimeout As Integer = 120

        ''' <summary>
        ''' A client for the provider registered under providerName (e.g. "System.Data.SqlClient").
        ''' Throws when no such provider is registered.
        ''' </summary>
        Public Sub New(type As DBTypes, providerName As String, connString As String)
            ConnectionType = type
            ConnectionString = connString
            Dim registered = ConfiguredProvider(providerName)
            Factory = If(registered Is Nothing, DbProviderFactories.GetFactory(providerName), DbProviderFactories.GetFactory(registered))
        End Sub

        ''' <summary>
        ''' The program's own registration of the provider (the system.data section of its
        ''' configuration file), or Nothing. It comes first, as on .NET Framework; Mono would
        ''' otherwise hand out its built-in providers (SqlClient) whatever the file registers.
        ''' </summary>
        Private Shared Function ConfiguredProvider(invariant As String) As DataRow
            Dim section = TryCast(Configuration.ConfigurationManager.GetSection("system.data"), DataSet)
            If section Is Nothing OrElse section.Tables.Count = 0 Then Return Nothing
            Return section.Tables(0).Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) String.Equals(CStr(r("InvariantName")), invariant, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>True while the connection is open.</summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _conn IsNot Nothing AndAlso _conn.State = ConnectionState.Open
            End Get
        End Property

        ''' <summary>True while a transaction is open.</summary>
        Public ReadOnly Property InTransaction As Boolean
            Get
                Return _trans IsNot Nothing
            End Get
        End Property

        ''' <summary>Opens the connection (if it is not open yet). False on failure, see LastError.</summary>
        Public Function Open() As Boolean
            SyncLock _lock
                Try
                    GetConnection()
                    LastError = ""
                    Return True
                Catch ex As Exception
                    LastError = ex.Message
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>Closes the connection; an open transaction is rolled back.</summary>
        Public Sub Close()
            SyncLock _lock
                If _trans IsNot Nothing Then
                    Try : _trans.Rollback() : Catch : End Try
                    _trans = Nothing
                    _transDepth = 0
                End If
                If _conn IsNot Nothing Then
                    Try : _conn.Close() : Catch : End Try
                    _conn.Dispose()
                    _conn = Nothing
                End If
            End SyncLock
        End Sub

        ''' <summary>True when the database answers a trivial query.</summary>
        Public Function TestConnection() As Boolean
            Return RunScalarQry("SELECT 1") IsNot Nothing
        End Function

        Private Function GetConnection() As DbConnection
            If _conn IsNot Nothing AndAlso _conn.State <> ConnectionState.Open Then
                _conn.Dispose()
                _conn = Nothing
                _trans = Nothing
                _transDepth = 0
            End If
            If _conn Is Nothing Then
                Dim c = Factory.CreateConnection()
                c.ConnectionString = ConnectionString
                c.Open()
                _conn = c
            End If
            Return _conn
        End Function

        ''' <summary>
        ''' A command on the open connection, in the open transaction, with the given parameters
        ''' ("@Name", value pairs; Nothing is sent as NULL).
        ''' </summary>
        Private Function MakeCommand(sql As String, namesAndValues() As Object) As DbCommand
            Dim cmd = GetConnection().CreateCommand()
            cmd.CommandText = sql
            cmd.CommandTimeout = CommandTimeout
            cmd.Transaction = _trans
            If namesAndValues IsNot Nothing Then
                For i As Integer = 0 To namesAndValues.Length - 2 Step 2
                    Dim p = cmd.CreateParameter()
                    p.ParameterName = CStr(namesAndValues(i))
                    p.Value = If(namesAndValues(i + 1), DBNull.Value)
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        ''' <summary>
        ''' Runs sql and hands its command to work; errors are kept in LastError and give failValue.
        ''' </summary>
        Private Function Run(Of T)(sql As String, namesAndValues() As Object, failValue As T, work As Func(Of DbCommand, T)) As T
            SyncLock _lock
                Try
                    Using cmd = MakeCommand(sql, namesAndValues)
                        Dim result = work(cmd)
                        LastError = ""
                        Return result
                    End Using
                Catch ex As Exception
                    LastError = ex.Message
                    Trace.WriteLine("SQL error: " & ex.Message & " in: " & sql)
                    Return failValue
                End Try
            End SyncLock
        End Function

        ''' <summary>The first column of the first row; Nothing when there is no row (or on error), DBNull for NULL.</summary>
        Public Function RunScalarQry(sql As String) As Object
            Return RunParametricScalar(sql)
        End Function

        ''' <summary>RunScalarQry with parameters ("@Name", value pairs).</summary>
        Public Function RunParametricScalar(sql As String, ParamArray namesAndValues() As Object) As Object
            Return Run(Of Object)(sql, namesAndValues, Nothing,
                Function(cmd)
                    Using r = cmd.ExecuteReader()
                        If r.Read() Then Return r.GetValue(0)
                        Return Nothing
                    End Using
                End Function)
        End Function

        ''' <summary>Runs a statement; True when it ran.</summary>
        Public Function RunSqlCmd(sql As String) As Boolean
            Return RunParametricSql(sql)
        End Function

        ''' <summary>Runs a statement with parameters ("@Name", value pairs); True when it ran.</summary>
        Public Function RunParametricSql(sql As String, ParamArray namesAndValues() As Object) As Boolean
            Return Run(sql, namesAndValues, False, Function(cmd)
                                                       cmd.ExecuteNonQuery()
                                                       Return True
                                                   End Function)
        End Function

        ''' <summary>Runs a statement with parameters; the number of rows it touched, -1 on error.</summary>
        Public Function RunParametricCount(sql As String, ParamArray namesAndValues() As Object) As Integer
            Return Run(sql, namesAndValues, -1, Function(cmd) cmd.ExecuteNonQuery())
        End Function

        ''' <summary>
        ''' Runs a statement; for an INSERT the identity it made, otherwise 0. -1 on error.
        ''' </summary>
        Public Function RunSqlCmdID(sql As String, ParamArray namesAndValues() As Object) As Long
            Return Run(sql, namesAndValues, -1L,
                Function(cmd)
                    cmd.ExecuteNonQuery()
                    If Not sql.TrimStart().StartsWith("INSERT", StringComparison.OrdinalIgnoreCase) Then Return 0L
                    cmd.Parameters.Clear()
                    cmd.CommandText = "SELECT @@IDENTITY"
                    Dim id = cmd.ExecuteScalar()
                    Return If(id Is Nothing OrElse IsDBNull(id), 0L, Convert.ToInt64(id))
                End Function)
        End Function

        ''' <summary>The result as a table; Nothing for an empty result and on error.</summary>
        Public Function RunSqlToTable(sql As String, ParamArray namesAndValues() As Object) As DataTable
            Return Run(Of DataTable)(sql, namesAndValues, Nothing,
                Function(cmd)
                    ' Built by hand, without the key and NOT NULL constraints that DataTable.Load
                    ' would take over from the source columns; a repeated name gets 1, 2, … added.
                    ' A column's type is that of its values (Object when they differ).
                    Dim dt As New DataTable
                    Using r = cmd.ExecuteReader()
                        Dim rows As New List(Of Object())
                        While r.Read()
                            Dim vals(r.FieldCount - 1) As Object
                            r.GetValues(vals)
                            rows.Add(vals)
                        End While
                        For i As Integer = 0 To r.FieldCount - 1
                            Dim name = r.GetName(i), n = 0, col = i
                            While dt.Columns.Contains(If(n = 0, name, name & n))
                                n += 1
                            End While
                            Dim types = rows.Select(Function(v) v(col)).Where(Function(v) v IsNot Nothing AndAlso Not IsDBNull(v)).Select(Function(v) v.GetType()).Distinct().ToList()
                            dt.Columns.Add(If(n = 0, name, name & n), If(types.Count = 1, types(0), If(types.Count = 0, FieldType(r, i), GetType(Object))))
                        Next
                        For Each vals In rows
                            dt.Rows.Add(vals)
                        Next
                    End Using
                    If dt.Rows.Count = 0 Then
                        dt.Dispose()
                        Return Nothing
                    End If
                    Return dt
                End Function)
        End Function

        Private Shared Function FieldType(r As DbDataReader, i As Integer) As Type
            Try
                Return r.GetFieldType(i)
            Catch ex As Exception
                Return GetType(Object)
            End Try
        End Function

        ''' <summary>The first column of every row as text (NULL as ""); an empty list when none or on error.</summary>
        Public Function RunSqlToList(sql As String, ParamArray namesAndValues() As Object) As List(Of String)
            Dim list As New List(Of String)
            Run(sql, namesAndValues, False,
                Function(cmd)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            list.Add(If(r.IsDBNull(0), "", Convert.ToString(r.GetValue(0))))
                        End While
                    End Using
                    Return True
                End Function)
            Return list
        End Function

        ''' <summary>The values of the first row (NULL as DBNull); Nothing when there is no row or on error.</summary>
        Public Function RunSqlToRow(sql As String, ParamArray namesAndValues() As Object) As Object()
            Return Run(Of Object())(sql, namesAndValues, Nothing,
                Function(cmd)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Return Nothing
                        Dim vals(r.FieldCount - 1) As Object
                        r.GetValues(vals)
                        Return vals
                    End Using
                End Function)
        End Function

        ''' <summary>
        ''' Begins a transaction that every later call joins. Nested calls are counted: only the
        ''' outermost commit commits; a rollback undoes all.
        ''' </summary>
        Public Function BeginTransaction() As Boolean
            SyncLock _lock
                Try
                    If _trans Is Nothing Then _trans = GetConnection().BeginTransaction()
                    _transDepth += 1
                    Return True
                Catch ex As Exception
                    LastError = ex.Message
                    Return False
                End Try
            End SyncLock
        End Function

        ''' <summary>Commits the open transaction (at the outermost level).</summary>
        Public Function CommitTransaction() As Boolean
            SyncLock _lock
                If _trans Is Nothing Then Return False
                _transDepth -= 1
                If _transDepth > 0 Then Return True
                Return EndTransaction(AddressOf _trans.Commit)
            End SyncLock
        End Function

        ''' <summary>Rolls back the open transaction.</summary>
        Public Function RollbackTransaction() As Boolean
            SyncLock _lock
                If _trans Is Nothing Then Return False
                Return EndTransaction(AddressOf _trans.Rollback)
            End SyncLock
        End Function

        ''' <summary>Ends the open transaction by commit or rollback; it is gone afterwards either way.</summary>
        Private Function EndTransaction(finish As Action) As Boolean
            Try
                finish()
                Return True
            Catch ex As Exception
                LastError = ex.Message
                Return False
            Finally
                _trans.Dispose()
                _trans = Nothing
                _transDepth = 0
            End Try
        End Function

        ''' <summary>Closes the connection.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

End Namespace
