Imports System.IO
Imports System.Reflection
Imports telroZo.DBConn

Namespace telroZo.Nucleus.Common.Database

    ''' <summary>
    ''' The base schema of the practice database (every table, view and procedure that the
    ''' programs expect before their own updates), shipped as T-SQL in BaseSchema.sql, and the
    ''' runner of such scripts: statements are separated by lines holding only "GO".
    ''' </summary>
    Public NotInheritable Class DBSchema

        Private Sub New()
        End Sub

        ''' <summary>The base schema script (<paramref name="name"/> "BaseData": its base data, the reference lists).</summary>
        Public Shared Function BaseSchemaScript(Optional name As String = "BaseSchema") As String
            Using s = GetType(DBSchema).Assembly.GetManifestResourceStream($"telroZo.Nucleus.Common.Database.{name}.sql"),
                  r As New StreamReader(s)
                Return r.ReadToEnd()
            End Using
        End Function

        ''' <summary>Splits a script into its statements at the lines that hold only "GO"; comment lines ("--") are dropped.</summary>
        Public Shared Function SplitStatements(script As String) As List(Of String)
            Dim list As New List(Of String)
            Dim sb As New Text.StringBuilder
            For Each line In script.Replace(vbCr, "").Split(ControlChars.Lf)
                Dim t = line.Trim()
                If t.Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                    If sb.ToString().Trim() <> "" Then list.Add(sb.ToString().Trim())
                    sb.Clear()
                ElseIf Not t.StartsWith("--") Then
                    sb.AppendLine(line)
                End If
            Next
            If sb.ToString().Trim() <> "" Then list.Add(sb.ToString().Trim())
            Return list
        End Function

        ''' <summary>
        ''' Runs the statements of a script in one transaction; False (rolled back, the error in
        ''' client.LastError) when one fails.
        ''' </summary>
        Public Shared Function RunScript(client As DBClient, script As String) As Boolean
            client.BeginTransaction()
            For Each stmt In SplitStatements(script)
                If Not client.RunSqlCmd(stmt) Then
                    Dim err = client.LastError
                    client.RollbackTransaction()
                    client.LastError = err & " (" & stmt.Split(ControlChars.Lf)(0).Trim() & ")"
                    Return False
                End If
            Next
            Return client.CommitTransaction()
        End Function

        ''' <summary>
        ''' Gives a database that holds no Config table yet (a new one) the base schema and its base data. True when
        ''' the database has its base tables afterwards.
        ''' </summary>
        Public Shared Function EnsureBaseSchema(client As DBClient) As Boolean
            Dim n = client.RunScalarQry("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='Config'")
            If n Is Nothing Then Return False
            If CInt(n) > 0 Then Return True
            Return RunScript(client, BaseSchemaScript() & vbLf & "GO" & vbLf & BaseSchemaScript("BaseData"))
        End Function

    End Class

End Namespace
