Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A sick-leave sheet (táppénzes lap, Kartonok.Type 'TáppénzesLap…', ROOT the patient, ExtraID the carer's root for a child's sheet): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class TappenzLap
        Implements IKarton

        Private _PersonalData As Person

        ''' <summary>The card's record ID (0 = not saved yet).</summary>
        Public Property ID As Long
        ''' <summary>The patient's root ID.</summary>
        Public Property Root As Long

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            Me.ID = id
            Me.Root = root
        End Sub

        ''' <summary>The patient of the card, read on first use; an empty person when the patient has no personal data.</summary>
        Public ReadOnly Property PersonalData As Person Implements IKarton.PersonalData
            Get
                If _PersonalData Is Nothing Then _PersonalData = If(Person.GetPerson(Root, True), New Person())
                Return _PersonalData
            End Get
        End Property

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
        ''' Kartonok row and its Data records. True when it was deleted.
        ''' </summary>
        Public Shared Function Delete(recID As Long) As Boolean
            If recID <= 0 OrElse Not NucleusApplication.ShowYesNoQuestion("Táppénzes lap törlése", "Biztos, hogy törölni akarja a kiválasztott táppénzes lapot?") Then Return False
            Dim client = NucleusApplication.NucleusApp.DBConn.DBClient
            If Not client.RunParametricSql("DELETE FROM Kartonok WHERE RecordID=@ID AND Type LIKE 'TáppénzesLap%'", "@ID", recID) Then Return False
            Return Data.DeleteAll(recID)
        End Function

    End Class

End Namespace
