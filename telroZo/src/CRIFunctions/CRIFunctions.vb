Namespace telroZo

    ''' <summary>
    ''' Helpers for the text of the message windows, whose messages are HTML-marked.
    ''' </summary>
    Public Module CRIFunctions

        ''' <summary>A line break in a message.</summary>
        Public Function BR() As String
            Return "<br/>"
        End Function

    End Module

End Namespace
