Imports telroZo.DBConn
Imports telroZo.Nucleus.Common.Database

Namespace telroZo.Nucleus.Common.DBConnection

    ''' <summary>
    ''' The practice database as the program sees it (NucleusApp.DBConn): runs the SQL it is
    ''' handed unchanged through its DBClient and reads and writes the Data, ArchiveData, Config
    ''' and Series tables. Failures are kept in LastError and give the documented failure value.
    ''' </summary>
    Public Class NucleusDBConn
        Implements IDisposable

        ''' <summary>The client that runs the SQL; DataModel calls take it.</summary>
        Public ReadOnly Property DBClient As DBClient

        ''' <summary>A connection over client (not opened here).</summary>
        Public Sub New(client As DBClient)
            DBClient = client
        End Sub

        ''' <summary>The message of the last failed call, "" after a successful one.</summary>
        Public ReadOnly Property LastError As String
            Get
                Return DBClient.LastError
            End Get
        End Property

        ''' <summary>The kind of server behind the connection.</summary>
        Public Function GetConnectionType() As DBTypes
            Return DBClient.ConnectionType
        End Function

        ''' <summary>True for a single-user database file (SQL Server Compact), False for a server.</summary>
        Public ReadOnly Property SingleUser As Boolean
            Get
                Return DBClient.ConnectionType = DBTypes.SqlServerCe
            End Get
        End Property

        Private _indexFG As Boolean?

        ''' <summary>
        ''' True when the SQL Server database has the [Adat] and [Index] filegroups, so new tables
        ''' go to [Adat] and their indexes to [Index].
        ''' </summary>
        Public ReadOnly Property IndexDBFileExists As Boolean
            Get
                If Not _indexFG.HasValue Then
                    Dim n As Object = Nothing
                    If DBClient.ConnectionType = DBTypes.SqlServer Then
                        n = DBClient.RunScalarQry("SELECT COUNT(*) FROM sys.filegroups WHERE name='Index'")
                    End If
                    _indexFG = n IsNot Nothing AndAlso Not IsDBNull(n) AndAlso CInt(n) > 0
                End If
                Return _indexFG.Value
            End Get
        End Property

        ''' <summary>True when the table OENOEXT (extended OENO codes) exists.</summary>
        Public ReadOnly Property OENOEXTExists As Boolean
            Get
                Return IsTableExists("OENOEXT")
            End Get
        End Property

#Region "Connection"

        ''' <summary>Opens the connection (again); owner is the window that an error would belong to.</summary>
        Public Function Connect(keepOpen As Boolean, owner As Object) As Boolean
            Return DBClient.Open()
        End Function

        ''' <summary>Closes the connection (e.g. before the database file is copied).</summary>
        Public Sub Disconnect()
            DBClient.Close()
        End Sub

        ''' <summary>True when the database answers.</summary>
        Public Function TestConnection() As Boolean
            Return DBClient.TestConnection()
        End Function

        ''' <summary>True when a table (or view) of that name exists.</summary>
        Public Function IsTableExists(tableName As String) As Boolean
            Dim n = DBClient.RunParametricScalar("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME=@Name", "@Name", tableName)
            Return n IsNot Nothing AndAlso Not IsDBNull(n) AndAlso CInt(n) > 0
        End Function

        ''' <summary>Begins a transaction that the later calls join.</summary>
        Public Function BeginTransaction() As Boolean
            Return DBClient.BeginTransaction()
        End Function

        ''' <summary>Commits the open transaction.</summary>
        Public Function CommitTransaction() As Boolean
            Return DBClient.CommitTransaction()
        End Function

        ''' <summary>Rolls back the open transaction.</summary>
        Public Function RollbackTransaction() As Boolean
            Return DBClient.RollbackTransaction()
        End Function

#End Region

#Region "SQL as given"

        ''' <summary>The first column of the first row; Nothing when there is no row, DBNull for NULL.</summary>
        Public Function RunScalarQry(sql As String) As Object
            Return DBClient.RunScalarQry(sql)
        End Function

        ''' <summary>The first column of the first row as text; "" when there is none.</summary>
        Public Function RunSqlQuery(sql As String) As String
            Dim v = DBClient.RunScalarQry(sql)
            Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
        End Function

        ''' <summary>Runs a statement; True when done.</summary>
        Public Function RunSqlCmd(sql As String) As Boolean
            Return DBClient.RunSqlCmd(sql)
        End Function

        ''' <summary>Runs a statement; for an INSERT the identity it made, otherwise 0; -1 on error.</summary>
        Public Function RunSqlCmdID(sql As String) As Long
            Return DBClient.RunSqlCmdID(sql)
        End Function

        ''' <summary>Runs a statement with parameters given as "@Name", value pairs; True when done.</summary>
        Public Function RunParametricSql(sql As String, ParamArray namesAndValues() As Object) As Boolean
            Return DBClient.RunParametricSql(sql, namesAndValues)
        End Function

        ''' <summary>The result as a table; Nothing for an empty result and on error.</summary>
        Public Function RunSqlToTable(sql As String) As DataTable
            Return DBClient.RunSqlToTable(sql)
        End Function

        ''' <summary>The first column of each row as text; never Nothing.</summary>
        Public Function RunSqlToList(sql As String) As List(Of String)
            Return DBClient.RunSqlToList(sql)
        End Function

        ''' <summary>The first row; Nothing when there is none; its items may be DBNull.</summary>
        Public Function RunSqlToRow(sql As String) As Object()
            Return DBClient.RunSqlToRow(sql)
        End Function

#End Region

#Region "Data records"

        Private Shared Function AsText(v As Object) As String
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, Convert.ToString(v))
        End Function

        ''' <summary>Data.XML of the first row matching the WHERE condition (a bare number: the row with that ID), Nothing when none.</summary>
        Public Function GetDataXML(where As String) As String
            Dim id As Long
            If Long.TryParse(where, id) Then Return GetDataXML(id)
            Return AsText(DBClient.RunScalarQry("SELECT XML FROM Data WHERE " & where))
        End Function

        ''' <summary>Data.XML of the row with that ID, Nothing when none.</summary>
        Public Function GetDataXML(id As Long) As String
            Return AsText(DBClient.RunParametricScalar("SELECT XML FROM Data WHERE ID=@ID", "@ID", id))
        End Function

        ''' <summary>Data.XML of the record of that type under root, Nothing when none.</summary>
        Public Function GetDataXML(root As Long, recordType As String) As String
            Return AsText(DBClient.RunParametricScalar("SELECT XML FROM Data WHERE Root=@Root AND RecordType=@RecordType ORDER BY ID DESC", "@Root", root, "@RecordType", recordType))
        End Function

        ''' <summary>Data.RecordKey of the row with that ID, "" when none.</summary>
        Public Function GetRecordKey(id As Long) As String
            Return If(AsText(DBClient.RunParametricScalar("SELECT RecordKey FROM Data WHERE ID=@ID", "@ID", id)), "")
        End Function

        ''' <summary>Data.RecordKey of the record of that type under root, Nothing when none.</summary>
        Public Function GetRecordKey(root As Long, recordType As String) As String
            Return AsText(DBClient.RunParametricScalar("SELECT RecordKey FROM Data WHERE Root=@Root AND RecordType=@RecordType ORDER BY ID DESC", "@Root", root, "@RecordType", recordType))
        End Function

        ''' <summary>Data.ID of the first row matching the WHERE condition, 0 when none.</summary>
        Public Function GetRecordID(where As String) As Long
            Dim v = DBClient.RunScalarQry("SELECT ID FROM Data WHERE " & where)
            Return If(v Is Nothing OrElse IsDBNull(v), 0L, Convert.ToInt64(v))
        End Function

        Private Function AddRecord(table As String, recordType As String, version As Integer, recordKey As String, root As Long, parent As Long, xml As String) As Long
            Dim now = Date.Now
            Return DBClient.RunSqlCmdID("INSERT INTO " & table & " (RecordType, Version, RecordKey, Root, Parent, XML, Created, LastUpdated) VALUES (@RecordType, @Version, @RecordKey, @Root, @Parent, @XML, @Created, @LastUpdated)",
                "@RecordType", recordType, "@Version", version, "@RecordKey", If(recordKey, ""), "@Root", root, "@Parent", parent, "@XML", If(xml, ""), "@Created", now, "@LastUpdated", now)
        End Function

        ''' <summary>Inserts a Data row and returns its ID (&gt; 0; -1 on error).</summary>
        Public Function RunSqlAddRecord(recordType As String, version As Integer, recordKey As String, root As Long, parent As Long, xml As String) As Long
            Return AddRecord("Data", recordType, version, recordKey, root, parent, xml)
        End Function

        ''' <summary>Inserts an ArchiveData row (a copy of a Data record) and returns its ID.</summary>
        Public Function RunSqlAddArchiveRecord(recordType As String, version As Integer, recordKey As String, root As Long, parent As Long, xml As String) As Long
            Return AddRecord("ArchiveData", recordType, version, recordKey, root, parent, xml)
        End Function

        ''' <summary>Overwrites the Data row with that ID; the number of rows saved (&gt; 0 = saved).</summary>
        Public Function RunSqlUpdtRecord(id As Long, recordType As String, version As Integer, recordKey As String, root As Long, parent As Long, xml As String) As Integer
            Return DBClient.RunParametricCount("UPDATE Data SET RecordType=@RecordType, Version=@Version, RecordKey=@RecordKey, Root=@Root, Parent=@Parent, XML=@XML, LastUpdated=@LastUpdated WHERE ID=@ID",
                "@RecordType", recordType, "@Version", version, "@RecordKey", If(recordKey, ""), "@Root", root, "@Parent", parent, "@XML", If(xml, ""), "@LastUpdated", Date.Now, "@ID", id)
        End Function

        ''' <summary>
        ''' The XML of the provider record ("Szolgltato") of the practice; with praxis 0 the
        ''' first one. "" when there is none.
        ''' </summary>
        Public Function GetSzolgXml(praxis As Integer) As String
            Dim v As Object
            If praxis > 0 Then
                v = DBClient.RunParametricScalar("SELECT XML FROM Data WHERE RecordType='Szolgltato' AND Version=@Praxis", "@Praxis", praxis)
            Else
                v = DBClient.RunScalarQry("SELECT XML FROM Data WHERE RecordType='Szolgltato' ORDER BY Version")
            End If
            Return If(AsText(v), "")
        End Function

#End Region

#Region "Config and series"

        ''' <summary>
        ''' Config.ConfigString of the parameter, "" when it is missing. With praxis &gt; 0 the row of
        ''' that practice (Version = praxis) is taken when there is one.
        ''' </summary>
        Public Function GetConfig(name As String, Optional praxis As Integer = 0) As String
            Dim v As Object = Nothing
            If praxis > 0 Then v = DBClient.RunParametricScalar("SELECT ConfigString FROM Config WHERE ConfigPar=@Name AND Version=@Praxis", "@Name", name, "@Praxis", praxis)
            If v Is Nothing Then v = DBClient.RunParametricScalar("SELECT ConfigString FROM Config WHERE ConfigPar=@Name ORDER BY Version", "@Name", name)
            Return If(AsText(v), "")
        End Function

        ''' <summary>True when the parameter's value is "true".</summary>
        Public Function GetConfigTrue(name As String) As Boolean
            Return GetConfig(name).Trim().Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>Sets the parameter's value, adding the row when it is missing.</summary>
        Public Function SetConfig(name As String, value As String) As Boolean
            Dim n = DBClient.RunParametricCount("UPDATE Config SET ConfigString=@Value WHERE ConfigPar=@Name", "@Value", If(value, ""), "@Name", name)
            If n = 0 Then Return DBClient.RunParametricSql("INSERT INTO Config (ConfigPar, ConfigString) VALUES (@Name, @Value)", "@Name", name, "@Value", If(value, ""))
            Return n > 0
        End Function

        ''' <summary>
        ''' Steps the counter of the series (Series.Counter, a new series starts at 1) and returns
        ''' the new value; 0 on error.
        ''' </summary>
        Public Function GetNewSerieNum(serieName As String) As Integer
            SyncLock DBClient
                Dim n = DBClient.RunParametricCount("UPDATE Series SET Counter=Counter+1 WHERE SerieName=@Name", "@Name", serieName)
                If n = 0 Then DBClient.RunParametricSql("INSERT INTO Series (SerieName, Counter) VALUES (@Name, 1)", "@Name", serieName)
                Dim v = DBClient.RunParametricScalar("SELECT Counter FROM Series WHERE SerieName=@Name", "@Name", serieName)
                Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
            End SyncLock
        End Function

#End Region

        ''' <summary>Closes the connection.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            DBClient.Dispose()
        End Sub

    End Class

End Namespace
