Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The full-text finder (AppForms.TeljesKereso): the cards (Kartonok) whose records hold the
    ''' text typed. A double click on a row raises <see cref="ResultListDoubleClicked"/> with the
    ''' list as sender; the row's columns are the card's RecordID (the patient's root for a master
    ''' card), date, patient and kind ("Betegkarton" for the master card).
    ''' </summary>
    Public Class TeljesKereso
        Inherits Form

        ''' <summary>A row of the list was double-clicked (sender: the list).</summary>
        Public Event ResultListDoubleClicked As EventHandler

        Private ReadOnly _text As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}

        ''' <summary>An empty finder; Enter in the text box fills the list.</summary>
        Public Sub New()
            Text = "Szöveges keresés"
            Size = New Size(700, 450)
            For Each c In {"ID", "Dátum", "Beteg", "Típus"}
                _list.Columns.Add(c, If(c = "ID", 60, 180))
            Next
            AddHandler _text.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then Search(_text.Text)
                                      End Sub
            AddHandler _list.DoubleClick, Sub() If _list.SelectedItems.Count > 0 Then RaiseEvent ResultListDoubleClicked(_list, EventArgs.Empty)
            Controls.Add(_list)
            Controls.Add(_text)
        End Sub

        ''' <summary>Lists the cards with a record holding <paramref name="text"/> (at least 3 characters).</summary>
        Public Sub Search(text As String)
            _list.Items.Clear()
            If If(text, "").Trim().Length < 3 Then Return
            Dim t = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(
                "SELECT DISTINCT TOP(200) K.RecordID, K.Root, K.DateOpen, K.Type, P.RecordKey FROM Kartonok K INNER JOIN Data D ON D.ID=K.RecordID OR D.Root=K.RecordID " &
                "LEFT JOIN Data P ON P.Root=K.Root AND P.RecordType='SzemAdatok' WHERE D.XML LIKE @T ORDER BY K.RecordID DESC", "@T", $"%{text.Trim()}%")
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                Dim master = Convert.ToString(r(3)).StartsWith("Törzskarton")
                _list.Items.Add(New ListViewItem({Convert.ToString(If(master, r(1), r(0))), Convert.ToString(r(2)), Convert.ToString(r(4)), If(master, "Betegkarton", Convert.ToString(r(3)))}))
            Next
        End Sub

    End Class

End Namespace
