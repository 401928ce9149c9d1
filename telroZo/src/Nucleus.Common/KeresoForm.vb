Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A finder window: a search text box above a result list whose first column is the ID of
    ''' the row. A double click on a row calls <see cref="RowPicked"/>.
    ''' </summary>
    Public MustInherit Class KeresoForm
        Inherits Form

        ''' <summary>The text searched for.</summary>
        Protected ReadOnly SearchBox As New TextBox With {.Dock = DockStyle.Top}
        ''' <summary>The results.</summary>
        Protected ReadOnly ResultList As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}

        ''' <summary>A finder captioned <paramref name="title"/> with the result columns given (the first, the ID, narrow).</summary>
        Protected Sub New(title As String, ParamArray columns As String())
            Text = title
            Size = New Size(700, 450)
            For Each c In columns
                ResultList.Columns.Add(c, If(c = columns(0), 60, 180))
            Next
            AddHandler ResultList.DoubleClick, Sub() If ResultList.SelectedItems.Count > 0 Then RowPicked()
            Controls.Add(ResultList)
            Controls.Add(SearchBox)
        End Sub

        ''' <summary>A row of the list was double-clicked.</summary>
        Protected MustOverride Sub RowPicked()

        ''' <summary>Shows the rows, each an array of its column texts.</summary>
        Protected Sub ShowRows(rows As IEnumerable(Of String()))
            ResultList.Items.Clear()
            For Each r In rows
                ResultList.Items.Add(New ListViewItem(r))
            Next
        End Sub

    End Class

End Namespace
