' Stand-in for SQL Server / SQL Server Compact: turns the T-SQL that the programs send into SQLite's dialect.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerCe

    ''' <summary>
    ''' The T-SQL to SQLite translation: string literals are set aside, the rest is rewritten with
    ''' a list of patterns (TOP, ISNULL, DATEADD units, CONVERT, + between strings, IDENTITY,
    ''' filegroups, …; another database's X.dbo.T is attached and read as X.T), then the literals come back, date literals compared with datetime columns
    ''' in the stored form (yyyy-MM-dd HH:mm:ss).
    ''' </summary>
    Friend Module TSql

        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private Const Mark As Char = ChrW(1)

        ''' <summary>True for a declared column type that holds dates.</summary>
        Friend Function IsDateType(type As String) As Boolean
            Dim t = type.ToUpperInvariant()
            Return t.Contains("DATE") OrElse t = "TIME"
        End Function

        Private ReadOnly DateFormats As String() = {"yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
            "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy.MM.dd HH:mm:ss.FFFFFFF", "yyyy.MM.dd HH:mm:ss", "yyyy.MM.dd HH:mm",
            "yyyy.MM.dd", "yyyy.MM.dd.", "yyyy. MM. dd.", "yyyyMMdd", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm", "yyyy/MM/dd", "yyyy/MM/dd HH:mm:ss", "yyyy.MM.dd. HH:mm:ss"}

        ''' <summary>The date in a value, in the forms that the programs write; Nothing when it holds none.</summary>
        Friend Function ParseDate(v As Object) As Date?
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            If TypeOf v Is Date Then Return CDate(v)
            Dim s = Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
            Dim d As Date
            If Date.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
            Return Nothing
        End Function

        ''' <summary>The stored form of a date: yyyy-MM-dd HH:mm:ss, with .fff when it has milliseconds.</summary>
        Friend Function DateText(d As Date) As String
            Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
        End Function

        Private ReadOnly ReLiteral As New Regex("N?'(?:[^']|'')*'", Opt)
        Private ReadOnly ReDateLit As New Regex("^'(\d{4}[.\-/]\d\d[.\-/]\d\d\.?( \d\d?:\d\d(:\d\d(\.\d+)?)?)?|\d{8})'$")
        Private ReadOnly ReTop As New Regex("\bTOP\s*\(?\s*(\d+)\s*\)?(\s*PERCENT)?", Opt)
        Private ReadOnly ReCmpBefore As New Regex("([\w\]]+)\]?\s*(=|<>|!=|<=|>=|<|>|\bBETWEEN|\bBETWEEN\s+" & Mark & "\d+" & Mark & "\s+AND)\s*$", Opt)
        Private ReadOnly ReCmpAfter As New Regex("^\s*(=|<>|!=|<=|>=|<|>)\s*(\w+\.)?\[?(\w+)", Opt)

        ''' <summary>
        ''' Rewrites (pattern, replacement) in order; applied to the SQL outside string literals. A number
        ''' running into a keyword ("ROOT=3AND") is read as two tokens, as SQL Server reads it. A column
        ''' before LIKE gets a unary + so that SQLite (3.40) does not answer a LIKE in a LEFT JOIN's ON
        ''' from an index range, which loses the joined rows.
        ''' </summary>
        Private ReadOnly Rules As (Regex, String)() = {
            (New Regex("(?<![\w.\]])(\d+)(?=[a-z_])(?![e][+-]?\d|x[0-9a-f])", Opt), "$1 "),
            (New Regex("\bWITH\s*\(\s*NOLOCK\s*\)", Opt), ""),
            (New Regex("\bdbo\.", Opt), ""),
            (New Regex("\b(NON)?CLUSTERED\b", Opt), ""),
            (New Regex("\[(int|bigint|smallint|tinyint|bit|float|real|money|decimal|numeric|datetime|datetime2|date|smalldatetime|nvarchar|varchar|nchar|char|ntext|text|image|varbinary|uniqueidentifier)\]", Opt), "$1"),
            (New Regex("\bISNULL\s*\(", Opt), "IFNULL("),
            (New Regex("(\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b)", Opt), "last_insert_rowid()"),
            (New Regex("\b(DATEADD|DATEDIFF|DATEPART|DATENAME)\s*\(\s*(\w+)\s*,", Opt), "$1('$2',"),
            (New Regex("\bCONVERT\s*\(\s*(\w+(\s*\(\s*(\d+|max)\s*(,\s*\d+\s*)?\))?)\s*,", Opt), "TSQL_CONVERT('$1',"),
            (New Regex("\b(LEFT|RIGHT)\s*\(", Opt), "TSQL_$1("),
            (New Regex("\bINFORMATION_SCHEMA\.TABLES\b", Opt), "(SELECT name AS TABLE_NAME, CASE type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM sqlite_master WHERE type IN ('table','view'))"),
            (New Regex("\bINFORMATION_SCHEMA\.COLUMNS\b", Opt), "(SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.type AS DATA_TYPE FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table')"),
            (New Regex("^\s*TRUNCATE\s+TABLE\b", Opt), "DELETE FROM"),
            (New Regex("^\s*BACKUP\s+DATABASE\s+\S+\s+TO\s+DISK\s*=\s*(\S+).*$", Opt), "VACUUM INTO $1"),
            (New Regex("^\s*EXEC\s+sp_MSforeachtable\b.*$", Opt), "REINDEX"),
            (New Regex("^\s*EXEC\s+sp_updatestats\s*$", Opt), "ANALYZE"),
            (New Regex("^\s*INSERT\s+(?!INTO\b)", Opt), "INSERT INTO "),
            (New Regex("^\s*SET\s+NOCOUNT\s+\w+\s*$", Opt), "SELECT 0 WHERE 0"),
            (New Regex("^\s*ALTER\s+TABLE\s+\S+\s+ALTER\s+COLUMN\b.*$", Opt), "SELECT 0 WHERE 0"),
            (New Regex("^\s*ALTER\s+TABLE\s+\[?(\w+)\]?\s+ADD\s+(CONSTRAINT\s+\S+\s+)?PRIMARY\s+KEY\s*\((.*)\)\s*$", Opt), "CREATE UNIQUE INDEX IF NOT EXISTS [PK_$1] ON [$1] ($3)"),
            (New Regex("^\s*ALTER\s+TABLE\s+(\S+)\s+DROP\s+CONSTRAINT\b.*$", Opt), "SELECT 0 WHERE 0"),
            (New Regex("^(\s*CREATE\s.*\))\s*ON\s+\[?\w+\]?\s*$", Opt), "$1"),
            (New Regex("^(\s*INSERT\s+INTO\s+[^(]+\([^)]*\))\s*\((\s*SELECT\b.*)\)\s*$", Opt), "$1 $2"),
            (New Regex("(?<![\w\].+])((\w+\.)?\[?\w+\]?)(\s+NOT)?\s+LIKE\b", Opt), "+$1$3 LIKE")
        }

        ''' <summary>The SQLite form of one T-SQL statement.</summary>
        Friend Function Translate(sql As String, conn As CeConnection) As String
            ' String literals are set aside as Mark n Mark.
            Dim lits As New List(Of String)
            Dim s = ReLiteral.Replace(sql.Trim().TrimEnd(";"c),
                Function(m)
                    lits.Add(If(m.Value.StartsWith("N", StringComparison.OrdinalIgnoreCase), m.Value.Substring(1), m.Value))
                    Return Mark & (lits.Count - 1).ToString() & Mark
                End Function)
            ' X.dbo.T is the table T of the database X on the same server: the file X beside this one.
            For Each m As Match In Regex.Matches(s, "\b(\w+)\.dbo\.", Opt)
                conn.Attach(m.Groups(1).Value)
            Next
            For Each r In Rules
                s = r.Item1.Replace(s, r.Item2)
            Next
            ' A LIKE with a character class ([CD]) matches as SQL Server's: SQLite's LIKE has no classes, its GLOB has.
            s = Regex.Replace(s, "\bLIKE(\s+" & Mark & "(\d+)" & Mark & ")",
                Function(m)
                    Dim n = CInt(m.Groups(2).Value)
                    If Not lits(n).Contains("[") Then Return m.Value
                    lits(n) = LikeToGlob(lits(n))
                    Return "GLOB" & m.Groups(1).Value
                End Function, Opt)
            If Regex.IsMatch(s, "^\s*(CREATE\s+TABLE|ALTER\s+TABLE)", Opt) Then s = TranslateDDL(s)
            s = Concatenation(s)
            s = TopToLimit(s)
            ' Literals come back; a date literal compared with a datetime column takes the stored form.
            Dim dateCols As HashSet(Of String) = Nothing
            Dim tables = Regex.Matches(s, "\b(FROM|JOIN|UPDATE|INTO)\s+\[?(\w+)\]?", Opt).Cast(Of Match).Select(Function(x) x.Groups(2).Value).ToList()
            Return Regex.Replace(s, Mark & "(\d+)" & Mark,
                Function(m)
                    Dim lit = lits(CInt(m.Groups(1).Value))
                    If ReDateLit.IsMatch(lit) Then
                        Dim b = ReCmpBefore.Match(s.Substring(0, m.Index))
                        Dim a = ReCmpAfter.Match(s.Substring(m.Index + m.Length))
                        Dim col = If(b.Success, b.Groups(1).Value, If(a.Success, a.Groups(3).Value, Nothing))
                        If col IsNot Nothing Then
                            If dateCols Is Nothing Then
                                Dim all = conn.DateColumns()
                                dateCols = New HashSet(Of String)(tables.Where(Function(t) all.ContainsKey(t)).SelectMany(Function(t) all(t)), StringComparer.OrdinalIgnoreCase)
                            End If
                            Dim d = ParseDate(lit.Trim("'"c))
                            If dateCols.Contains(col.Split("."c).Last().Trim("["c, "]"c)) AndAlso d.HasValue Then Return "'" & DateText(d.Value) & "'"
                        End If
                    End If
                    Return lit
                End Function)
        End Function

        ''' <summary>
        ''' A LIKE pattern as a GLOB pattern: % and _ become * and ?, a class [..] stays, and a letter, in a class or not,
        ''' matches either case, as SQL Server's LIKE matches it.
        ''' </summary>
        Private Function LikeToGlob(pattern As String) As String
            Dim sb As New StringBuilder
            Dim i = 0
            While i < pattern.Length
                Dim c = pattern(i)
                Dim close = If(c = "["c, pattern.IndexOf("]"c, i + 1), -1)
                If close > 0 Then
                    Dim body = pattern.Substring(i + 1, close - i - 1)
                    Dim neg = If(body.StartsWith("^"), "^", "")
                    body = body.Substring(neg.Length)
                    sb.Append("[").Append(neg).Append(body.ToLowerInvariant()).Append(body.ToUpperInvariant()).Append("]")
                    i = close + 1
                    Continue While
                End If
                If c = "%"c Then
                    sb.Append("*")
                ElseIf c = "_"c Then
                    sb.Append("?")
                ElseIf Char.ToLowerInvariant(c) <> Char.ToUpperInvariant(c) Then
                    sb.Append("[").Append(Char.ToLowerInvariant(c)).Append(Char.ToUpperInvariant(c)).Append("]")
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function

        ''' <summary>CREATE TABLE / ALTER TABLE ADD: IDENTITY columns, text columns compared without case, several columns added at once.</summary>
        Private Function TranslateDDL(s As String) As String
            Dim identity = False
            s = Regex.Replace(s, "\(\s*max\s*\)", "", Opt)
            s = Regex.Replace(s, "(\[?\w+\]?)\s+(big|small|tiny)?int\b([^,()]*?)\bIDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)[^,)]*",
                Function(m)
                    identity = True
                    Return m.Groups(1).Value & " INTEGER PRIMARY KEY AUTOINCREMENT"
                End Function, Opt)
            If identity Then s = Regex.Replace(s, ",\s*(CONSTRAINT\s+\[?\w+\]?\s+)?PRIMARY\s+KEY\s*\(\s*\[?\w+\]?\s*(ASC|DESC)?\s*\)", "", Opt)
            s = Regex.Replace(s, "(?<![\[\w])(n?varchar|n?char|n?text)\b(\s*\(\s*(\d+|max)\s*\))?(?!\])", "$0 COLLATE NOCASE", Opt)
            Dim add = Regex.Match(s, "^\s*ALTER\s+TABLE\s+(\S+)\s+ADD\s+(?!COLUMN\b)(.*)$", Opt)
            If add.Success Then
                Return String.Join("; ", SplitTopLevel(add.Groups(2).Value, ","c).Select(Function(c) $"ALTER TABLE {add.Groups(1).Value} ADD COLUMN {c.Trim()}"))
            End If
            Return s
        End Function

        ''' <summary>+ next to a string literal, after CASE … END, or continuing such a chain becomes ||.</summary>
        Private Function Concatenation(s As String) As String
            Dim litPlus = Mark & "\d+" & Mark
            s = Regex.Replace(s, "(" & litPlus & "|\bEND\s*\)?)\s*\+", "$1 ||", Opt)
            s = Regex.Replace(s, "\+\s*(" & litPlus & ")", "|| $1", Opt)
            Dim chain As New Regex("(\|\|\s*(" & litPlus & "|[\w.\[\]]+(\s*\([^()]*\))?))\s*\+", Opt)
            Dim before As String
            Do
                before = s
                s = chain.Replace(s, "$1 ||")
            Loop While s <> before
            Return s
        End Function

        ''' <summary>TOP (n) becomes LIMIT n at the end of its SELECT (subqueries included).</summary>
        Private Function TopToLimit(s As String) As String
            Dim m = ReTop.Match(s)
            While m.Success
                s = s.Remove(m.Index, m.Length)
                Dim depth = 0, i = m.Index
                While i < s.Length
                    If s(i) = "("c Then depth += 1
                    If s(i) = ")"c Then
                        depth -= 1
                        If depth < 0 Then Exit While
                    End If
                    i += 1
                End While
                s = s.Insert(i, " LIMIT " & m.Groups(1).Value & " ")
                m = ReTop.Match(s)
            End While
            Return s
        End Function

        ''' <summary>Splits at the separator outside parentheses and string literals.</summary>
        Friend Function SplitTopLevel(s As String, sep As Char) As List(Of String)
            Dim parts As New List(Of String)
            Dim depth = 0, inStr = False
            Dim sb As New StringBuilder
            For Each c In s
                If c = "'"c Then inStr = Not inStr
                If Not inStr Then
                    If c = "("c Then depth += 1
                    If c = ")"c Then depth -= 1
                    If c = sep AndAlso depth = 0 Then
                        parts.Add(sb.ToString())
                        sb.Clear()
                        Continue For
                    End If
                End If
                sb.Append(c)
            Next
            If sb.ToString().Trim() <> "" Then parts.Add(sb.ToString())
            Return parts
        End Function

        ''' <summary>The values of EXEC's arguments: 'text', N'text', numbers, NULL.</summary>
        Friend Function SplitArguments(argText As String) As List(Of Object)
            Dim list As New List(Of Object)
            For Each a In SplitTopLevel(argText.Trim().TrimEnd(";"c), ","c)
                Dim t = a.Trim()
                Dim p = t.IndexOf("="c)
                If t.StartsWith("@") AndAlso p > 0 Then t = t.Substring(p + 1).Trim()
                If t.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then t = t.Substring(1)
                If t.StartsWith("'") Then
                    list.Add(t.Substring(1, t.Length - 2).Replace("''", "'"))
                ElseIf t.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                    list.Add(DBNull.Value)
                Else
                    Dim n As Double
                    list.Add(If(Double.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, n), CObj(If(n = Math.Floor(n), CLng(n), n)), t))
                End If
            Next
            Return list
        End Function

        Private ReadOnly ReProc As New Regex("^\s*(CREATE|ALTER|CREATE\s+OR\s+ALTER)\s+PROC(EDURE)?\s+(dbo\.)?\[?(\w+)\]?\s*(.*?)\bAS\b(.*)$", Opt)

        ''' <summary>
        ''' CREATE PROCEDURE name @p type, … AS [BEGIN] statement; … [END] is kept in the table
        ''' __procs (parameter names, statements); DROP PROCEDURE removes it. True when sql was one of these.
        ''' </summary>
        Friend Function StoreProcedure(sql As String, conn As SqliteConnection, tran As SqliteTransaction) As Boolean
            Dim m = ReProc.Match(sql)
            Dim drop = Regex.Match(sql, "^\s*DROP\s+PROC(EDURE)?\s+(IF\s+EXISTS\s+)?(dbo\.)?\[?(\w+)\]?\s*;?\s*$", Opt)
            If Not m.Success AndAlso Not drop.Success Then Return False
            Using cmd = conn.CreateCommand()
                cmd.Transaction = tran
                cmd.CommandText = "CREATE TABLE IF NOT EXISTS __procs (Name TEXT PRIMARY KEY COLLATE NOCASE, Params TEXT, Body TEXT); DELETE FROM __procs WHERE Name=@n"
                cmd.Parameters.AddWithValue("@n", If(m.Success, m.Groups(4).Value, drop.Groups(4).Value))
                cmd.ExecuteNonQuery()
                If m.Success Then
                    Dim pars = Regex.Matches(m.Groups(5).Value, "@\w+").Cast(Of Match).Select(Function(x) x.Value)
                    Dim body = Regex.Replace(m.Groups(6).Value.Trim(), "^BEGIN\b(.*)\bEND\s*;?$", "$1", Opt)
                    cmd.CommandText = "INSERT INTO __procs (Name, Params, Body) VALUES (@n, @p, @b)"
                    cmd.Parameters.AddWithValue("@p", String.Join(",", pars))
                    cmd.Parameters.AddWithValue("@b", body)
                    cmd.ExecuteNonQuery()
                End If
            End Using
            Return True
        End Function

        ''' <summary>The parameter names and statements of a stored procedure; Nothing when there is none.</summary>
        Friend Function LoadProcedure(name As String, conn As SqliteConnection, tran As SqliteTransaction) As Tuple(Of List(Of String), List(Of String))
            Using cmd = conn.CreateCommand()
                cmd.Transaction = tran
                cmd.CommandText = "SELECT Params, Body FROM __procs WHERE Name=@n"
                cmd.Parameters.AddWithValue("@n", name)
                Try
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Return Nothing
                        Dim pars = r.GetString(0).Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
                        Dim stmts = SplitTopLevel(r.GetString(1), ";"c).Select(Function(x) x.Trim()).
                            Where(Function(x) x <> "" AndAlso Not Regex.IsMatch(x, "^SET\s+NOCOUNT", Opt)).ToList()
                        Return Tuple.Create(pars, stmts)
                    End Using
                Catch ex As SqliteException
                    Return Nothing
                End Try
            End Using
        End Function

    End Module

End Namespace
