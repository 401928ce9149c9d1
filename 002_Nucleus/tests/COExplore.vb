Imports System.Windows.Forms
Imports Nucleus
Imports telroZo.Nucleus
Imports Xunit
Imports Xunit.Abstractions

Public Class COExplore
    Private ReadOnly out As ITestOutputHelper
    Public Sub New(o As ITestOutputHelper)
        out = o
    End Sub

    <Fact>
    Public Sub Explore()
        Dialogs.Reset()
        Dim co = BeginCO()
        Dim items = Environment.GetEnvironmentVariable("CO_ITEMS").Split(","c)
        For Each it In items
            Dialogs.Reset()
            Dim opened As New List(Of String)
            For k = 1 To 3
                Dialogs.Answer(Sub(f)
                                   opened.Add(f.GetType().FullName & ":" & f.Text)
                                   f.Close()
                               End Sub)
            Next
            Dim before = Application.OpenForms.Cast(Of Form).ToList()
            Try
                Click(co.MainMenu, it)
            Catch ex As Exception
                out.WriteLine($"{it}: EXC {ex}")
            End Try
            Dim after = Application.OpenForms.Cast(Of Form).Where(Function(f) Not before.Contains(f)).ToList()
            out.WriteLine($"{it}: modal={String.Join(" | ", opened)} msgs={String.Join(" | ", Dialogs.Messages)} new={String.Join(" | ", after.Select(Function(f) f.GetType().FullName & ":" & f.Text))}")
            For Each f In after
                f.Close()
            Next
        Next
    End Sub
End Class
