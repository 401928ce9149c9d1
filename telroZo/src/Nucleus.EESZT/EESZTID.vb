Namespace telroZo.Nucleus.EESZT

    ''' <summary>An EESZT entry's identifier and version (an empty one = a new entry).</summary>
    Public Class EESZTID
        ''' <summary>The EESZT identifier (Nothing for a new entry).</summary>
        Public Property ID As String
        ''' <summary>The entry's version.</summary>
        Public Property Version As Long

        ''' <summary>A new, not yet sent entry.</summary>
        Public Sub New()
        End Sub

        ''' <summary>The entry <paramref name="id"/> in version <paramref name="version"/>.</summary>
        Public Sub New(id As String, version As Long)
            Me.ID = id
            Me.Version = version
        End Sub

        ''' <summary>The entry is new (has no identifier).</summary>
        Public ReadOnly Property IsNew As Boolean
            Get
                Return String.IsNullOrEmpty(ID)
            End Get
        End Property
    End Class

End Namespace
