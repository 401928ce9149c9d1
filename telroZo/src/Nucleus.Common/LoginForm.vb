Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The login window: the user is picked from the doctors and nurses of the database (and the
    ''' users of the access lists) and gives the password, when one is set. Three wrong passwords or
    ''' closing the window give DialogResult.Abort; a successful login gives OK.
    ''' </summary>
    Public Class LoginForm
        Inherits Form

        Private ReadOnly _user As New ComboBox With {.Name = "User", .Width = 260, .AutoCompleteMode = AutoCompleteMode.SuggestAppend, .AutoCompleteSource = AutoCompleteSource.ListItems}
        Private ReadOnly _pwd As New TextBox With {.Name = "Pwd", .UseSystemPasswordChar = True, .Width = 260}
        Private ReadOnly _msg As New Label With {.Name = "Msg", .AutoSize = True, .ForeColor = Color.Red}
        Private _tries As Integer

        ''' <summary>The user name given (also after a failed login).</summary>
        Public ReadOnly Property User As String
            Get
                Return _user.Text.Trim()
            End Get
        End Property

        ''' <summary>The user who logged in, as UserInfo takes it ("PecsetSzam - Nev", a nurse's name, "KOD - Name").</summary>
        Public Property AuthenticatedUser As String = ""

        ''' <summary>The practice chosen at login; "" keeps the configured one (no choice is offered here).</summary>
        Public ReadOnly Property Szolgaltato As String = ""

        ''' <summary>Creates the window.</summary>
        Public Sub New()
            Text = "Bejelentkezés"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MinimizeBox = False : MaximizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
            Dim grid As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
            grid.Controls.Add(New Label With {.Text = "Felhasználó:", .AutoSize = True}) : grid.Controls.Add(_user)
            grid.Controls.Add(New Label With {.Text = "Jelszó:", .AutoSize = True}) : grid.Controls.Add(_pwd)
            Dim ok As New Button With {.Name = "OK", .Text = "Belépés"}
            Dim cancel As New Button With {.Name = "Cancel", .Text = "Mégsem", .DialogResult = DialogResult.Abort}
            grid.Controls.Add(_msg) : grid.SetColumnSpan(_msg, 2)
            grid.Controls.Add(ok) : grid.Controls.Add(cancel)
            Controls.Add(grid)
            AcceptButton = ok : CancelButton = cancel
            AddHandler ok.Click, Sub() Login()
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing Then Return
            Dim users = db.RunSqlToList("SELECT RecordKey FROM Data WHERE RecordType='Orvos' OR RecordType='Nover' ORDER BY RecordKey")
            If db.IsTableExists("Users") Then users.AddRange(db.RunSqlToList("SELECT RTRIM(UserKod)+' - '+UserNev FROM Users WHERE Aktiv=1 ORDER BY UserNev"))
            _user.Items.AddRange(users.Where(Function(u) u <> "").Distinct().ToArray())
            If _user.Items.Count > 0 Then _user.SelectedIndex = 0
            ActiveControl = _pwd
        End Sub

        ''' <summary>Checks the password of the chosen user against the stored hash (a user without a password gets in).</summary>
        Private Sub Login()
            If User = "" Then Return
            ' The password belongs to the user's key as the programs build it: a leading "O" dropped.
            Dim key = New UserInfo(User).ToString()
            If key.StartsWith("O") Then key = key.Substring(1)
            Dim stored = PwdChange.StoredHash(key)
            If stored Is Nothing OrElse stored = PwdChange.PwdHash(key, _pwd.Text) Then
                AuthenticatedUser = User
                DialogResult = DialogResult.OK
                Return
            End If
            _tries += 1
            If _tries >= 3 Then
                DialogResult = DialogResult.Abort
            Else
                _msg.Text = "Hibás jelszó!"
                _pwd.SelectAll()
                _pwd.Focus()
            End If
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If DialogResult <> DialogResult.OK Then DialogResult = DialogResult.Abort
            MyBase.OnFormClosing(e)
        End Sub

    End Class

End Namespace
