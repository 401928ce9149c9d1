Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The document finder (AppForms.DokumentumKereso): the stored documents (Dokumentumok) whose
    ''' title or type holds the text typed, newest first. A double click on a row raises
    ''' <see cref="DokListDoubleClicked"/> with the list as sender; the row's first column is the
    ''' document's ID.
    ''' </summary>
    Public Class DokumentumKereso
        Inherits KeresoForm

        ''' <summary>A row of the list was double-clicked (sender: the list).</summary>
        Public Event DokListDoubleClicked As EventHandler

        ''' <summary>An empty finder; typing fills the list.</summary>
        Public Sub New()
            MyBase.New("Dokumentum keresés", "ID", "Dátum", "Típus", "Cím")
            AddHandler SearchBox.TextChanged, Sub() Search(SearchBox.Text)
        End Sub

        Protected Overrides Sub RowPicked()
            RaiseEvent DokListDoubleClicked(ResultList, EventArgs.Empty)
        End Sub

        ''' <summary>Lists the documents whose title or type holds <paramref name="text"/> (at least 3 characters).</summary>
        Public Sub Search(text As String)
            ResultList.Items.Clear()
            If If(text, "").Trim().Length < 3 Then Return
            Dim t = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable("SELECT TOP(200) ID, LastUpdated, DocType, Description FROM Dokumentumok WHERE Description LIKE @T OR DocType LIKE @T ORDER BY ID DESC", "@T", $"%{text.Trim()}%")
            If t Is Nothing Then Return
            ShowRows(t.Rows.Cast(Of DataRow)().Select(Function(r) {Convert.ToString(r(0)), If(IsDBNull(r(1)), "", Convert.ToDateTime(r(1)).ToString("yyyy.MM.dd")), Convert.ToString(r(2)), Convert.ToString(r(3))}))
        End Sub

    End Class

End Namespace
