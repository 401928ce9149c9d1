' Stand-in for DevComponents DotNetBar: the controls of DevComponents.DotNetBar.Controls, on the nearest WinForms control.
Namespace DevComponents.DotNetBar.Controls

    ''' <summary>A data grid view.</summary>
    Public Class DataGridViewX
        Inherits DataGridView
    End Class

    ''' <summary>A text box with the border and watermark settings that the designers set (kept, not drawn).</summary>
    Public Class TextBoxX
        Inherits TextBox

        ''' <summary>The border style.</summary>
        Public ReadOnly Property Border As New ElementStyle()
        ''' <summary>The hint shown in an empty box.</summary>
        Public Property WatermarkText As String = ""
        ''' <summary>Whether Enter is swallowed without a beep.</summary>
        Public Property PreventEnterBeep As Boolean

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            If PreventEnterBeep AndAlso e.KeyChar = ControlChars.Cr AndAlso Not Multiline Then e.Handled = True
            MyBase.OnKeyPress(e)
        End Sub
    End Class
End Namespace
