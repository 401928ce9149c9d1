Imports telroZo.Common

Namespace telroZo.Common.nedForms

    ''' <summary>
    ''' A panel of repeated rows of the same fields (e.g. the family anamnesis: relative,
    ''' disease, remark), shown as an editable grid. When a row is changed the program is told
    ''' (nedEventArgs StructuredDataEvent, sender the panel) so that it stores the rows.
    ''' </summary>
    Partial Public Class nedMultiPanel
        Inherits Panel

        ''' <summary>Receives the panel's StructuredDataEvent.</summary>
        Public Property Callback As EventHandler

        ''' <summary>The rows (one column per field).</summary>
        Public ReadOnly Property Rows As New DataTable("Rows")

        Private ReadOnly _grid As New DataGridView With {.Dock = DockStyle.Fill, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

        ''' <summary>A panel of the fields named.</summary>
        Public Sub New(name As String, ParamArray fields As String())
            Me.Name = name
            For Each f In fields
                Rows.Columns.Add(f, GetType(String))
            Next
            _grid.DataSource = Rows
            AddHandler _grid.CellEndEdit, Sub() Callback?.Invoke(Me, New nedEventArgs(EventTypes.StructuredDataEvent))
            Controls.Add(_grid)
        End Sub

        ''' <summary>The rows as a Data record's XML: &lt;Record&gt;&lt;Row FIELD="value" …/&gt;…&lt;/Record&gt;.</summary>
        Public Function CreateXML() As String
            Return New XElement("Record", Rows.Rows.Cast(Of DataRow)().Select(Function(r) New XElement("Row", Rows.Columns.Cast(Of DataColumn)().Select(Function(c) New XAttribute(c.ColumnName, Convert.ToString(r(c))))))).ToString(SaveOptions.DisableFormatting)
        End Function

        ''' <summary>Shows the rows of a record written by <see cref="CreateXML"/>.</summary>
        Public Sub PopulatePanel(xml As String)
            Rows.Rows.Clear()
            If String.IsNullOrEmpty(xml) Then Return
            For Each row In XElement.Parse(xml).Elements("Row")
                Rows.Rows.Add(Rows.Columns.Cast(Of DataColumn)().Select(Function(c) CObj(If(row.Attribute(c.ColumnName)?.Value, ""))).ToArray())
            Next
        End Sub

    End Class

End Namespace
