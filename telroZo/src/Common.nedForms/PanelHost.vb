Imports telroZo.Common

Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' A free-text field of a panel hosted with its own frame: a double click on its text, or
    ''' F2 in it, asks the program for the text macros (nedEventArgs DoubleClick or CallPopup with
    ''' Refer "makro", sender the host); a picked macro goes into the text box.
    ''' </summary>
    Partial Public Class PanelHost
        Inherits Panel

        ''' <summary>Receives the host's requests.</summary>
        Public Property Callback As EventHandler

        ''' <summary>The hosted text box.</summary>
        Public ReadOnly Property TextBox As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}

        ''' <summary>A host of an empty text box.</summary>
        Public Sub New()
            Controls.Add(TextBox)
            AddHandler TextBox.DoubleClick, Sub() Callback?.Invoke(Me, New nedEventArgs(EventTypes.DoubleClick) With {.Refer = "makro"})
            AddHandler TextBox.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.F2 Then Callback?.Invoke(Me, New nedEventArgs(EventTypes.CallPopup) With {.Refer = "makro"})
                                        End Sub
        End Sub

    End Class

End Namespace
