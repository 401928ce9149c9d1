Imports telroZo.Common

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The templates (sablonok) kept as Lists rows: a list Name holds items of Code (the item's
    ''' name) and Value (its content, e.g. the values of a form as &lt;Record … /&gt;). A template
    ''' list is read from and written to Lists, or with privateList from the user's own dictionary
    ''' (NucleusApplication.SzotarTable). It is the window of the template settings as well;
    ''' this part holds the list functions only.
    ''' </summary>
    Partial Public Class Sablonok
        Inherits Form

        Private Shared Function Table(privateList As Boolean) As String
            Return If(privateList, NucleusApplication.NucleusApp.SzotarTable, "Lists")
        End Function

        Private Shared ReadOnly Property Client As DBConn.DBClient
            Get
                Return NucleusApplication.NucleusApp.DBConn?.DBClient
            End Get
        End Property

        ''' <summary>The item names (Code) of the list in order; empty without a database.</summary>
        Public Shared Function GetList(name As String, Optional privateList As Boolean = False) As List(Of String)
            If Client Is Nothing Then Return New List(Of String)
            Return Client.RunSqlToList($"SELECT Code FROM {Table(privateList)} WHERE Name=@Name ORDER BY Code", "@Name", If(name, ""))
        End Function

        ''' <summary>The item contents (Value) of the list in the order of their names.</summary>
        Public Shared Function GetValues(name As String, Optional privateList As Boolean = False) As List(Of String)
            If Client Is Nothing Then Return New List(Of String)
            Return Client.RunSqlToList($"SELECT Value FROM {Table(privateList)} WHERE Name=@Name ORDER BY Code", "@Name", If(name, ""))
        End Function

        ''' <summary>The content of the item called code; Nothing when there is none.</summary>
        Public Shared Function GetListItem(name As String, code As String, Optional privateList As Boolean = False) As String
            Dim v = Client?.RunParametricScalar($"SELECT Value FROM {Table(privateList)} WHERE Name=@Name AND Code=@Code", "@Name", If(name, ""), "@Code", If(code, ""))
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, CStr(v))
        End Function

        ''' <summary>The content of the item coded code in Lists ("" when there is none).</summary>
        Public Shared Function GetListCodedItem(name As String, code As Object) As String
            Return If(GetListItem(name, If(code, "").ToString()), "")
        End Function

        ''' <summary>
        ''' Stores an item: the row id when given (&gt; 0), otherwise the item of the same name in
        ''' the list, is rewritten; a new row is added when there is none. True when stored.
        ''' </summary>
        Public Shared Function AddOrUpdateSablonItem(id As Long, name As String, listType As String, code As String, value As String, Optional privateList As Boolean = False) As Boolean
            If Client Is Nothing Then Return False
            Dim t = Table(privateList)
            If id <= 0 Then
                Dim v = Client.RunParametricScalar($"SELECT ID FROM {t} WHERE Name=@Name AND Code=@Code", "@Name", If(name, ""), "@Code", If(code, ""))
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then id = Convert.ToInt64(v)
            End If
            If id > 0 Then
                Return Client.RunParametricSql($"UPDATE {t} SET Name=@Name, ListType=@Type, Code=@Code, Value=@Value WHERE ID=@ID",
                                               "@Name", If(name, ""), "@Type", If(listType, ""), "@Code", If(code, ""), "@Value", If(value, ""), "@ID", id)
            End If
            Return Client.RunSqlCmdID($"INSERT INTO {t} (Name, ListType, Code, Value) VALUES (@Name, @Type, @Code, @Value)",
                                      "@Name", If(name, ""), "@Type", If(listType, ""), "@Code", If(code, ""), "@Value", If(value, "")) > 0
        End Function

        ''' <summary>
        ''' F1 choice of an institution (a school): the entry "name - address" of the list goes
        ''' into the field as the name with the address in a new line. The event's Details are the
        ''' field, its name and the chosen entry.
        ''' </summary>
        Public Shared Sub IntezmAddress(sender As Object, e As EventArgs)
            Dim d = TryCast(TryCast(e, nedEventArgs)?.Details, IList)
            If d Is Nothing OrElse d.Count < 3 OrElse TypeOf d(0) IsNot Control Then Return
            Dim entry = If(d(2)?.ToString(), "")
            Dim cut = entry.IndexOf(" - ", StringComparison.Ordinal)
            CType(d(0), Control).Text = If(cut < 0, entry, entry.Substring(0, cut).Trim() & vbCrLf & entry.Substring(cut + 3).Trim())
        End Sub

    End Class

End Namespace
