Imports System.Drawing
Imports System.Windows.Forms
Imports telroZo.Nucleus.Common.DataModel.Kartonok
Imports Xunit

''' <summary>The exam sheet's vital signs coloured as they are typed.</summary>
Public Class Misc4Tests

    <Fact>
    Public Sub VitalSignsAreColouredOutOfRange()
        Dim check = Sub(handler As Action(Of Control), text As String, expected As Color)
                        Using box As New TextBox With {.Text = text, .BackColor = Color.Red}
                            handler(box)
                            Assert.Equal(expected.ToArgb(), box.BackColor.ToArgb())
                        End Using
                    End Sub
        ' Temperature in whole degrees after rounding: 37,4 stays white, 37,6 is yellow, 38,6 red.
        check(AddressOf Formatting.LazChanged, "37,4", Color.White)
        check(AddressOf Formatting.LazChanged, "37,6", Color.Yellow)
        check(AddressOf Formatting.LazChanged, "38,6", Color.Red)
        check(AddressOf Formatting.VernyomasChanged, "120/095Hgmm", Color.Yellow)
        check(AddressOf Formatting.PulzusChanged, "055/min", Color.Red)
        check(AddressOf Formatting.VercChanged, "07,2mmol/l", Color.Yellow)
        check(AddressOf Formatting.VercChanged, "03,1mmol/l", Color.Red)
        check(AddressOf Formatting.OxsChanged, "96%", Color.White)
        check(AddressOf Formatting.OxsChanged, "89%", Color.Red)
        ' A field still holding the mask's blanks has no value and is reset to white.
        check(AddressOf Formatting.PulzusChanged, "___", Color.White)
    End Sub

End Class
