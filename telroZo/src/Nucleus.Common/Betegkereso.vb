Imports System.Globalization

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The patient search window, kept in NucleusApp.AppForms.BetegKereso and shown again for each
    ''' search. It lists the patients (personal-data records with their TAJ and record card) at each
    ''' search, filters them as the user types, and returns the Root ID of the chosen one (on-call: the ID of
    ''' the personal-data record).
    ''' </summary>
    Public Class Betegkereso
        Inherits Form

        ''' <summary>Raised after the search closes with the "Új beteg" button.</summary>
        Public Event NewPatient As EventHandler

        ''' <summary>The employer (CO) whose employees are listed; 0 lists everybody.</summary>
        Public Property SetID As Long

        Private Class Beteg
            Public Root As Long
            Public Nev As String
            Public TAJ As String
            Public Lezart As Boolean
            Public Munkaltatok As List(Of Long)
            Public Kereses As String
        End Class

        Private _betegek As List(Of Beteg)
        Private _newRequested As Boolean
        Private ReadOnly _query As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _closed As New CheckBox With {.Text = "Lezárt (kijelentett) kartonok is", .Dock = DockStyle.Top}
        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        Private ReadOnly _ok As New Button With {.Text = "Kiválaszt", .DialogResult = DialogResult.OK}
        Private ReadOnly _new As New Button With {.Text = "Új beteg"}
        Private ReadOnly _cancel As New Button With {.Text = "Mégsem", .DialogResult = DialogResult.Cancel}

        ''' <summary>Builds the window; the list is read at each search.</summary>
        Public Sub New()
            Text = "Beteg keresés"
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(560, 420)
            MinimizeBox = False
            ShowInTaskbar = False
            KeyPreview = True
            _list.Columns.Add("Név (szül. dátum)", 330)
            _list.Columns.Add("TAJ", 110)
            _list.Columns.Add("Állapot", 80)
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 36}
            buttons.Controls.AddRange({_cancel, _ok, _new})
            ' Docking goes from the last control added: the label on top, then the query, the check box.
            Controls.AddRange(New Control() {_list, buttons, _closed, _query, New Label With {.Text = "Név, születési dátum vagy TAJ szám:", .Dock = DockStyle.Top, .Height = 18}})
            AcceptButton = _ok
            CancelButton = _cancel
            AddHandler _query.TextChanged, Sub() Fill()
            AddHandler _closed.CheckedChanged, Sub() Fill()
            AddHandler _list.DoubleClick, Sub() If _list.SelectedItems.Count > 0 Then DialogResult = DialogResult.OK
            AddHandler _new.Click, Sub()
                                       _newRequested = True
                                       DialogResult = DialogResult.Cancel
                                   End Sub
            AddHandler _query.KeyDown, Sub(s, e)
                                           If e.KeyCode = Keys.Down AndAlso _list.Items.Count > 0 Then _list.Focus() : _list.Items(0).Selected = True
                                       End Sub
        End Sub

        ''' <summary>
        ''' Shows the search and returns the Root ID of the chosen patient, 0 when none was chosen.
        ''' keepOpen ticks "closed cards too", so deregistered patients are listed; allowNew shows
        ''' the "Új beteg" button, which closes the search and raises <see cref="NewPatient"/>.
        ''' </summary>
        Public Function ShowDlg(Optional keepOpen As Boolean = False, Optional allowNew As Boolean = False) As Long
            LoadBetegek()
            _newRequested = False
            _new.Visible = allowNew
            _query.Text = ""
            _closed.Checked = keepOpen
            Fill()
            ActiveControl = _query
            Dim res = ShowDialog()
            If _newRequested Then RaiseEvent NewPatient(Me, EventArgs.Empty)
            If res <> DialogResult.OK OrElse _list.SelectedItems.Count = 0 Then Return 0
            Return CLng(_list.SelectedItems(0).Tag)
        End Function

        ''' <summary>Drops the patient list so that the next search reads it again (after new or merged patients).</summary>
        Public Sub ResetLists()
            _betegek = Nothing
        End Sub

        Private Sub LoadBetegek()
            _betegek = New List(Of Beteg)
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing Then Return
            ' The on-call service keeps a patient as a personal-data record of a visit (TAJ.Root and the
            ' sheets' ExtraID point at it), so it lists and returns those records.
            Dim ugy = NucleusApplication.NucleusApp.FrontEnd = NucleusApplication.FE.UGY
            Dim key = If(ugy, "D.ID", "D.Root")
            Dim dt As DataTable = db.RunSqlToTable(
                $"SELECT {key}, D.RecordKey, T.TAJ, K.ExtraID, K.DateClose FROM Data D LEFT JOIN TAJ T ON T.Root={key} " &
                "LEFT JOIN Kartonok K ON K.Root=D.Root AND K.Type LIKE 'Törzskarton%' WHERE D.RecordType='SzemAdatok'" &
                If(ugy, " AND D.ID IN (SELECT ABS(ExtraID) FROM Kartonok)", "") & " ORDER BY D.RecordKey")
            If dt Is Nothing Then Return
            ' One entry per patient; closed only when every record card of the patient is closed
            ' (a patient without a card counts as open).
            For Each g In dt.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r(0))).GroupBy(Function(r) CLng(r(0)))
                Dim rows = g.ToList()
                Dim b As New Beteg With {
                    .Root = g.Key,
                    .Nev = String.Format("{0}", rows(0)(1)),
                    .TAJ = rows.Select(Function(r) String.Format("{0}", r(2))).FirstOrDefault(Function(t) t <> ""),
                    .Lezart = rows.All(Function(r) Not IsDBNull(r(4))),
                    .Munkaltatok = rows.Where(Function(r) Not IsDBNull(r(3))).Select(Function(r) CLng(r(3))).ToList()}
                b.TAJ = If(b.TAJ, "")
                b.Kereses = $"{b.Nev} {b.TAJ} {b.TAJ.Replace(" ", "")}"
                _betegek.Add(b)
            Next
        End Sub

        Private Sub Fill()
            If _betegek Is Nothing Then Return
            _list.BeginUpdate()
            _list.Items.Clear()
            For Each b In _betegek.Where(Function(x) (_closed.Checked OrElse Not x.Lezart) AndAlso (SetID = 0 OrElse x.Munkaltatok.Contains(SetID)) AndAlso Matches(x.Kereses, _query.Text)).Take(500)
                _list.Items.Add(New ListViewItem({b.Nev, b.TAJ, If(b.Lezart, "Lezárt", "")}) With {.Tag = b.Root})
            Next
            If _list.Items.Count > 0 Then _list.Items(0).Selected = True
            _list.EndUpdate()
        End Sub

        ''' <summary>
        ''' True when every word of the query occurs in the text, in any order, without regard to
        ''' case and accents ("kovacs 1960" finds "Kovács János (1960.01.02)").
        ''' </summary>
        Public Shared Function Matches(text As String, query As String) As Boolean
            Dim t = Plain(text)
            Return Plain(query).Split({" "c}, StringSplitOptions.RemoveEmptyEntries).All(Function(w) t.Contains(w))
        End Function

        Private Shared Function Plain(s As String) As String
            Dim d = If(s, "").Normalize(System.Text.NormalizationForm.FormD)
            Return New String(d.Where(Function(c) CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark).ToArray()).ToLowerInvariant()
        End Function

    End Class

End Namespace
