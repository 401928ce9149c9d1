' Stand-in for SQL Server / SQL Server Compact: the result reader, giving values the .NET types that SQL Server gives.
Imports System.Collections
Imports System.Data.Common
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerCe

    ''' <summary>
    ''' Reads SQLite's results as SQL Server returns them: a computed column (COUNT, a number)
    ''' holding an integer that fits is an Integer, but the greatest or least of a column (MAX, MIN),
    ''' which is the column's own type (the schema's keys: BIGINT); one holding a date in the stored
    ''' form (GETDATE, DATEADD, MAX of a date) a Date. Table columns keep their declared types.
    ''' </summary>
    Public Class CeDataReader
        Inherits DbDataReader

        Private ReadOnly _r As SqliteDataReader
        Private Shared ReadOnly ReStoredDate As New Regex("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d{1,7})?$")
        Private Shared ReadOnly ReMaxMin As New Regex("^\s*(MAX|MIN)\s*\(", RegexOptions.IgnoreCase)

        Friend Sub New(r As SqliteDataReader)
            _r = r
        End Sub

        Private Function Computed(i As Integer) As Boolean
            Return String.IsNullOrEmpty(_r.GetDataTypeName(i))
        End Function

        Private Function ComputedInteger(i As Integer) As Boolean
            Return Computed(i) AndAlso Not ReMaxMin.IsMatch(_r.GetName(i))
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Dim v = _r.GetValue(ordinal)
            If Computed(ordinal) Then
                If TypeOf v Is Long AndAlso ComputedInteger(ordinal) AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(v)
                If TypeOf v Is String AndAlso ReStoredDate.IsMatch(CStr(v)) Then
                    Dim d = TSql.ParseDate(v)
                    If d.HasValue Then Return d.Value
                End If
            End If
            Return v
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Dim n = Math.Min(values.Length, FieldCount)
            For i As Integer = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Dim t = _r.GetFieldType(ordinal)
            If ComputedInteger(ordinal) AndAlso t Is GetType(Long) Then Return GetType(Integer)
            Return t
        End Function

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return _r.Depth
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _r.FieldCount
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return _r.HasRows
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _r.IsClosed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return _r.RecordsAffected
            End Get
        End Property

        ''' <summary>
        ''' The Boolean, number, Date and String getters convert whatever GetValue gives with
        ''' Convert, so a Long can come back as a Short and a string as a number or Date;
        ''' SqlDataReader does no conversion and throws InvalidCastException when the column holds
        ''' another type.
        ''' </summary>
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(ordinal))
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(GetValue(ordinal))
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return _r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return _r.GetChar(ordinal)
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return _r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return _r.GetDataTypeName(ordinal)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return Convert.ToDateTime(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Convert.ToDouble(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return _r.GetGuid(ordinal)
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(GetValue(ordinal))
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(GetValue(ordinal))
        End Function

        Public Overrides Function GetName(ordinal As Integer) As String
            Return _r.GetName(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Return _r.GetOrdinal(name)
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            Return Convert.ToString(GetValue(ordinal), CultureInfo.InvariantCulture)
        End Function

        Public Overrides Function GetSchemaTable() As DataTable
            Return _r.GetSchemaTable()
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return _r.IsDBNull(ordinal)
        End Function

        Public Overrides Function NextResult() As Boolean
            Return _r.NextResult()
        End Function

        Public Overrides Function Read() As Boolean
            Return _r.Read()
        End Function

        Public Overrides Sub Close()
            _r.Close()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _r.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
