Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The document finder (AppForms.DokumentumKereso): the stored documents (Dokumentumok) whose
    ''' title or type holds the text typed, newest first. A double click on a row raises
    ''' <see cref="DokListDoubleClicked"/> with the list as sender; the row's first column is the
    ''' document's ID.
    ''' </summary>
    Public Class DokumentumKereso
        Inherits Form

        ''' <summary>A row of the list was double-clicked (sender: the list).</summary>
        Public Event DokListDoubleClicked As EventHandler

        Private ReadOnly _text As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}

        ''' <summary>An empty finder; typing fills the list.</summary>
        Public Sub New()
            Text = "Dokumentum keresés"
            Size = New Size(700, 450)
            For Each c In {"ID", "Dátum", "Típus", "Cím"}
                _list.Columns.Add(c, If(c = "ID", 60, 180))
            Next
            AddHandler _text.TextChanged, Sub() Search(_text.Text)
            AddHandler _list.DoubleClick, Sub() If _list.SelectedItems.Count > 0 Then RaiseEvent DokListDoubleClicked(_list, EventArgs.Empty)
            Controls.Add(_list)
            Controls.Add(_text)
        End Sub

        ''' <summary>Lists the documents whose title or type holds <paramref name="text"/> (at least 3 characters).</summary>
        Public Sub Search(text As String)
            _list.Items.Clear()
            If If(text, "").Trim().Length < 3 Then Return
            Dim t = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable("SELECT TOP(200) ID, LastUpdated, DocType, Description FROM Dokumentumok WHERE Description LIKE @T OR DocType LIKE @T ORDER BY ID DESC", "@T", $"%{text.Trim()}%")
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                _list.Items.Add(New ListViewItem({Convert.ToString(r(0)), If(IsDBNull(r(1)), "", Convert.ToDateTime(r(1)).ToString("yyyy.MM.dd")), Convert.ToString(r(2)), Convert.ToString(r(3))}))
            Next
        End Sub

    End Class

End Namespace
