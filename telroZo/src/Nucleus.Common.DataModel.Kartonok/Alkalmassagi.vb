Imports telroZo.Common.nedForms.Controls

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' An occupational fitness sheet (alkalmassági lap, Kartonok.Type 'Alkalmassagi'): the content of its card window. It is the card record <see cref="ID"/> (0 while it
    ''' is not saved) of the patient <see cref="Root"/>.
    ''' </summary>
    Partial Public Class Alkalmassagi
        Inherits KartonBase

        ''' <summary>The card <paramref name="id"/> of the patient <paramref name="root"/>.</summary>
        Public Sub New(id As Long, root As Long)
            MyBase.New(id, root)
        End Sub

        ''' <summary>The patient's permanent medication.</summary>
        Public ReadOnly Property AllGyogyszerek As New RecordList
        ''' <summary>The documents shown on the sheet.</summary>
        Public ReadOnly Property Dokumentumok As New RecordList

        ''' <summary>The patient's permanent medication into the table (Nothing: the one shown before); <paramref name="refID"/> &gt; 0: as it was on that sheet.</summary>
        Public Sub LoadAllGyogyszerLista(table As nedTableView, Optional refID As Long = 0)
            Dim recs = If(refID > 0,
                KartonData.Gyogyszerek("R.Root=@Root AND R.Type='A' AND R.Status=0 AND (R.FromID IS NULL OR R.FromID<=@Ref) AND (R.ToID IS NULL OR R.ToID>@Ref)", "@Root", Root, "@Ref", refID),
                KartonData.Gyogyszerek("R.Root=@Root AND R.Type='A' AND R.Status=0 AND R.ToID IS NULL", "@Root", Root))
            AllGyogyszerek.Show(recs, table)
        End Sub

        ''' <summary>The patient's documents chosen by <paramref name="filter"/> ("A vizs…" the sheet's, "Minden…" or "" all, else a type) into the table.</summary>
        Public Sub LoadDokumentumok(table As nedTableView, Optional filter As String = "")
            Dokumentumok.Show(KartonData.Dokumentumok(Root, ID, filter), table)
        End Sub

    End Class

End Namespace
