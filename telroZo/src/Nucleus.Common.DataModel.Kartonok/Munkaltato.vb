Imports telroZo.Common.nedForms.Controls

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>
    ''' An employer's card (Kartonok.Type 'Munkáltató'): the content of its window. Its records
    ''' hang under the employer's root <see cref="Root"/> (0 for a new employer).
    ''' </summary>
    Partial Public Class Munkaltato

        ''' <summary>The employer's root ID (0 = not saved yet).</summary>
        Public Property Root As Long

        ''' <summary>Whether the root panel changed since the card was last saved.</summary>
        Public Property RootChanged As Boolean

        ''' <summary>The card of the employer <paramref name="root"/>.</summary>
        Public Sub New(root As Long)
            Me.Root = root
        End Sub

        ''' <summary>The employer's documents.</summary>
        Public ReadOnly Property Dokumentumok As New RecordList

        ''' <summary>The employer's documents chosen by <paramref name="filter"/> ("Minden…" or "" all, else a type) into the table.</summary>
        Public Sub LoadDokumentumok(table As nedTableView, Optional filter As String = "")
            Dokumentumok.Show(KartonData.Dokumentumok(Root, 0, filter), table)
            If table IsNot Nothing Then table.Reload = Sub(pick) LoadDokumentumok(table, pick)
        End Sub

        ''' <summary>Notes whether the card's root panel changed (False: its values are being saved).</summary>
        Public Sub RootPanelChanged(changed As Boolean)
            RootChanged = changed
        End Sub

        ''' <summary>A new employer got its root record (the card's record) on its first saving.</summary>
        Public Sub UpdateId(newID As Long)
            Root = newID
        End Sub

        ''' <summary>The employer's card keeps nothing besides its panels.</summary>
        Public Sub SaveAll()
        End Sub

    End Class

End Namespace
