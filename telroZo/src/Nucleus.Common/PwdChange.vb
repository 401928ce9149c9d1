' Sets a user's password from a modal form. The old-password row is shown only when a hash is
' already stored for the key, and that choice, made once here, is passed to Save. OK runs Save,
' which checks the inputs, stores a hash built by PwdHash and closes the form by setting
' DialogResult.OK. On a failed check it writes the reason into the red label and leaves the form
' open.
Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' Sets a user's password. A user who has one must give it first. The password is kept as a
    ''' hash in the user's Data row of RecordType 'Password' (RecordKey = the user's key). Closing
    ''' the window without saving gives DialogResult.Abort.
    ''' </summary>
    Public Class PwdChange
        Inherits Form

        Private ReadOnly _key As String
        Private ReadOnly _old As New TextBox With {.Name = "OldPwd", .UseSystemPasswordChar = True, .Width = 220}
        Private ReadOnly _new As New TextBox With {.Name = "NewPwd", .UseSystemPasswordChar = True, .Width = 220}
        Private ReadOnly _again As New TextBox With {.Name = "NewPwd2", .UseSystemPasswordChar = True, .Width = 220}
        Private ReadOnly _msg As New Label With {.Name = "Msg", .AutoSize = True, .ForeColor = Color.Red}

        ''' <summary>Creates the dialog for the user's key ("PecsetSzam - Nev" or the nurse's name).</summary>
        Public Sub New(user As String)
            ' A Nothing user becomes "", so the hash and the row lookup always get a string key.
            _key = If(user, "")
            Text = "Jelszó beállítása"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
            Dim hasOld = StoredHash(_key) IsNot Nothing
            Dim grid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
            grid.Controls.Add(New Label With {.Text = "Felhasználó:", .AutoSize = True}) : grid.Controls.Add(New Label With {.Text = _key, .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)})
            ' In a single-line If both statements after Then are conditional, so the label and the
            ' old-password box are added together or not at all.
            If hasOld Then grid.Controls.Add(New Label With {.Text = "Régi jelszó:", .AutoSize = True}) : grid.Controls.Add(_old)
            grid.Controls.Add(New Label With {.Text = "Új jelszó:", .AutoSize = True}) : grid.Controls.Add(_new)
            grid.Controls.Add(New Label With {.Text = "Új jelszó még egyszer:", .AutoSize = True}) : grid.Controls.Add(_again)
            Dim ok As New Button With {.Name = "OK", .Text = "OK"}
            Dim cancel As New Button With {.Name = "Cancel", .Text = "Mégsem", .DialogResult = DialogResult.Abort}
            grid.Controls.Add(_msg) : grid.SetColumnSpan(_msg, 2)
            grid.Controls.Add(ok) : grid.Controls.Add(cancel)
            Controls.Add(grid)
            AcceptButton = ok : CancelButton = cancel
            ' The OK button has no DialogResult of its own, so a failed check keeps the dialog
            ' open; only Save's success branch closes it.
            AddHandler ok.Click, Sub() Save(hasOld)
        End Sub

        Private Sub Save(hasOld As Boolean)
            ' The checks run in order and only the first failure is reported. For example, a wrong
            ' old password is reported even when the new entries also differ.
            If hasOld AndAlso StoredHash(_key) <> PwdHash(_key, _old.Text) Then
                _msg.Text = "A régi jelszó hibás!"
            ElseIf _new.Text = "" Then
                _msg.Text = "Adja meg az új jelszót!"
            ElseIf _new.Text <> _again.Text Then
                _msg.Text = "A két jelszó nem egyezik!"
            ElseIf Not SaveHash(_key, PwdHash(_key, _new.Text)) Then
                _msg.Text = "A jelszó mentése nem sikerült!"
            Else
                DialogResult = DialogResult.OK
            End If
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Any close without a successful save, including the title bar's close box (otherwise
            ' Cancel), reports Abort.
            If DialogResult <> DialogResult.OK Then DialogResult = DialogResult.Abort
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>The hash kept for a user's password (the user's key salts it).</summary>
        Friend Shared Function PwdHash(key As String, pwd As String) As String
            ' The key and password are joined with "|" and encoded as UTF-16. For example, key "K"
            ' with password "p" hashes "K|p", so the same password gives a different hash under
            ' another key.
            Return NucleusApplication.Security.GenerateHash($"{key}|{pwd}", New System.Text.UnicodeEncoding)
        End Function

        ''' <summary>The stored password hash of the user; Nothing when the user has no password.</summary>
        Friend Shared Function StoredHash(key As String) As String
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing Then Return Nothing
            ' TOP(1) without ORDER BY takes one matching row; a missing row or a NULL XML gives
            ' Nothing, which counts as no password.
            Dim v = db.DBClient.RunParametricScalar("SELECT TOP(1) XML FROM Data WHERE RecordType='Password' AND RecordKey=@Key", "@Key", key)
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, CStr(v))
        End Function

        Private Shared Function SaveHash(key As String, hash As String) As Boolean
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim id = db.DBClient.RunParametricScalar("SELECT TOP(1) ID FROM Data WHERE RecordType='Password' AND RecordKey=@Key", "@Key", key)
            ' The hash is stored as the row's XML with Root and Parent 0, so the row belongs to no
            ' patient. An existing row is updated, otherwise one is added, and success means a
            ' result above 0.
            If id Is Nothing OrElse IsDBNull(id) Then Return db.RunSqlAddRecord("Password", 1, key, 0, 0, hash) > 0
            Return db.RunSqlUpdtRecord(CLng(id), "Password", 1, key, 0, 0, hash) > 0
        End Function

    End Class

End Namespace
