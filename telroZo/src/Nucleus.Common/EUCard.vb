Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The European health insurance card of a patient: the Data record 'EUCard' under the
    ''' patient's root (Parent = root) with EUTAJ, CSALADI_NEV, KERESZTNEV, COUNTRYCODE (the
    ''' two-letter code of the EUCARD_OKOD list), BIZTOSITO ("insurer code - insurer name"),
    ''' KARTYASZAM and KARTYA_LEJARAT ("dd.MM.yyyy"). The record key is the country code, ": "
    ''' and the EUTAJ ("DE: 123456789"), as the monthly reports read it (country = first two
    ''' characters, EUTAJ from the fifth on). A card of a patient not saved yet (root 0) is stored
    ''' with root 0 and its ID is put into the calling button's Tag; saving the patient moves it
    ''' under the new root.
    ''' </summary>
    Public Class EUCard
        Inherits Form

        Private Const RecType As String = "EUCard"
        Private ReadOnly _button As Control
        Private ReadOnly _root As Long
        Private _id As Long
        Private ReadOnly _euTaj As New TextBox With {.Width = 220, .MaxLength = 20}
        Private ReadOnly _csaladiNev As New TextBox With {.Width = 220, .MaxLength = 31}
        Private ReadOnly _keresztnev As New TextBox With {.Width = 220, .MaxLength = 26}
        Private ReadOnly _orszag As New ComboBox With {.Width = 220, .DropDownStyle = ComboBoxStyle.DropDown}
        Private ReadOnly _biztAzon As New TextBox With {.Width = 220, .MaxLength = 26}
        Private ReadOnly _biztNev As New TextBox With {.Width = 220, .MaxLength = 30}
        Private ReadOnly _kartyaszam As New TextBox With {.Width = 220, .MaxLength = 20}
        Private ReadOnly _lejarat As New DateTimePicker With {.Width = 120, .Format = DateTimePickerFormat.Custom, .CustomFormat = "dd.MM.yyyy"}

        ''' <summary>
        ''' The card dialog of the patient under <paramref name="root"/>: record <paramref name="id"/>
        ''' is edited, 0 records a new card (with root 0 the new record's ID goes into
        ''' <paramref name="button"/>.Tag, and a card recorded so before is edited again).
        ''' </summary>
        Public Sub New(button As Control, root As Long, id As Long)
            _button = button
            _root = root
            _id = id
            If _id <= 0 AndAlso _root <= 0 AndAlso TypeOf button?.Tag Is Long Then _id = CLng(button.Tag)
            Text = "EU kártya adatai"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink

            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim orszagok = db?.DBClient.RunSqlToTable("SELECT Code, Value FROM Lists WHERE Name='EUCARD_OKOD' ORDER BY Code")
            If orszagok IsNot Nothing Then
                For Each r As DataRow In orszagok.Rows
                    _orszag.Items.Add($"{r(0)} - {If(IsDBNull(r(1)), "", r(1))}")
                Next
            End If

            Dim grid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
            For Each sor In {("Azonosító (EU TAJ):", CType(_euTaj, Control)), ("Családi név:", _csaladiNev), ("Keresztnév:", _keresztnev),
                             ("Ország:", _orszag), ("Biztosító azonosító:", _biztAzon), ("Biztosító neve:", _biztNev),
                             ("Kártya azonosító:", _kartyaszam), ("Lejárat:", _lejarat)}
                grid.Controls.Add(New Label With {.Text = sor.Item1, .AutoSize = True, .Anchor = AnchorStyles.Left})
                grid.Controls.Add(sor.Item2)
            Next
            Dim ok As New Button With {.Text = "Mentés", .AutoSize = True}
            Dim torles As New Button With {.Text = "Törlés", .AutoSize = True, .Enabled = _id > 0}
            Dim megse As New Button With {.Text = "Mégsem", .AutoSize = True, .DialogResult = DialogResult.Cancel}
            AddHandler ok.Click, AddressOf Save
            AddHandler torles.Click, AddressOf Delete
            Dim btns As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Bottom}
            btns.Controls.AddRange({ok, torles, megse})
            grid.Controls.Add(btns)
            grid.SetColumnSpan(btns, 2)
            Controls.Add(grid)
            AcceptButton = ok : CancelButton = megse
            If _id > 0 Then LoadCard(db?.GetDataXML(_id))
        End Sub

        ''' <summary>Fills the fields from the stored record.</summary>
        Private Sub LoadCard(xml As String)
            If String.IsNullOrEmpty(xml) Then Return
            Dim a = XmlFunctions.GetXMLAttributes(xml, "Record")
            Dim v = Function(n As String) If(a(n) Is Nothing, "", CStr(a(n)))
            _euTaj.Text = v("EUTAJ") : _csaladiNev.Text = v("CSALADI_NEV") : _keresztnev.Text = v("KERESZTNEV")
            Dim cc = v("COUNTRYCODE")
            _orszag.Text = If(_orszag.Items.Cast(Of String)().FirstOrDefault(Function(o) o.StartsWith(cc & " - ")), cc)
            ' BIZTOSITO is "code - name"; the reports split it at the first hyphen.
            Dim b = v("BIZTOSITO").Replace(" - ", "-")
            Dim i = b.IndexOf("-"c)
            If i >= 0 Then _biztAzon.Text = b.Substring(0, i) : _biztNev.Text = b.Substring(i + 1).Trim() Else _biztAzon.Text = b
            _kartyaszam.Text = v("KARTYASZAM")
            Dim d As Date
            If Date.TryParseExact(v("KARTYA_LEJARAT"), "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then _lejarat.Value = d
        End Sub

        ''' <summary>The two-letter country code of the country field ("DE - DEU" or "DE").</summary>
        Private Function CountryCode() As String
            Return _orszag.Text.Split({" - "}, StringSplitOptions.None)(0).Trim().ToUpperInvariant()
        End Function

        Private Sub Save(sender As Object, e As EventArgs)
            Dim cc = CountryCode()
            If _euTaj.Text.Trim() = "" OrElse cc.Length <> 2 OrElse _biztAzon.Text.Trim() = "" OrElse _biztNev.Text.Trim() = "" OrElse _kartyaszam.Text.Trim() = "" Then
                NucleusApplication.ShowWarrning(Text, "Az azonosító, az ország (kétbetűs kód), a biztosító azonosítója és neve, valamint a kártya azonosító megadása kötelező!", Me)
                Return
            End If
            Dim x As New XElement("Record",
                New XAttribute("EUTAJ", _euTaj.Text.Trim()), New XAttribute("CSALADI_NEV", _csaladiNev.Text.Trim()), New XAttribute("KERESZTNEV", _keresztnev.Text.Trim()),
                New XAttribute("COUNTRYCODE", cc), New XAttribute("BIZTOSITO", $"{_biztAzon.Text.Trim()} - {_biztNev.Text.Trim()}"),
                New XAttribute("KARTYASZAM", _kartyaszam.Text.Trim()), New XAttribute("KARTYA_LEJARAT", _lejarat.Value.ToString("dd.MM.yyyy")))
            Dim key = $"{cc}: {_euTaj.Text.Trim()}"
            Dim db = NucleusApplication.NucleusApp.DBConn
            If _id > 0 Then
                ' An existing card keeps its place (a card of an unsaved patient stays at root 0).
                Dim hely = db.DBClient.RunSqlToRow("SELECT Root, Parent FROM Data WHERE ID=@ID", "@ID", _id)
                Dim root = If(hely Is Nothing OrElse IsDBNull(hely(0)), _root, CLng(hely(0)))
                Dim parent = If(hely Is Nothing OrElse IsDBNull(hely(1)), _root, CLng(hely(1)))
                If db.RunSqlUpdtRecord(_id, RecType, 1, key, root, parent, x.ToString(SaveOptions.DisableFormatting)) <= 0 Then _id = 0
            End If
            If _id <= 0 Then
                _id = db.RunSqlAddRecord(RecType, 1, key, Math.Max(0L, _root), Math.Max(0L, _root), x.ToString(SaveOptions.DisableFormatting))
                If _id <= 0 Then
                    NucleusApplication.ShowError(Text, "Az EU kártya adatait nem sikerült menteni!", Me)
                    Return
                End If
                If _root <= 0 AndAlso _button IsNot Nothing Then _button.Tag = _id
            End If
            DialogResult = DialogResult.OK
        End Sub

        Private Sub Delete(sender As Object, e As EventArgs)
            If _id <= 0 OrElse Not NucleusApplication.ShowYesNoQuestion(Text, "Törli a beteg EU kártyájának adatait?", Me) Then Return
            NucleusApplication.NucleusApp.DBConn.DBClient.RunParametricSql("DELETE FROM Data WHERE ID=@ID AND RecordType=@T", "@ID", _id, "@T", RecType)
            If _button IsNot Nothing AndAlso TypeOf _button.Tag Is Long AndAlso CLng(_button.Tag) = _id Then _button.Tag = Nothing
            _id = 0
            DialogResult = DialogResult.OK
        End Sub

    End Class

End Namespace
