Imports telroZo.Common.Models
Imports telroZo.Common.nedForms.Controls

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' A list of records of a card (allergies, diseases, drugs, vaccinations …) and the table
    ''' that shows it. The table keeps the same list: records added to <see cref="Records"/> show
    ''' after the table's RefreshTable.
    ''' </summary>
    Public Class RecordList

        ''' <summary>The records.</summary>
        Public ReadOnly Property Records As New List(Of RecordView)

        ''' <summary>The table showing the records (the last one given to <see cref="Show"/>).</summary>
        Public Property Table As nedTableView

        ''' <summary>
        ''' Takes <paramref name="recs"/> as the records and shows them in <paramref name="view"/>
        ''' (Nothing: in the table shown before, if any).
        ''' </summary>
        Public Sub Show(recs As IEnumerable(Of RecordView), view As nedTableView)
            Records.Clear()
            Records.AddRange(recs)
            If view IsNot Nothing Then Table = view
            If Table IsNot Nothing Then Table.Rows = Records
        End Sub

    End Class

End Namespace
