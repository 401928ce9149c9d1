' Looks up a code in the TEÁOR or FEOR table in a modal dialog. The constructor picks the query by
' kind, Fill reruns it on every change of the search text, and Choose stores the picked row's code
' and closes the dialog with OK. ShowDlg clears any earlier result before showing the dialog and
' returns the code only on OK.
Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The search of a code list: TEÁOR (table TEAOR, the branches of the economy) or FEOR
    ''' (table FEOR, the occupations), by code or name. <see cref="ShowDlg"/> gives the chosen code.
    ''' </summary>
    Partial Public Class Kodkereso
        Inherits Form

        Private ReadOnly _search As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        Private ReadOnly _sql As String
        Private _result As String = ""

        ''' <summary>The search of the list <paramref name="kind"/>: "TEÁOR" or "FEOR".</summary>
        Public Sub New(kind As String)
            Text = kind & " kódkereső"
            Size = New Size(640, 480)
            StartPosition = FormStartPosition.CenterParent
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            ' Any kind other than "FEOR" searches the TEÁOR table.
            If kind = "FEOR" Then
                _sql = "SELECT FEOR_KOD, FEOR_NEV FROM FEOR WHERE FEOR_KOD LIKE @S OR FEOR_NEV LIKE @S ORDER BY FEOR_KOD"
            Else
                _sql = "SELECT TEAOR_KOD, TEAOR_NEV FROM TEAOR WHERE TEAOR_KOD LIKE @S OR TEAOR_NEV LIKE @S ORDER BY TEAOR_KOD"
            End If
            _list.Columns.Add("Kód", 90)
            _list.Columns.Add("Megnevezés", 500)
            Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True, .FlowDirection = FlowDirection.RightToLeft}
            Dim ok As New Button With {.Text = "Kiválaszt", .Width = 100}
            Dim cancel As New Button With {.Text = "Mégsem", .Width = 100, .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, Sub() Choose()
            AddHandler _list.ItemActivate, Sub() Choose()
            AddHandler _search.TextChanged, Sub() Fill()
            bottom.Controls.AddRange({cancel, ok})
            CancelButton = cancel
            ' Docking is laid out from the last control added. The buttons take the bottom, the
            ' label the top, the search box sits under the label and the list fills what is left.
            Controls.Add(_list)
            Controls.Add(_search)
            Controls.Add(New Label With {.Text = "Keresés (kód vagy megnevezés részlete):", .Dock = DockStyle.Top, .Height = 20})
            Controls.Add(bottom)
            Fill()
        End Sub

        Private Sub Fill()
            _list.BeginUpdate()
            _list.Items.Clear()
            ' Code and name are both matched anywhere in the text, so "62" becomes "%62%". An
            ' empty search gives "%%", which lists the whole table. Convert.ToString turns a NULL
            ' column into "".
            Dim rows = NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToTable(_sql, "@S", "%" & _search.Text.Trim() & "%")
            If rows IsNot Nothing Then
                For Each r As DataRow In rows.Rows
                    _list.Items.Add(New ListViewItem({Convert.ToString(r(0)), Convert.ToString(r(1))}))
                Next
            End If
            _list.EndUpdate()
        End Sub

        Private Sub Choose()
            If _list.SelectedItems.Count = 0 Then Return
            _result = _list.SelectedItems(0).Text
            ' Setting DialogResult on a modal form closes it, so ShowDialog in ShowDlg returns OK.
            DialogResult = DialogResult.OK
        End Sub

        ''' <summary>Shows the search; the chosen code, "" when cancelled.</summary>
        Public Function ShowDlg() As String
            _result = ""
            ' The Cancel button, Esc or the window's close box give a result other than OK, so ""
            ' comes back even if a row was chosen earlier.
            Return If(ShowDialog() = DialogResult.OK, _result, "")
        End Function

    End Class

End Namespace
