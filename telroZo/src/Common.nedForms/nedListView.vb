Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' The list control of the forms: a details ListView whose rows can be sorted by a click on a
    ''' column header.
    ''' </summary>
    Partial Public Class nedListView
        Inherits ListView

        Private _sortColumn As Integer = -1
        Private _descending As Boolean

        ''' <summary>
        ''' From now on a click on a column header sorts the rows by that column's text, and a
        ''' second click on the same column reverses the order. The ColumnClick event is still
        ''' raised for the window's own handler.
        ''' </summary>
        Public Sub EnableSortOnColumnClick()
            RemoveHandler ColumnClick, AddressOf SortByColumn
            AddHandler ColumnClick, AddressOf SortByColumn
        End Sub

        Private Sub SortByColumn(sender As Object, e As ColumnClickEventArgs)
            _descending = e.Column = _sortColumn AndAlso Not _descending
            _sortColumn = e.Column
            ListViewItemSorter = New ColumnComparer(e.Column, _descending)
            Sort()
        End Sub

        ''' <summary>Compares two rows by the text of one column (culture-aware, ignoring case).</summary>
        Private NotInheritable Class ColumnComparer
            Implements IComparer

            Private ReadOnly _column As Integer
            Private ReadOnly _descending As Boolean

            Public Sub New(column As Integer, descending As Boolean)
                _column = column
                _descending = descending
            End Sub

            Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
                Dim result = String.Compare(CellText(x), CellText(y), StringComparison.CurrentCultureIgnoreCase)
                Return If(_descending, -result, result)
            End Function

            Private Function CellText(item As Object) As String
                Dim li = CType(item, ListViewItem)
                Return If(_column < li.SubItems.Count, li.SubItems(_column).Text, "")
            End Function
        End Class

    End Class

End Namespace
