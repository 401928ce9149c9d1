Namespace telroZo.Nucleus.Common.Custom_Controls

    ''' <summary>
    ''' A plain pick list under a title for a text field of a report document: a double click or
    ''' Enter writes the picked line into the field (the document's SetTextField) and closes the popup.
    ''' </summary>
    Partial Public Class SimpleList
        Inherits UserControl

        Private ReadOnly _target As Object
        Private ReadOnly _field As String
        Private ReadOnly _list As New ListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}

        ''' <summary>A list for the document's selected field.</summary>
        ''' <param name="width">The popup's width.</param>
        ''' <param name="target">The report document (its SelectedFieldName is the field written).</param>
        ''' <param name="title">The title above the list.</param>
        ''' <param name="items">The lines to pick from.</param>
        Public Sub New(width As Integer, target As Control, title As String, items As List(Of String))
            Me.New(target, CStr(CType(target, Object).SelectedFieldName), title, items, width)
        End Sub

        ''' <summary>A list of the first column of a query's rows for a field of the document.</summary>
        ''' <param name="target">The report document.</param>
        ''' <param name="fieldName">The field written.</param>
        ''' <param name="title">The title above the list.</param>
        ''' <param name="sql">The query giving the lines.</param>
        Public Sub New(target As Control, fieldName As String, title As String, sql As String)
            Me.New(target, fieldName, title, NucleusApplication.NucleusApp.DBConn?.RunSqlToList(sql), 300)
        End Sub

        Private Sub New(target As Control, fieldName As String, title As String, items As List(Of String), width As Integer)
            _target = target
            _field = fieldName
            Size = New Size(Math.Max(150, width), 240)
            Controls.Add(_list)
            Controls.Add(New Label With {.Text = If(title, ""), .Dock = DockStyle.Top, .Height = 20, .Font = New Font(Font, FontStyle.Bold)})
            If items IsNot Nothing Then _list.Items.AddRange(items.Cast(Of Object)().ToArray())
            If _list.Items.Count > 0 Then _list.SelectedIndex = 0
            AddHandler _list.DoubleClick, Sub() Pick()
            AddHandler _list.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then Pick()
                                          If e.KeyCode = Keys.Escape Then FieldHistoryCtl.ClosePopup(Me)
                                      End Sub
            ActiveControl = _list
        End Sub

        Private Sub Pick()
            If _list.SelectedIndex < 0 OrElse _target Is Nothing Then Return
            _target.SetTextField(_field, CStr(_list.SelectedItem))
            FieldHistoryCtl.ClosePopup(Me)
        End Sub

    End Class

End Namespace
