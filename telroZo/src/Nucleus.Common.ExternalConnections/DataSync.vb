Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' Synchronises this practice with the main system (GP menu SYNC, enabled when Config
    ''' "MainSystem" is set). "MainSystem" names the main system's Nucleus database as TKAtvetel
    ''' opens it: "server|database" (as DBInst) or a database file. The patients of this practice
    ''' there (the roots of its master cards, Kartonok 'Törzsk…' rows with Prx = the user's
    ''' practice) that this database lacks are copied here through the master card import; the
    ''' practice's patients here that the main system lacks are listed, since the import writes
    ''' only into this database.
    ''' </summary>
    Public Class DataSync
        Inherits Form

        Private Const PraxisPatients As String = "SELECT DISTINCT Root FROM Kartonok WHERE Prx=@Prx AND Type LIKE 'Törzsk%'"
        Private ReadOnly _Log As TextBox

        ''' <summary>The synchronisation window.</summary>
        Public Sub New()
            Dim start As New Button With {.Text = "Szinkronizálás indítása", .AutoSize = True}
            AddHandler start.Click, AddressOf Sync
            _Log = LogLayout(Me, "Szinkronizálás a fő rendszerrel", start)
        End Sub

        Private Sub Sync(sender As Object, e As EventArgs)
            Dim app = NucleusApplication.NucleusApp
            AddLog(_Log, "Kapcsolódás a fő rendszerhez ...")
            Using src = OpenDatabase(app.DBConn.GetConfig("MainSystem"), _Log, "A fő rendszer nem érhető el: ")
                If src Is Nothing Then Return
                Cursor = Cursors.WaitCursor
                Dim prx = app.LoggedInUser.Praxis
                Dim n = TakeOverAll(src, src.RunSqlToList(PraxisPatients, "@Prx", prx).Select(Function(s) CLng(s)), _Log)
                Dim hianyzik = 0
                For Each root In app.DBConn.DBClient.RunSqlToList(PraxisPatients, "@Prx", prx).Select(Function(s) CLng(s))
                    Dim p = Person.GetPerson(app.DBConn.DBClient, root)
                    If p Is Nothing OrElse FindPatient(src, p) > 0 Then Continue For
                    hianyzik += 1
                    AddLog(_Log, $"{p.CsaladiNev} {p.KeresztNev} ({p.TAJ}): a fő rendszerben nem szerepel.")
                Next
                Cursor = Cursors.Default
                AddLog(_Log, $"Kész. Átvett páciensek: {n}, a fő rendszerből hiányzó páciensek: {hianyzik}.")
            End Using
        End Sub

    End Class

End Namespace
