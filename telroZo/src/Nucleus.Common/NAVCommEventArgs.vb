Namespace telroZo.Nucleus.Common

    ''' <summary>The state of the connection to the NAV invoice service, sent to the front-end's callback (ChangeStatus).</summary>
    Partial Public Class NAVCommEventArgs
        Inherits EventArgs
        ''' <summary>The HTTP status of the last call ("200" = fine).</summary>
        Public Property Result As String
        ''' <summary>The error text when the call failed.</summary>
        Public Property Message As String
        ''' <summary>The state of a call: its HTTP status and message.</summary>
        Public Sub New(result As String, message As String)
            Me.Result = result
            Me.Message = message
        End Sub
    End Class

End Namespace
