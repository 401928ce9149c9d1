Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The prescription window: shows and edits one <see cref="nedRecept"/>. F2 in the TTT field
    ''' raises <see cref="GYSZ_FKeyPressed"/> (the drug finder), F1/F2 in the BNO field
    ''' <see cref="BNO_F1Pressed"/>/<see cref="BNO_F2Pressed"/>; the save button writes the fields
    ''' back into <see cref="Recept"/> and raises <see cref="Save"/> with itself as sender.
    ''' </summary>
    Partial Public Class nedReceptForm
        Inherits Form

        ''' <summary>F2 was pressed in the drug (TTT) field.</summary>
        Public Event GYSZ_FKeyPressed(sender As Object, e As KeyEventArgs)
        ''' <summary>F1 was pressed in the BNO field.</summary>
        Public Event BNO_F1Pressed(sender As Object, e As KeyEventArgs)
        ''' <summary>F2 was pressed in the BNO field.</summary>
        Public Event BNO_F2Pressed(sender As Object, e As KeyEventArgs)
        ''' <summary>The prescription is to be saved (sender: the save button of this window).</summary>
        Public Event Save(sender As Object, e As EventArgs)

        ''' <summary>The prescription shown.</summary>
        Public ReadOnly Property Recept As nedRecept
        ''' <summary>The sheet the window was opened from (Nothing = none).</summary>
        Public ReadOnly Property Caller As nedForm
        ''' <summary>The prescription may be edited (not printed or sent yet).</summary>
        Public ReadOnly Property Editable As Boolean

        Private ReadOnly _Fields As New Dictionary(Of String, TextBox)
        Private ReadOnly _Helyett As New CheckBox With {.Text = "Helyette nem adható", .AutoSize = True}
        Private ReadOnly _Kgy As New CheckBox With {.Text = "Közgyógyellátás", .AutoSize = True}
        Private ReadOnly _Warn As New Label With {.ForeColor = Color.Red, .AutoSize = False, .Dock = DockStyle.Bottom, .Height = 36}
        Private ReadOnly _BSave As New Button With {.Text = "Mentés", .Width = 100}
        Private ReadOnly _BClose As New Button With {.Text = "Bezárás", .Width = 100, .DialogResult = DialogResult.Cancel}
        ' A magistral: a saved preparation (Magisztrális of SzotarTable, where the front-ends' SaveMagisztr compares) and its composition (MAGISTR, RTF), the RTF loaded kept while its text is unchanged.
        Private ReadOnly _Magi As New ComboBox With {.Name = "MAGISZT_SABLON", .DropDownStyle = ComboBoxStyle.DropDownList}
        Private ReadOnly _Magistr As New RichTextBox With {.Name = "MAGISTR"}
        Private _MagiRtf As String = "", _MagiText As String = ""

        Private Shared ReadOnly Layout As String(,) = {
            {"TTT", "TTT kód"}, {"GYOGYSZER_NEV", "Gyógyszer"}, {"KISZERELES", "Kiszerelés"}, {"MAGISZT_NEV", "Magisztrális"},
            {"MENNYISEG", "Mennyiség"}, {"DOZIS", "Adagolás"}, {"NAPI_MENNY", "Napi mennyiség"}, {"JOGCIM", "Jogcím"},
            {"BNO", "BNO"}, {"JAVERV", "Javaslat érv. (ééééhhnn)"}, {"ELLATOTT_NAPOK", "Ellátott napok"}}

        ''' <summary>
        ''' A window titled <paramref name="title"/> for <paramref name="recept"/>, scaled by
        ''' <paramref name="dpiScale"/>; <paramref name="editable"/> False shows it read-only.
        ''' </summary>
        Public Sub New(title As String, dpiScale As Single, editable As Boolean, recept As nedRecept, caller As nedForm, modal As Boolean)
            Text = title
            Me.Recept = recept
            Me.Caller = caller
            Me.Editable = editable
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False
            Dim s = If(dpiScale > 0, dpiScale, 1.0F)
            Dim y = 10
            For i = 0 To Layout.GetLength(0) - 1
                Dim key = Layout(i, 0)
                Controls.Add(New Label With {.Text = Layout(i, 1), .Left = CInt(10 * s), .Top = CInt((y + 3) * s), .Width = CInt(150 * s)})
                Dim tb As New TextBox With {.Name = key, .Left = CInt(165 * s), .Top = CInt(y * s), .Width = CInt(If(key = "GYOGYSZER_NEV" OrElse key = "MAGISZT_NEV", 330, 150) * s), .ReadOnly = Not editable}
                _Fields(key) = tb
                Controls.Add(tb)
                y += 28
            Next
            Controls.Add(New Label With {.Text = "Magisztrális sablon", .Left = CInt(10 * s), .Top = CInt((y + 3) * s), .Width = CInt(150 * s)})
            _Magi.Bounds = New Rectangle(CInt(165 * s), CInt(y * s), CInt(330 * s), CInt(21 * s)) : _Magi.Enabled = editable
            _Magi.Items.AddRange(Common.Sablonok.GetList("Magisztrális", True).ToArray())
            _Magistr.Bounds = New Rectangle(CInt(165 * s), CInt((y + 28) * s), CInt(330 * s), CInt(80 * s)) : _Magistr.ReadOnly = Not editable
            Controls.AddRange({_Magi, _Magistr})
            y += 116
            _Helyett.Location = New Point(CInt(10 * s), CInt(y * s)) : _Kgy.Location = New Point(CInt(200 * s), CInt(y * s))
            _Helyett.Enabled = editable : _Kgy.Enabled = editable
            y += 32
            _BSave.Location = New Point(CInt(165 * s), CInt(y * s)) : _BClose.Location = New Point(CInt(275 * s), CInt(y * s))
            _BSave.Enabled = editable
            Controls.AddRange({_Helyett, _Kgy, _BSave, _BClose, _Warn})
            ClientSize = New Size(CInt(510 * s), CInt((y + 40) * s + _Warn.Height))
            CancelButton = _BClose
            AddHandler _Fields("TTT").KeyDown, Sub(o, e) If e.KeyCode = Keys.F2 AndAlso editable Then RaiseEvent GYSZ_FKeyPressed(o, e)
            AddHandler _Fields("TTT").Leave, AddressOf TTTChanged
            AddHandler _Fields("BNO").KeyDown, Sub(o, e)
                                                   If e.KeyCode = Keys.F1 Then RaiseEvent BNO_F1Pressed(o, e)
                                                   If e.KeyCode = Keys.F2 Then RaiseEvent BNO_F2Pressed(o, e)
                                               End Sub
            AddHandler _BSave.Click, AddressOf SaveClicked
            AddHandler _Magi.SelectedIndexChanged, Sub()
                                                       _Fields("TTT").Text = nedRecept.MagisztralisTTT
                                                       _Fields("MAGISZT_NEV").Text = CStr(_Magi.SelectedItem)
                                                       ShowMagistr(Common.Sablonok.GetListItem("Magisztrális", CStr(_Magi.SelectedItem), True))
                                                   End Sub
        End Sub

        ''' <summary>Fills the fields from <see cref="Recept"/>.</summary>
        Public Sub PopulateData()
            Dim r = Recept
            Dim v As New Dictionary(Of String, String) From {
                {"TTT", r.TTT}, {"GYOGYSZER_NEV", r.GYOGYSZER_NEV}, {"KISZERELES", r.KISZERELES}, {"MAGISZT_NEV", r.MAGISZT_NEV}, {"MENNYISEG", r.MENNYISEG},
                {"DOZIS", r.DOZIS}, {"NAPI_MENNY", r.NAPI_MENNY}, {"JOGCIM", r.JOGCIM}, {"BNO", r.BNO}, {"JAVERV", r.JAVERV}, {"ELLATOTT_NAPOK", CStr(r.ELLATOTT_NAPOK)}}
            For Each kv In v
                _Fields(kv.Key).Text = If(kv.Value, "")
            Next
            _Helyett.Checked = r.HELYETT
            _Kgy.Checked = r.KGY
            ShowMagistr(r.MAGISTR)
        End Sub

        Private Sub ShowMagistr(rtf As String)
            _MagiRtf = If(rtf, "")
            If _MagiRtf.StartsWith("{\rtf") Then _Magistr.Rtf = _MagiRtf Else _Magistr.Text = _MagiRtf
            _MagiText = _Magistr.Text
        End Sub

        ''' <summary>Shows what needs attention: an unknown drug code, an expired recommendation, a missing quantity or dosage.</summary>
        Public Sub ShowWarnings()
            Dim w As New List(Of String)
            Dim r = Recept
            If r.TTT <> "" AndAlso r.TTT <> nedRecept.MagisztralisTTT AndAlso Not r.LoadGyogyszer(CType(Nothing, DBConn.DBClient)) Then w.Add("A gyógyszer nem található a gyógyszer adatbázisban.")
            Dim d As Date
            If r.JAVERV <> "" AndAlso Date.TryParseExact(r.JAVERV, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) AndAlso d < Today Then w.Add("A szakorvosi javaslat lejárt!")
            If (r.TTT <> "" OrElse r.MAGISZT_NEV <> "") AndAlso (r.MENNYISEG = "" OrElse r.DOZIS = "") Then w.Add("A mennyiség vagy az adagolás nincs megadva.")
            _Warn.Text = String.Join(" ", w)
        End Sub

        ''' <summary>Shows the window modally.</summary>
        Public Sub ShowRecept()
            ShowDialog(Caller)
        End Sub

        Private Sub TTTChanged(sender As Object, e As EventArgs)
            Dim t = _Fields("TTT").Text.Trim()
            If t = Recept.TTT OrElse Not Editable Then Return
            Recept.TTT = t
            If Recept.LoadGyogyszer(CType(Nothing, DBConn.DBClient)) Then
                _Fields("GYOGYSZER_NEV").Text = Recept.GYOGYSZER_NEV
                _Fields("KISZERELES").Text = Recept.KISZERELES
            End If
            ShowWarnings()
        End Sub

        Private Sub ReadFields()
            Dim r = Recept
            r.TTT = _Fields("TTT").Text.Trim()
            r.GYOGYSZER_NEV = _Fields("GYOGYSZER_NEV").Text.Trim()
            r.KISZERELES = _Fields("KISZERELES").Text.Trim()
            r.MAGISZT_NEV = _Fields("MAGISZT_NEV").Text.Trim()
            r.MAGISTR = If(_Magistr.Text = _MagiText, _MagiRtf, Global.telroZo.Common.nedForms.Controls.nedFormattedTextBox.RtfOf(_Magistr))
            r.MENNYISEG = _Fields("MENNYISEG").Text.Trim()
            r.DOZIS = _Fields("DOZIS").Text.Trim()
            r.NAPI_MENNY = _Fields("NAPI_MENNY").Text.Trim()
            r.JOGCIM = _Fields("JOGCIM").Text.Trim()
            r.BNO = _Fields("BNO").Text.Trim()
            r.JAVERV = _Fields("JAVERV").Text.Trim()
            r.HELYETT = _Helyett.Checked
            r.KGY = _Kgy.Checked
            Dim n As Integer
            If Integer.TryParse(_Fields("ELLATOTT_NAPOK").Text.Trim(), n) Then r.ELLATOTT_NAPOK = n
            r.CalcEllatottsag()
        End Sub

        Private Sub SaveClicked(sender As Object, e As EventArgs)
            ReadFields()
            If Recept.TTT = "" AndAlso Recept.MAGISZT_NEV = "" Then
                NucleusApplication.ShowWarrning("Gyógyszer felírása", "Adja meg a gyógyszert (TTT kód) vagy a magisztrális készítményt!", Me)
                Return
            End If
            RaiseEvent Save(sender, e)
            DialogResult = DialogResult.OK
        End Sub

        ''' <summary>
        ''' F2 in a drug field: opens the drug finder with its "to prescription" button pointed at
        ''' that field (a TextBox), so the chosen drug's TTT code is written into it.
        ''' </summary>
        Public Shared Sub FKeyHandler(sender As Object, e As KeyEventArgs)
            If e IsNot Nothing AndAlso e.KeyCode <> Keys.F2 Then Return
            Dim k = OpenGyKereso()
            k.TargetTB = TryCast(sender, TextBox)
            k.B_Receptre.Visible = k.TargetTB IsNot Nothing
        End Sub

        ''' <summary>Shows the drug finder (one window for the program, NucleusApp.AppForms.GyogyszerKereso) and returns it.</summary>
        Public Shared Function OpenGyKereso() As GyogyszerKereso
            Dim forms = NucleusApplication.NucleusApp.AppForms
            Dim k = TryCast(forms.GyogyszerKereso, GyogyszerKereso)
            If k Is Nothing OrElse k.IsDisposed Then
                k = New GyogyszerKereso
                forms.GyogyszerKereso = k
                AddHandler k.FormClosed, Sub(s, ev) If forms.GyogyszerKereso Is s Then forms.GyogyszerKereso = Nothing
            End If
            k.Show()
            k.BringToFront()
            Return k
        End Function

    End Class

End Namespace
