Imports telroZo.DBConn
Imports telroZo.Nucleus.Common
Imports telroZo.Nucleus.Common.Database
Imports telroZo.Nucleus.Common.DBConnection

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>The practice database; Nothing until DBConnect succeeds.</summary>
        Public Property DBConn As NucleusDBConn

        ''' <summary>The database version (Config "DBVersion") as CheckDBVer read or reached it.</summary>
        Public Property DBVersion As String

        ''' <summary>True once the start-up connection succeeded.</summary>
        Public Property ConnectionOK As Boolean

        ''' <summary>Why the last DBConnect or LocalDBInit failed ("" after success).</summary>
        Public Property DBConnectError As String = ""

        ''' <summary>
        ''' Connects to the SQL Server database (DBInst "server|database") as user. True when the
        ''' database answers; it then becomes DBConn.
        ''' </summary>
        Public Function DBConnect(server As String, database As String, user As String, pwd As String) As Boolean
            Return OpenDB(DBTypes.SqlServer, "System.Data.SqlClient",
                          $"Data Source={server};Initial Catalog={database};User ID={user};Password={pwd}")
        End Function

        ''' <summary>
        ''' Connects to the SQL Server Compact database file (DBFile) with the provider of the given
        ''' version (DBCEVer "3.5" or "4.0"). True when the database answers; it then becomes DBConn.
        ''' </summary>
        Public Function DBConnect(ceVersion As String, file As String, pwd As String) As Boolean
            Return OpenDB(DBTypes.SqlServerCe, "System.Data.SqlServerCe." & ceVersion,
                          $"Data Source={file};Password={pwd}")
        End Function

        ''' <summary>
        ''' Attaches the database file to the LocalDB instance (server "(localdb)\instance") under
        ''' the name database, giving a new database the base schema. True when it answers.
        ''' </summary>
        Public Function LocalDBInit(server As String, database As String, file As String) As Boolean
            Return OpenDB(DBTypes.SqlServer, "System.Data.SqlClient",
                          $"Data Source={server};Initial Catalog={database};AttachDBFilename={file};Integrated Security=True")
        End Function

        ''' <summary>
        ''' Opens a connection; a database without base tables (a new one) gets the base schema.
        ''' On success the new connection replaces DBConn.
        ''' </summary>
        Private Function OpenDB(type As DBTypes, providerName As String, connString As String) As Boolean
            Dim client As DBClient
            Try
                client = New DBClient(type, providerName, connString)
            Catch ex As Exception
                DBConnectError = ex.Message
                Return False
            End Try
            If Not client.Open() OrElse Not DBSchema.EnsureBaseSchema(client) Then
                DBConnectError = client.LastError
                client.Dispose()
                Return False
            End If
            DBConnectError = ""
            If DBConn IsNot Nothing Then DBConn.Dispose()
            DBConn = New NucleusDBConn(client)
            Return True
        End Function

    End Class

End Namespace
