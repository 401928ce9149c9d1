Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The kind of database server behind a connection.
    ''' </summary>
    Public Enum DBTypes
        ''' <summary>No connection.</summary>
        None = 0
        ''' <summary>SQL Server (DBInst "server|database").</summary>
        SqlServer = 1
        ''' <summary>SQL Server Compact database file (DBFile).</summary>
        SqlServerCe = 2
    End Enum

End Namespace
