Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' A page of a card (<see cref="nedForm"/>): its panels stand one under the other in the
    ''' order they were added, a hidden one leaves no gap, and the page scrolls when they are taller.
    ''' </summary>
    Partial Public Class nedTabPage
        Inherits TabPage

        ''' <summary>An empty page with that caption.</summary>
        Public Sub New(text As String)
            MyBase.New(text)
            AutoScroll = True
            UseVisualStyleBackColor = True
        End Sub

        ''' <summary>Adds a panel (or any control) under the ones already on the page.</summary>
        Public Sub AddPanel(panel As Control)
            panel.Dock = DockStyle.Top
            Controls.Add(panel)
            ' Docking fills from the back of the z-order: the newest goes to the front, i.e. to the bottom.
            panel.BringToFront()
        End Sub

    End Class

End Namespace
