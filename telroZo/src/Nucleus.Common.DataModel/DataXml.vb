Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' One record's XML (<c>&lt;Record A="…" …/&gt;</c>) to read and change attribute by
    ''' attribute; XML gives it back, a record without values as <c>&lt;Record /&gt;</c>.
    ''' </summary>
    Public Class DataXml

        Private ReadOnly _rec As XElement
        Private _changed As Boolean

        ''' <summary>The record in xml; Nothing, "" or broken XML give an empty &lt;Record /&gt;.</summary>
        Public Sub New(xml As String)
            If Not String.IsNullOrEmpty(xml) Then
                Try
                    _rec = XElement.Parse(xml)
                Catch
                End Try
            End If
            If _rec Is Nothing Then _rec = New XElement("Record")
        End Sub

        ''' <summary>A new record with the named attributes, each "".</summary>
        Public Sub New(ParamArray attributeNames() As String)
            _rec = New XElement("Record")
            For Each n In attributeNames
                _rec.SetAttributeValue(n, "")
            Next
        End Sub

        ''' <summary>The value of an attribute ("" when it is missing); setting adds the attribute when missing.</summary>
        Default Public Property Item(name As String) As Object
            Get
                Return If(CStr(_rec.Attribute(name)), "")
            End Get
            Set(value As Object)
                Dim s = If(value Is Nothing OrElse IsDBNull(value), "", Convert.ToString(value))
                If CStr(_rec.Attribute(name)) <> s OrElse _rec.Attribute(name) Is Nothing Then
                    _rec.SetAttributeValue(name, s)
                    _changed = True
                End If
            End Set
        End Property

        ''' <summary>The same as Item.</summary>
        Public Property Value(name As String) As Object
            Get
                Return Item(name)
            End Get
            Set(v As Object)
                Item(name) = v
            End Set
        End Property

        ''' <summary>Sets the attribute, adding it when missing.</summary>
        Public Sub Add(name As String, value As Object)
            Item(name) = value
        End Sub

        ''' <summary>Removes the named attributes (missing ones are skipped).</summary>
        Public Sub Remove(names As IEnumerable(Of String))
            For Each n In names
                If _rec.Attribute(n) IsNot Nothing Then
                    _rec.Attribute(n).Remove()
                    _changed = True
                End If
            Next
        End Sub

        ''' <summary>True when the record has the attribute.</summary>
        Public Function ContainsAttribute(name As String) As Boolean
            Return _rec.Attribute(name) IsNot Nothing
        End Function

        ''' <summary>True once a value was set to something else, added or removed.</summary>
        Public ReadOnly Property HasChanged As Boolean
            Get
                Return _changed
            End Get
        End Property

        ''' <summary>The record as XML text.</summary>
        Public ReadOnly Property XML As String
            Get
                Return _rec.ToString(SaveOptions.DisableFormatting)
            End Get
        End Property

    End Class

End Namespace
