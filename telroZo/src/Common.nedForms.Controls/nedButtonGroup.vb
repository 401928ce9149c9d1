Namespace telroZo.Common.nedForms.Controls

    ''' <summary>A row of buttons of a panel, each found by its Name.</summary>
    Partial Public Class nedButtonGroup
        Inherits FlowLayoutPanel

        ''' <summary>The button of the group with that name; Nothing when there is none.</summary>
        Private Function FindButton(name As String) As Control
            Dim found = Controls.Find(name, True)
            Return If(found.Length = 0, Nothing, found(0))
        End Function

        ''' <summary>Enables (or disables) a button of the group; a missing one is left alone.</summary>
        ''' <param name="name">The button's name.</param>
        ''' <param name="enable">False disables it.</param>
        Public Sub EnableButton(name As String, Optional enable As Boolean = True)
            Dim b = FindButton(name)
            If b IsNot Nothing Then b.Enabled = enable
        End Sub

        ''' <summary>Disables a button for a while (e.g. until a started send can finish), then enables it again.</summary>
        ''' <param name="name">The button's name.</param>
        ''' <param name="milliseconds">How long it stays disabled.</param>
        Public Sub BlockButton(name As String, milliseconds As Integer)
            Dim b = FindButton(name)
            If b Is Nothing Then Return
            b.Enabled = False
            Dim t As New Timer With {.Interval = Math.Max(1, milliseconds)}
            AddHandler t.Tick, Sub()
                                   t.Stop()
                                   t.Dispose()
                                   If Not b.IsDisposed Then b.Enabled = True
                               End Sub
            t.Start()
        End Sub

    End Class

End Namespace
