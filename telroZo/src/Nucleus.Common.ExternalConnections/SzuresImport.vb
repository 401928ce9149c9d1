Imports telroZo.DBConn

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' MD "Szűrések importálása": takes over the complex screenings (cards of Kartonok Type
    ''' 'SZURES1') recorded in another Nucleus database file, e.g. at an outside screening site.
    ''' The screened patient is found here (TKAtvetel.FindPatient) or copied through the master
    ''' card import, which brings the patient's screenings along; otherwise the screening's Data
    ''' rows (the card record and the records under it, Root = the card: SUMMARY …) get new IDs,
    ''' their Root/Parent links follow (the patient's root becomes
    ''' the local one, a link outside the screening 0), and the Kartonok row is added for the new
    ''' IDs, each screening in one transaction. A screening of the patient on the same day
    ''' (DateOpen) already here is skipped.
    ''' </summary>
    Public Class SzuresImport
        Inherits Form

        Private ReadOnly _Log As TextBox

        ''' <summary>The import window.</summary>
        Public Sub New()
            Dim open As New Button With {.Text = "Adatbázis fájl kiválasztása...", .AutoSize = True}
            AddHandler open.Click, AddressOf Import
            _Log = LogLayout(Me, "Szűrések importálása", open)
        End Sub

        Private Sub Import(sender As Object, e As EventArgs)
            Dim file = ChooseDatabase(Me, "A szűréseket tartalmazó adatbázis")
            If file Is Nothing Then Return
            Using src = OpenDatabase(file, _Log, "Az adatbázis nem nyitható meg: ")
                If src Is Nothing Then Return
                Dim cards = src.RunSqlToTable("SELECT RecordID, Root, Status, DateOpen, DateClose, DateMod, ExtraID, Prx FROM Kartonok WHERE Type='SZURES1' ORDER BY RecordID")
                If cards Is Nothing Then
                    AddLog(_Log, "Az adatbázisban nincs szűrés.")
                    Return
                End If
                Cursor = Cursors.WaitCursor
                Dim employers = EmployerMap(src)
                Dim n = 0
                Dim fresh As New HashSet(Of Long)
                For Each c As DataRow In cards.Rows
                    Dim p = DataModel.Person.GetPerson(src, Convert.ToInt64(c("Root")))
                    Dim nev = If(p Is Nothing, $"#{c("Root")}", $"{p.CsaladiNev} {p.KeresztNev} ({p.TAJ})") & $", {c("DateOpen")}"
                    Dim isNew As Boolean
                    Dim root = TakeOver(src, Convert.ToInt64(c("Root")), employers, isNew)
                    If isNew Then fresh.Add(root)
                    If root <= 0 Then
                        AddLog(_Log, nev & ": a páciens nem vehető át, kihagyva.")
                    ElseIf fresh.Contains(root) Then
                        ' A patient copied in this run brought the screening along with its cards.
                        n += 1
                        AddLog(_Log, nev & ": átvéve (új páciens).")
                    ElseIf NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricScalar("SELECT 1 FROM Kartonok WHERE Type='SZURES1' AND Root=@R AND DateOpen=@D", "@R", root, "@D", c("DateOpen")) IsNot Nothing Then
                        AddLog(_Log, nev & ": már szerepel, kihagyva.")
                    ElseIf CopyCard(src, c, root) Then
                        n += 1
                        AddLog(_Log, nev & If(isNew, ": átvéve (új páciens).", ": átvéve."))
                    Else
                        AddLog(_Log, nev & ": az átvétel nem sikerült.")
                    End If
                Next
                Cursor = Cursors.Default
                AddLog(_Log, $"Kész. Átvett szűrések: {n} / {cards.Rows.Count}.")
            End Using
        End Sub

        ''' <summary>Copies the screening card <paramref name="card"/> to the local patient <paramref name="root"/>.</summary>
        Private Shared Function CopyCard(src As DBClient, card As DataRow, root As Long) As Boolean
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim cardID = Convert.ToInt64(card("RecordID")), oldRoot = Convert.ToInt64(card("Root"))
            Dim rows = src.RunSqlToTable("SELECT ID, RecordType, Version, RecordKey, Root, Parent, XML FROM Data WHERE ID=@C OR Root=@C ORDER BY ID", "@C", cardID)
            If rows Is Nothing Then Return False
            Dim ids As New Dictionary(Of Long, Long)
            Dim map = Function(v As Object) As Long
                          If IsDBNull(v) Then Return 0
                          Dim old = Convert.ToInt64(v), n As Long
                          Return If(ids.TryGetValue(old, n), n, If(old = oldRoot, root, 0L))
                      End Function
            db.BeginTransaction()
            Dim ok = True
            For Each r As DataRow In rows.Rows
                Dim id = db.RunSqlAddRecord(CStr(r("RecordType")), If(IsDBNull(r("Version")), 1, Convert.ToInt32(r("Version"))), If(IsDBNull(r("RecordKey")), "", CStr(r("RecordKey"))),
                                            0, 0, If(IsDBNull(r("XML")), "", CStr(r("XML"))))
                If id <= 0 Then ok = False : Exit For
                ids(Convert.ToInt64(r("ID"))) = id
            Next
            If ok AndAlso ids.ContainsKey(cardID) Then
                For Each r As DataRow In rows.Rows
                    ok = ok AndAlso db.RunParametricSql("UPDATE Data SET Root=@Root, Parent=@Parent WHERE ID=@ID", "@Root", map(r("Root")), "@Parent", map(r("Parent")), "@ID", ids(Convert.ToInt64(r("ID"))))
                Next
                ok = ok AndAlso db.RunParametricSql("INSERT INTO Kartonok (RecordID, Root, Type, Status, DateOpen, DateClose, DateMod, ExtraID, Prx) VALUES (@ID, @Root, 'SZURES1', @Status, @DateOpen, @DateClose, @DateMod, @ExtraID, @Prx)",
                                                    "@ID", ids(cardID), "@Root", root, "@Status", card("Status"), "@DateOpen", card("DateOpen"), "@DateClose", card("DateClose"),
                                                    "@DateMod", card("DateMod"), "@ExtraID", card("ExtraID"), "@Prx", card("Prx"))
            Else
                ok = False
            End If
            If ok Then db.CommitTransaction() Else db.RollbackTransaction()
            Return ok
        End Function

    End Class

End Namespace
