Imports System.ComponentModel

Namespace telroZo.Common.nedForms.UI

    ''' <summary>
    ''' The forms' styled text box (border, watermark): a mandatory box shows its colour while
    ''' empty, and a mask refuses the characters it does not allow.
    ''' </summary>
    Partial Public Class TextBox
        Inherits DevComponents.DotNetBar.Controls.TextBoxX

        Private _mandatory As Boolean
        Private _mask As String = ""

        ''' <summary>The colour of a mandatory box while it is empty.</summary>
        Private Shared ReadOnly MandatoryColor As Color = Color.FromArgb(255, 255, 225)

        ''' <summary>The box's value (its text).</summary>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
        Public Property Value As String
            Get
                Return Text
            End Get
            Set(v As String)
                Text = If(v, "")
            End Set
        End Property

        ''' <summary>A value must be entered: the empty box is shown in the mandatory colour.</summary>
        Public Property Mandatory As Boolean
            Get
                Return _mandatory
            End Get
            Set(v As Boolean)
                _mandatory = v
                ShowMandatory()
            End Set
        End Property

        ''' <summary>A MaskedTextBox mask the typed text must fit ("" = any text).</summary>
        Public Property Mask As String
            Get
                Return _mask
            End Get
            Set(v As String)
                _mask = If(v, "")
            End Set
        End Property

        Private Sub ShowMandatory()
            BackColor = If(_mandatory AndAlso Text.Trim() = "", MandatoryColor, SystemColors.Window)
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            ShowMandatory()
            MyBase.OnTextChanged(e)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            If _mask <> "" AndAlso Not Char.IsControl(e.KeyChar) Then
                Dim p As New MaskedTextProvider(_mask)
                Dim wanted = Text.Remove(SelectionStart, SelectionLength).Insert(SelectionStart, e.KeyChar)
                Dim hint As Integer, result As MaskedTextResultHint
                If Not p.Set(wanted, hint, result) Then e.Handled = True
            End If
            MyBase.OnKeyPress(e)
        End Sub

    End Class

End Namespace
