Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.EESZT

    ''' <summary>
    ''' The EESZT login window: logs the user in through the connection, shows the ticket's
    ''' holder and expiry (and the menu bar's EESZT light), starts the task queue, and offers the
    ''' EESZT functions as a menu whose items raise <see cref="MenuClick"/> (sender: the item,
    ''' named ERCPTS, EKATQRY, EBEUQRY, COVIDSYNC).
    ''' </summary>
    Public Class AuthenticationForm
        Inherits Form

        Private ReadOnly _EESZT As EESZTService
        Private ReadOnly _Menubar As NucleusMenubar
        Private ReadOnly _User As New TextBox With {.Width = 200}
        Private ReadOnly _Status As New Label With {.AutoSize = True, .MaximumSize = New Size(380, 0)}

        ''' <summary>Raised by the function menu's items.</summary>
        Public Event MenuClick As EventHandler

        ''' <summary>A login window for <paramref name="eeszt"/>; <paramref name="user"/> is the user's EESZT identifier.</summary>
        Public Sub New(eeszt As EESZTService, menubar As NucleusMenubar, user As String)
            _EESZT = eeszt
            _Menubar = menubar
            Text = "EESZT bejelentkezés"
            Size = New Size(420, 240)
            StartPosition = FormStartPosition.CenterScreen
            _User.Text = If(user, "")
            Dim menu As New MenuStrip With {.Dock = DockStyle.Top}
            Dim funcs As New ToolStripMenuItem("Funkciók")
            For Each m In {("ERCPTS", "Csoportos eRecept beküldés"), ("EKATQRY", "eKatalógus és eHR keresés"), ("EBEUQRY", "eBeutaló keresés"), ("COVIDSYNC", "CoVid oltások visszatöltése")}
                Dim item As New ToolStripMenuItem(m.Item2) With {.Name = m.Item1}
                AddHandler item.Click, Sub(s, e) RaiseEvent MenuClick(s, e)
                funcs.DropDownItems.Add(item)
            Next
            menu.Items.Add(funcs)
            Dim body As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .Padding = New Padding(10)}
            body.Controls.Add(New Label With {.Text = "Felhasználó azonosító:", .AutoSize = True})
            body.Controls.Add(_User)
            Dim login As New Button With {.Text = "Bejelentkezés", .AutoSize = True}
            AddHandler login.Click, AddressOf DoLogin
            body.Controls.Add(login)
            body.Controls.Add(_Status)
            Controls.Add(body)
            Controls.Add(menu)
            MainMenuStrip = menu
            ShowState()
        End Sub

        Private Sub DoLogin(sender As Object, e As EventArgs)
            Dim err As String = ""
            Cursor = Cursors.WaitCursor
            Dim ok = _EESZT IsNot Nothing AndAlso _EESZT.Login(_User.Text.Trim(), err)
            Cursor = Cursors.Default
            ShowState()
            If ok Then
                _EESZT.ProcessTasks()
            Else
                _Status.Text = "Sikertelen bejelentkezés: " & If(_EESZT Is Nothing, "nincs EESZT kapcsolat.", err)
            End If
        End Sub

        Private Sub ShowState()
            Dim ok = _EESZT IsNot Nothing AndAlso _EESZT.HasValidSAML
            If ok Then
                _Status.Text = $"Bejelentkezve: {_EESZT.SAMLUserName} ({_EESZT.SAMLUserID}), lejár: {_EESZT.SAMLExpiration:yyyy.MM.dd HH:mm}" &
                               If(_EESZT.BCPMode, vbCrLf & "Üzletmenet-folytonossági (BCP) mód.", "")
            Else
                _Status.Text = "Nincs bejelentkezve."
            End If
            _Menubar?.SetStatus("EESZT", If(ok, If(_EESZT.BCPMode, Drawing.Color.Orange, Drawing.Color.LightGreen), Drawing.Color.Empty), _Status.Text)
        End Sub

    End Class

End Namespace
