Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A sick-leave sheet (táppénzes lap, Kartonok.Type 'TáppénzesLap…', ROOT the patient, ExtraID the carer's root for a child's sheet): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class TappenzLap
        Inherits KartonBase

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

        ''' <summary>
        ''' The sick-leave sheets of practice <paramref name="praxis"/> (0 = every practice) for
        ''' the sick-leave log: RecordID, Root, ExtraID, Status, DateOpen and DateClose
        ''' (yyyyMMdd). <paramref name="onlyOpen"/> gives the sheets still open (no DateClose)
        ''' whatever their dates, otherwise the sheets open at any time between
        ''' <paramref name="fromDate"/> and <paramref name="toDate"/>; <paramref name="pid"/> &gt; 0
        ''' keeps the patient's own sheets and those where they are the carer. Oldest first.
        ''' </summary>
        Public Shared Function TPLista(praxis As Integer, onlyOpen As Boolean, fromDate As Date, toDate As Date, pid As Long) As DataTable
            Dim sql = "SELECT RecordID, Root, ExtraID, Status, DateOpen, DateClose FROM Kartonok WHERE Type LIKE 'TáppénzesLap%' AND (@Prx=0 OR Prx=@Prx)" &
                If(onlyOpen, " AND (DateClose IS NULL OR DateClose='')", " AND DateOpen<=@To AND (DateClose IS NULL OR DateClose='' OR DateClose>=@From)") &
                If(pid > 0, " AND (Root=@Pid OR ExtraID=@Pid)", "") & " ORDER BY DateOpen, RecordID"
            Return NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(sql, "@Prx", praxis, "@From", fromDate.ToString("yyyyMMdd"), "@To", toDate.ToString("yyyyMMdd"), "@Pid", pid)
        End Function

        ''' <summary>
        ''' Deletes the sick-leave sheet <paramref name="recID"/> after the user agrees: its
        ''' Kartonok row and its Data records; a sheet whose start is already reported is marked
        ''' for deletion (Status bit 32, T) instead, for the next report. True when it was done.
        ''' </summary>
        Public Shared Function Delete(recID As Long) As Boolean
            If recID <= 0 OrElse Not NucleusApplication.ShowYesNoQuestion("Táppénzes lap törlése", "Biztos, hogy törölni akarja a kiválasztott táppénzes lapot?") Then Return False
            Dim client = NucleusApplication.NucleusApp.DBConn.DBClient
            If client.RunParametricCount("UPDATE Kartonok SET Status=(Status & 143) | 32 WHERE RecordID=@ID AND Type LIKE 'TáppénzesLap%' AND (Status & 1)=1", "@ID", recID) > 0 Then
                NucleusApplication.ShowInfo("Táppénzes lap törlése", "A táppénzes lap már le lett jelentve, ezért törlésre jelöltük: a törlés a következő táppénzes jelentéssel kerül elküldésre.", Nothing)
                Return True
            End If
            If Not client.RunParametricSql("DELETE FROM Kartonok WHERE RecordID=@ID AND Type LIKE 'TáppénzesLap%'", "@ID", recID) Then Return False
            Return Data.DeleteAll(recID)
        End Function

        ''' <summary>
        ''' The patient's sick-leave days in the year of <paramref name="kezdo"/> (both ends
        ''' counted, from 1 January on): those of the other sick-leave sheets of the patient (an open
        ''' one up to today) and of this sheet (<paramref name="tpID"/>) from <paramref name="kezdo"/> to today.
        ''' </summary>
        Public Shared Function CalcTPEv(root As Long, tpID As Long, kezdo As Date) As Integer
            Dim jan1 As New Date(kezdo.Year, 1, 1), dec31 As New Date(kezdo.Year, 12, 31)
            Dim napok = Function(a As Date, b As Date) As Integer
                            If a < jan1 Then a = jan1
                            If b > dec31 Then b = dec31
                            Return If(b < a, 0, CInt((b - a).TotalDays) + 1)
                        End Function
            Dim total = napok(kezdo, Today)
            Dim dt = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT DateOpen, DateClose FROM Kartonok WHERE Root=@Root AND Type LIKE 'TáppénzesLap%' AND RecordID<>@ID AND DateOpen<=@Last AND (DateClose IS NULL OR DateClose='' OR DateClose>=@First)",
                "@Root", root, "@ID", tpID, "@First", jan1.ToString("yyyyMMdd"), "@Last", dec31.ToString("yyyyMMdd"))
            If dt Is Nothing Then Return total
            For Each r As DataRow In dt.Rows
                Dim a, b As Date
                If Not Date.TryParseExact(CStr(r(0)).Trim(), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, a) Then Continue For
                If IsDBNull(r(1)) OrElse Not Date.TryParseExact(CStr(r(1)).Trim(), "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, b) Then b = Today
                total += napok(a, b)
            Next
            Return total
        End Function

    End Class

End Namespace
