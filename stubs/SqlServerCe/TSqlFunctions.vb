' Stand-in for SQL Server / SQL Server Compact: the T-SQL functions that SQLite lacks, as SQLite functions.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerCe

    ''' <summary>Registers the functions below with SQLite (once, before the first connection opens).</summary>
    Friend Module TSqlFunctions

        Friend Sub Register()
            For Each t In {GetType(FnGetDate), GetType(FnNormDate), GetType(FnDateAdd), GetType(FnDateDiff), GetType(FnDatePart),
                           GetType(FnConvert), GetType(FnLen), GetType(FnCharIndex), GetType(FnNewId), GetType(FnLeft), GetType(FnRight),
                           GetType(FnYear), GetType(FnMonth), GetType(FnDay), GetType(FnLike)}
                SqliteFunction.RegisterFunction(t)
            Next
        End Sub

        ''' <summary>The T-SQL date part that a unit name (year, yyyy, yy, mm, dd, …) stands for.</summary>
        Friend Function Unit(name As Object) As String
            ' SQL Server also takes microsecond (mcs), nanosecond (ns) and iso_week (isowk,
            ' isoww); here those names throw.
            Select Case Convert.ToString(name).ToLowerInvariant()
                Case "year", "yy", "yyyy" : Return "yy"
                Case "quarter", "qq", "q" : Return "qq"
                Case "month", "mm", "m" : Return "mm"
                Case "dayofyear", "dy", "y" : Return "dy"
                Case "day", "dd", "d" : Return "dd"
                Case "week", "wk", "ww" : Return "wk"
                Case "weekday", "dw", "w" : Return "dw"
                Case "hour", "hh" : Return "hh"
                Case "minute", "mi", "n" : Return "mi"
                Case "second", "ss", "s" : Return "ss"
                Case "millisecond", "ms" : Return "ms"
                Case Else : Throw New ArgumentException("Unknown date part: " & Convert.ToString(name))
            End Select
        End Function

        Friend Function Part(u As String, d As Date) As Integer
            Select Case u
                Case "yy" : Return d.Year
                Case "qq" : Return (d.Month + 2) \ 3
                Case "mm" : Return d.Month
                Case "dy" : Return d.DayOfYear
                Case "dd" : Return d.Day
                ' Weeks start on Sunday here, as under SQL Server's default SET DATEFIRST 7. SQL
                ' Server shifts week and weekday numbers with DATEFIRST or the language, and this
                ' stub never does.
                Case "wk" : Return (d.DayOfYear + CInt(New Date(d.Year, 1, 1).DayOfWeek) - 1) \ 7 + 1
                Case "dw" : Return CInt(d.DayOfWeek) + 1
                Case "hh" : Return d.Hour
                Case "mi" : Return d.Minute
                Case "ss" : Return d.Second
                Case Else : Return d.Millisecond
            End Select
        End Function

        Friend Function ToDate(v As Object) As Date?
            Return TSql.ParseDate(v)
        End Function

    End Module

    ''' <summary>GETDATE(): the local time now.</summary>
    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnGetDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return TSql.DateText(Date.Now)
        End Function
    End Class

    ''' <summary>NORMDATE(v): a date in any of the programs' forms in its stored form; other values as they are, '' as 1900-01-01.</summary>
    <SqliteFunction(Name:="NORMDATE", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnNormDate
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If TypeOf args(0) Is String AndAlso CStr(args(0)).Trim() = "" Then Return "1900-01-01 00:00:00"
            Dim d = ToDate(args(0))
            Return If(d.HasValue, TSql.DateText(d.Value), args(0))
        End Function
    End Class

    ''' <summary>DATEADD(unit, n, date).</summary>
    <SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnDateAdd
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ToDate(args(2))
            If Not d.HasValue OrElse IsDBNull(args(1)) Then Return DBNull.Value
            ' Convert.ToInt32 rounds a fractional count to even (2.5 gives 2, 3.5 gives 4), where
            ' SQL Server's DATEADD truncates it.
            Dim n = Convert.ToInt32(args(1)), v = d.Value
            Select Case Unit(args(0))
                Case "yy" : v = v.AddYears(n)
                Case "qq" : v = v.AddMonths(3 * n)
                Case "mm" : v = v.AddMonths(n)
                Case "wk" : v = v.AddDays(7 * n)
                Case "hh" : v = v.AddHours(n)
                Case "mi" : v = v.AddMinutes(n)
                Case "ss" : v = v.AddSeconds(n)
                Case "ms" : v = v.AddMilliseconds(n)
                Case Else : v = v.AddDays(n)
            End Select
            Return TSql.DateText(v)
        End Function
    End Class

    ''' <summary>DATEDIFF(unit, start, end): the unit boundaries crossed, as SQL Server counts them.</summary>
    <SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnDateDiff
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim a = ToDate(args(1)), b = ToDate(args(2))
            If Not a.HasValue OrElse Not b.HasValue Then Return DBNull.Value
            Dim x = a.Value, y = b.Value
            Select Case Unit(args(0))
                Case "yy" : Return CLng(y.Year - x.Year)
                Case "qq" : Return CLng((y.Year - x.Year) * 4 + (y.Month - 1) \ 3 - (x.Month - 1) \ 3)
                Case "mm" : Return CLng((y.Year - x.Year) * 12 + y.Month - x.Month)
                Case "wk" : Return CLng(Math.Floor((y.Date.AddDays(-CInt(y.DayOfWeek)) - x.Date.AddDays(-CInt(x.DayOfWeek))).TotalDays / 7))
                Case "hh" : Return CLng((y.Date.AddHours(y.Hour) - x.Date.AddHours(x.Hour)).TotalHours)
                Case "mi" : Return CLng((New Date(y.Year, y.Month, y.Day, y.Hour, y.Minute, 0) - New Date(x.Year, x.Month, x.Day, x.Hour, x.Minute, 0)).TotalMinutes)
                Case "ss" : Return CLng((New Date(y.Year, y.Month, y.Day, y.Hour, y.Minute, y.Second) - New Date(x.Year, x.Month, x.Day, x.Hour, x.Minute, x.Second)).TotalSeconds)
                Case "ms" : Return CLng((y - x).TotalMilliseconds)
                Case Else : Return CLng((y.Date - x.Date).TotalDays)
            End Select
        End Function
    End Class

    ''' <summary>DATEPART(unit, date).</summary>
    <SqliteFunction(Name:="DATEPART", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnDatePart
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ToDate(args(1))
            If Not d.HasValue Then Return DBNull.Value
            Return CLng(Part(Unit(args(0)), d.Value))
        End Function
    End Class

    ''' <summary>YEAR(date).</summary>
    <SqliteFunction(Name:="YEAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnYear
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ToDate(args(0))
            Return If(d.HasValue, CObj(CLng(d.Value.Year)), DBNull.Value)
        End Function
    End Class

    ''' <summary>MONTH(date).</summary>
    <SqliteFunction(Name:="MONTH", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnMonth
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ToDate(args(0))
            Return If(d.HasValue, CObj(CLng(d.Value.Month)), DBNull.Value)
        End Function
    End Class

    ''' <summary>DAY(date).</summary>
    <SqliteFunction(Name:="DAY", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnDay
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim d = ToDate(args(0))
            Return If(d.HasValue, CObj(CLng(d.Value.Day)), DBNull.Value)
        End Function
    End Class

    ''' <summary>
    ''' TSQL_CONVERT('type', value[, style]): to a date type the stored form; to a text type the
    ''' text (a date in style 102 yyyy.MM.dd, 112 yyyyMMdd, 120 yyyy-MM-dd HH:mm:ss, 23 yyyy-MM-dd,
    ''' 104 dd.MM.yyyy, 108 HH:mm:ss), cut to the length; to a number type the number.
    ''' </summary>
    <SqliteFunction(Name:="TSQL_CONVERT", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnConvert
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Dim type = CStr(args(0)).ToLowerInvariant().Replace(" ", "")
            Dim v = args(1)
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If TSql.IsDateType(type) Then
                Dim d = ToDate(v)
                Return If(d.HasValue, CObj(TSql.DateText(d.Value)), DBNull.Value)
            End If
            If type.Contains("char") OrElse type.Contains("text") Then
                Dim s As String
                Dim d = ToDate(v)
                If args.Length > 2 AndAlso d.HasValue Then
                    Dim fmt As String
                    Select Case Convert.ToInt32(args(2))
                        Case 102 : fmt = "yyyy.MM.dd"
                        Case 112 : fmt = "yyyyMMdd"
                        Case 23 : fmt = "yyyy-MM-dd"
                        Case 104 : fmt = "dd.MM.yyyy"
                        Case 108 : fmt = "HH:mm:ss"
                        ' Any other style gives the 120 form here; SQL Server has other styles,
                        ' such as 101 MM/dd/yyyy and 103 dd/MM/yyyy.
                        Case Else : fmt = "yyyy-MM-dd HH:mm:ss"
                    End Select
                    s = d.Value.ToString(fmt, CultureInfo.InvariantCulture)
                Else
                    s = Convert.ToString(v, CultureInfo.InvariantCulture)
                End If
                ' A char type without a length is not cut here, where SQL Server's CONVERT cuts it
                ' to 30 characters.
                Dim m = Text.RegularExpressions.Regex.Match(type, "\((\d+)\)")
                If m.Success AndAlso s.Length > CInt(m.Groups(1).Value) Then s = s.Substring(0, CInt(m.Groups(1).Value))
                Return s
            End If
            ' Text such as '2.5' truncates to 2 here, where SQL Server's conversion to int fails.
            ' For bit, any non-zero value stays as it is, where SQL Server gives 1.
            If type.Contains("int") OrElse type = "bit" Then Return CLng(Math.Truncate(Convert.ToDouble(v, CultureInfo.InvariantCulture)))
            ' A decimal(p,s) target is not rounded to its scale here, unlike SQL Server, where
            ' 1.236 to decimal(10,2) gives 1.24.
            Return Convert.ToDouble(v, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>LEN(text): the length without trailing spaces.</summary>
    <SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnLen
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).TrimEnd(" "c).Length)
        End Function
    End Class

    ''' <summary>CHARINDEX(find, text[, start]): 1-based position, 0 when not found (case-insensitive).</summary>
    <SqliteFunction(Name:="CHARINDEX", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Public Class FnCharIndex
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Dim start = If(args.Length > 2, Math.Max(1, Convert.ToInt32(args(2))), 1)
            Dim s = Convert.ToString(args(1))
            If start > s.Length Then Return 0L
            ' An empty search text gives 1 here, because IndexOf finds it at the start; SQL
            ' Server's CHARINDEX gives 0.
            Return CLng(s.IndexOf(Convert.ToString(args(0)), start - 1, StringComparison.OrdinalIgnoreCase) + 1)
        End Function
    End Class

    ''' <summary>NEWID(): a new GUID as text.</summary>
    <SqliteFunction(Name:="NEWID", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnNewId
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            Return Guid.NewGuid().ToString().ToUpperInvariant()
        End Function
    End Class

    ''' <summary>TSQL_LEFT(text, n).</summary>
    <SqliteFunction(Name:="TSQL_LEFT", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnLeft
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Dim s = Convert.ToString(args(0), CultureInfo.InvariantCulture)
            ' A negative length gives '' here, where SQL Server's LEFT and RIGHT raise an error.
            Return s.Substring(0, Math.Max(0, Math.Min(s.Length, Convert.ToInt32(args(1)))))
        End Function
    End Class

    ''' <summary>TSQL_RIGHT(text, n).</summary>
    <SqliteFunction(Name:="TSQL_RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnRight
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Dim s = Convert.ToString(args(0), CultureInfo.InvariantCulture)
            Dim n = Math.Max(0, Math.Min(s.Length, Convert.ToInt32(args(1))))
            Return s.Substring(s.Length - n)
        End Function
    End Class

    ''' <summary>
    ''' The LIKE operator (SQLite calls like(pattern, text)): % and _ as in T-SQL, and a letter matches either case, an
    ''' accented one too, as SQL Server's default collation compares them (SQLite's own LIKE folds only A-Z).
    ''' </summary>
    <SqliteFunction(Name:="LIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnLike
        Inherits SqliteFunction
        Private _pattern As String, _re As Regex
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Dim p = Convert.ToString(args(0), CultureInfo.InvariantCulture)
            If p <> _pattern OrElse _re Is Nothing Then
                ' Only % and _ are wildcards. [ ] character sets are escaped and match literally,
                ' unlike T-SQL.
                _re = New Regex("\A" & String.Concat(p.Select(Function(c) If(c = "%"c, ".*", If(c = "_"c, ".", Regex.Escape(c.ToString()))))) & "\z",
                                RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant Or RegexOptions.Singleline)
                _pattern = p
            End If
            Return If(_re.IsMatch(Convert.ToString(args(1), CultureInfo.InvariantCulture)), 1L, 0L)
        End Function
    End Class

End Namespace
