Imports System.IO

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The patient identification label of a Dymo label printer, printed through the system's
    ''' printing like <see cref="Etikett"/>; its layout (the Config row IDLabel) is the path of a
    ''' label template file or the template's XML itself.
    ''' </summary>
    Partial Public Class DymoLabel
        Inherits Etikett

        ''' <summary>A label for the printer <paramref name="printer"/> with the layout <paramref name="layout"/> (a file path or XML).</summary>
        Public Sub New(printer As String, layout As String)
            MyBase.New(printer, ReadLayout(layout))
        End Sub

        Private Shared Function ReadLayout(layout As String) As String
            layout = If(layout, "").Trim()
            If layout <> "" AndAlso Not layout.StartsWith("<") AndAlso File.Exists(layout) Then Return File.ReadAllText(layout)
            Return layout
        End Function

        ''' <summary>Prints <paramref name="quantity"/> labels from the paper source (roll) <paramref name="tray"/> of the printer.</summary>
        Public Overloads Sub Print(quantity As Integer, tray As Integer, values As String())
            Me.Tray = tray
            Print(quantity, values)
        End Sub

    End Class

End Namespace
