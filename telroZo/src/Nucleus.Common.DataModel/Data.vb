Imports System.Globalization
Imports telroZo.DBConn

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' Changes of the Data records (RecordType, Version, RecordKey, Root, Parent, XML, Created,
    ''' LastUpdated) by ID or by root and record type.
    ''' </summary>
    Public Class Data

        ''' <summary>One row of the Data table.</summary>
        Public Class Record
            ''' <summary>Data.ID.</summary>
            Public Property ID As Long
            ''' <summary>Data.RecordType.</summary>
            Public Property RecordType As String
            ''' <summary>Data.Version.</summary>
            Public Property Version As Integer
            ''' <summary>Data.RecordKey.</summary>
            Public Property RecordKey As String
            ''' <summary>Data.Root: the patient's (or owner's) root record.</summary>
            Public Property Root As Long
            ''' <summary>Data.Parent.</summary>
            Public Property Parent As Long
            ''' <summary>Data.XML.</summary>
            Public Property Xml As String
        End Class

        Private Shared ReadOnly Property Client As DBClient
            Get
                Return NucleusApplication.NucleusApp.DBConn.DBClient
            End Get
        End Property

        ''' <summary>The first record matching the WHERE condition; Nothing when none.</summary>
        Public Shared Function [Get](where As String) As Record
            Dim r = Client.RunSqlToRow("SELECT ID, RecordType, Version, RecordKey, Root, Parent, XML FROM Data WHERE " & where)
            If r Is Nothing Then Return Nothing
            Dim n = Function(o As Object) If(IsDBNull(o), 0L, Convert.ToInt64(o))
            Dim s = Function(o As Object) If(IsDBNull(o), "", Convert.ToString(o))
            Return New Record With {.ID = n(r(0)), .RecordType = s(r(1)), .Version = CInt(n(r(2))), .RecordKey = s(r(3)), .Root = n(r(4)), .Parent = n(r(5)), .Xml = s(r(6))}
        End Function

        ''' <summary>The root of the record with that ID: the record itself when it has none (a card's root record, e.g. an on-call sheet); 0 when there is no such record.</summary>
        Public Shared Function GetRoot(id As Long) As Long
            Dim v = Client.RunParametricScalar("SELECT Root FROM Data WHERE ID=@ID", "@ID", id)
            If v Is Nothing Then Return 0L
            Dim root = If(IsDBNull(v), 0L, Convert.ToInt64(v))
            Return If(root = 0, id, root)
        End Function

        ''' <summary>Replaces the XML of the record with that ID; True when a row changed.</summary>
        Public Shared Function Update(id As Long, xml As String) As Boolean
            Return Client.RunParametricCount("UPDATE Data SET XML=@XML, LastUpdated=@Now WHERE ID=@ID", "@XML", If(xml, ""), "@Now", Date.Now, "@ID", id) > 0
        End Function

        ''' <summary>Replaces the XML of the root's records of that type; True when a row changed.</summary>
        Public Shared Function Update(root As Long, recordType As String, xml As String) As Boolean
            Return Client.RunParametricCount("UPDATE Data SET XML=@XML, LastUpdated=@Now WHERE Root=@Root AND RecordType=@Type", "@XML", If(xml, ""), "@Now", Date.Now, "@Root", root, "@Type", recordType) > 0
        End Function

        ''' <summary>Sets the RecordKey of the root's records of that type.</summary>
        Public Shared Function UpdateKey(root As Long, recordType As String, key As String) As Boolean
            Return Client.RunParametricCount("UPDATE Data SET RecordKey=@Key, LastUpdated=@Now WHERE Root=@Root AND RecordType=@Type", "@Key", If(key, ""), "@Now", Date.Now, "@Root", root, "@Type", recordType) > 0
        End Function

        ''' <summary>
        ''' Sets the creation time of the record and of the records under it (Root = the record: a
        ''' sheet's panels, e.g. a screening's tests) ("yyyy.MM.dd HH:mm", "yyyyMMdd HH:mm", a date, or any date text);
        ''' False when it is not a date.
        ''' </summary>
        Public Shared Function UpdateCrea(id As Long, created As Object) As Boolean
            Dim d As Date
            If TypeOf created Is Date Then
                d = CDate(created)
            ElseIf Not Date.TryParseExact(CStr(created).Trim(), {"yyyy.MM.dd HH:mm", "yyyy.MM.dd HH:mm:ss", "yyyy.MM.dd", "yyyyMMdd HH:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso
                   Not Date.TryParse(CStr(created), d) Then
                Return False
            End If
            Return Client.RunParametricCount("UPDATE Data SET Created=@Created WHERE ID=@ID OR Root=@ID", "@Created", d, "@ID", id) > 0
        End Function

        ''' <summary>Moves the record with that ID under another root and parent (e.g. an EU card saved before its patient).</summary>
        Public Shared Function Recouple(id As Long, root As Long, parent As Long) As Boolean
            Return Client.RunParametricCount("UPDATE Data SET Root=@Root, Parent=@Parent, LastUpdated=@Now WHERE ID=@ID", "@Root", root, "@Parent", parent, "@Now", Date.Now, "@ID", id) > 0
        End Function

        ''' <summary>Deletes the record with that ID.</summary>
        Public Shared Function Delete(id As Long) As Boolean
            Return Client.RunParametricSql("DELETE FROM Data WHERE ID=@ID", "@ID", id)
        End Function

        ''' <summary>Deletes the root's records of that type.</summary>
        Public Shared Function Delete(root As Long, recordType As String) As Boolean
            Return Client.RunParametricSql("DELETE FROM Data WHERE Root=@Root AND RecordType=@Type", "@Root", root, "@Type", recordType)
        End Function

        ''' <summary>Deletes the root record and every record under it.</summary>
        Public Shared Function DeleteAll(root As Long) As Boolean
            Return Client.RunParametricSql("DELETE FROM Data WHERE ID=@Root OR Root=@Root", "@Root", root)
        End Function

    End Class

End Namespace
