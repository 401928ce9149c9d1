Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' An exam sheet (vizsgálati lap): the content of an exam sheet window. It is the card
    ''' record <see cref="ID"/> (Data.ID, Kartonok.RecordID; 0 while it is not saved) of the
    ''' patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class VizsgalatiLap
        Inherits KartonBase

        ''' <summary>The sheet <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

        ''' <summary>
        ''' The day of the exam on sheet <paramref name="recID"/>: the card's opening date
        ''' (Kartonok.DateOpen, yyyyMMdd). Today for a sheet that is not saved yet or has no date.
        ''' </summary>
        Public Shared Function GetVizsgDate(recID As Long) As Date
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing OrElse recID <= 0 Then Return Today
            Dim v = db.DBClient.RunParametricScalar("SELECT DateOpen FROM Kartonok WHERE RecordID=@ID", "@ID", recID)
            Dim d As Date
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
               Date.TryParseExact(CStr(v).Trim(), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Return Today
        End Function

    End Class

End Namespace
