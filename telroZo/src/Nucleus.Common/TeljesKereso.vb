Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The full-text finder (AppForms.TeljesKereso): the cards (Kartonok) whose records hold the
    ''' text typed. A double click on a row raises <see cref="ResultListDoubleClicked"/> with the
    ''' list as sender; the row's columns are the card's RecordID (the patient's root for a master
    ''' card), date, patient and kind ("Betegkarton" for the master card).
    ''' </summary>
    Public Class TeljesKereso
        Inherits KeresoForm

        ''' <summary>A row of the list was double-clicked (sender: the list).</summary>
        Public Event ResultListDoubleClicked As EventHandler

        ''' <summary>An empty finder; Enter in the text box fills the list.</summary>
        Public Sub New()
            MyBase.New("Szöveges keresés", "ID", "Dátum", "Beteg", "Típus")
            AddHandler SearchBox.KeyDown, Sub(s, e)
                                              If e.KeyCode = Keys.Enter Then Search(SearchBox.Text)
                                          End Sub
        End Sub

        Protected Overrides Sub RowPicked()
            RaiseEvent ResultListDoubleClicked(ResultList, EventArgs.Empty)
        End Sub

        ''' <summary>Lists the cards with a record holding <paramref name="text"/> (at least 3 characters).</summary>
        Public Sub Search(text As String)
            ResultList.Items.Clear()
            If If(text, "").Trim().Length < 3 Then Return
            Dim t = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT DISTINCT TOP(200) K.RecordID, K.Root, K.DateOpen, K.Type, P.RecordKey FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID OR D.Root=K.RecordID " &
                "LEFT JOIN Data P ON P.Root=K.Root AND P.RecordType='SzemAdatok' WHERE D.XML LIKE @T ORDER BY K.RecordID DESC", "@T", $"%{text.Trim()}%")
            If t Is Nothing Then Return
            ShowRows(t.Rows.Cast(Of DataRow)().Select(Function(r)
                                                          Dim master = Convert.ToString(r(3)).StartsWith("Törzskarton")
                                                          Return {Convert.ToString(If(master, r(1), r(0))), Convert.ToString(r(2)), Convert.ToString(r(4)), If(master, "Betegkarton", Convert.ToString(r(3)))}
                                                      End Function))
        End Sub

    End Class

End Namespace
