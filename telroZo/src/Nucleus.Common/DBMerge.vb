Imports telroZo.Nucleus.Common.ExternalConnections

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Merges another Nucleus database into this one (settings, "Adatmigráció"): the database is
    ''' given as TKAtvetel opens it, a database file or "server|database"; every patient of it
    ''' (CO: with the employers) that this database lacks is copied here through the master card
    ''' import, so the merge takes the master card data (the patient's records, cards and TAJ
    ''' rows), as the card export does.
    ''' </summary>
    Public Class DBMerge
        Inherits Form

        Private ReadOnly _Source As New TextBox With {.Width = 360}
        Private ReadOnly _Log As TextBox

        ''' <summary>The merge window.</summary>
        Public Sub New()
            Dim browse As New Button With {.Text = "...", .Width = 30}
            Dim start As New Button With {.Text = "Összefésülés indítása", .AutoSize = True}
            AddHandler browse.Click, AddressOf Browse_Click
            AddHandler start.Click, AddressOf Merge
            _Log = LogLayout(Me, "Adatbázisok összefésülése", New Label With {.Text = "Adatbázis:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, _Source, browse, start)
        End Sub

        Private Sub Browse_Click(sender As Object, e As EventArgs)
            Dim file = ChooseDatabase(Me, "Az átvett adatbázis")
            If file IsNot Nothing Then _Source.Text = file
        End Sub

        Private Sub Merge(sender As Object, e As EventArgs)
            Using src = OpenDatabase(_Source.Text, _Log, "Az adatbázis nem nyitható meg: ")
                If src Is Nothing Then Return
                If Not NucleusApplication.ShowYesNoQuestion(Text, "A megadott adatbázis páciensei, akik ebben az adatbázisban nem szerepelnek, átkerülnek ide.<br/>Indulhat az összefésülés?", Me) Then Return
                Cursor = Cursors.WaitCursor
                Dim n = TakeOverAll(src, AllPatients(src), _Log)
                Cursor = Cursors.Default
                AddLog(_Log, $"Kész. Átvett páciensek: {n}.")
            End Using
        End Sub

    End Class

End Namespace
