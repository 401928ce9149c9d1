Namespace telroZo.Nucleus.Common.Custom_Controls

    ''' <summary>
    ''' The users tab of the settings dialog. It lists the practice's users as the front-ends store
    ''' them in Data: the primary doctor (RecordType 'Orvos' Version 1, written by SavePraxisData),
    ''' the other doctors ('Orvos' Version 2, key "PecsetSzam - Nev", XML of <see cref="Orvos"/>), the
    ''' nurses and assistants ('Nover' Version 3, key the name) and whether a 'Password' row exists
    ''' for the key. The administrator (UserLevel 1) adds and removes users and sets any password;
    ''' other users may set only their own. A primary doctor taken from a licence file is only
    ''' remembered here: the dialog saves it and then calls <see cref="UpdatePrimaryUser"/>.
    ''' </summary>
    Public Class UserManagement
        Inherits UserControl

        Private ReadOnly _list As New ListView With {.Name = "UserList", .Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
        Private ReadOnly _szolg As New Label With {.Name = "SzolgLabel", .Dock = DockStyle.Top, .Height = 20}
        Private ReadOnly _pecset As New TextBox With {.Name = "UserPecset", .Width = 70}
        Private ReadOnly _nev As New TextBox With {.Name = "UserNev", .Width = 200}
        Private ReadOnly _addOrvos As New Button With {.Name = "B_AddOrvos", .Text = "Orvos felvétele", .AutoSize = True}
        Private ReadOnly _addNover As New Button With {.Name = "B_AddNover", .Text = "Asszisztens felvétele", .AutoSize = True}
        Private ReadOnly _remove As New Button With {.Name = "B_RemoveUser", .Text = "Törlés", .AutoSize = True}
        Private ReadOnly _pwd As New Button With {.Name = "B_UserPwd", .Text = "Jelszó ...", .AutoSize = True}
        Private _primary As Orvos = New Orvos("", "")
        Private _newPrimary As Orvos
        Private _user As UserInfo

        ''' <summary>Creates the control (empty until <see cref="LoadUsers"/>).</summary>
        Public Sub New()
            _list.Columns.Add("Felhasználó", 220)
            _list.Columns.Add("Típus", 120)
            _list.Columns.Add("Jelszó", 60)
            Dim input As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
            input.Controls.AddRange(New Control() {New Label With {.Text = "Pecsétszám:", .AutoSize = True}, _pecset,
                                    New Label With {.Text = "Név:", .AutoSize = True}, _nev, _addOrvos, _addNover, _remove, _pwd})
            Controls.Add(_list)
            Controls.Add(input)
            Controls.Add(_szolg)
            AddHandler _addOrvos.Click, Sub() AddUser(True)
            AddHandler _addNover.Click, Sub() AddUser(False)
            AddHandler _remove.Click, Sub() RemoveUser()
            AddHandler _pwd.Click, Sub() SetPassword()
            AddHandler _list.SelectedIndexChanged, Sub() SetButtons()
            SetButtons()
        End Sub

        ''' <summary>True when a primary doctor other than the loaded one was given (licence file).</summary>
        Public ReadOnly Property PrimaryUserChanged As Boolean
            Get
                Return _newPrimary IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Lists the users of the database.
        ''' </summary>
        ''' <param name="primary">The practice's doctor (Orvos Version 1).</param>
        ''' <param name="user">The logged-in user, whose level sets what may be changed.</param>
        ''' <param name="azonosito">The provider's identifier, shown above the list.</param>
        Public Sub LoadUsers(primary As Orvos, user As UserInfo, azonosito As String)
            _primary = If(primary, New Orvos("", ""))
            _newPrimary = Nothing
            _user = user
            _szolg.Text = $"Szolgáltató azonosító: {azonosito}"
            FillList()
        End Sub

        ''' <summary>
        ''' Takes the primary doctor of a licence file. Titles and qualifications stay when the stamp
        ''' number is the loaded doctor's. Nothing is stored until the dialog saves.
        ''' </summary>
        Public Sub SetPrimaryUser(pecsetSzam As String, nev As String)
            pecsetSzam = If(pecsetSzam, "").Trim()
            nev = If(nev, "").Trim()
            If pecsetSzam = _primary.PecsetSzam AndAlso nev = _primary.Nev Then
                _newPrimary = Nothing
            Else
                _newPrimary = New Orvos(pecsetSzam, nev)
                If pecsetSzam = _primary.PecsetSzam Then
                    _newPrimary.Titulus = _primary.Titulus
                    _newPrimary.Szakvizsgak = _primary.Szakvizsgak
                    _newPrimary.Praxis = _primary.Praxis
                End If
            End If
            FillList()
        End Sub

        ''' <summary>The primary doctor to save: the one given by <see cref="SetPrimaryUser"/>, else the loaded one.</summary>
        Public Function GetNewOrvos() As Orvos
            Return If(_newPrimary, _primary)
        End Function

        ''' <summary>Makes the saved doctor the loaded primary doctor and lists the users again.</summary>
        Public Sub UpdatePrimaryUser(orvos As Orvos)
            _primary = If(orvos, New Orvos("", ""))
            _newPrimary = Nothing
            FillList()
        End Sub

        Private ReadOnly Property IsAdmin As Boolean
            Get
                Return _user IsNot Nothing AndAlso _user.UserLevel = 1
            End Get
        End Property

        Private Shared ReadOnly Property DB As DBConnection.NucleusDBConn
            Get
                Return NucleusApplication.NucleusApp.DBConn
            End Get
        End Property

        Private Sub FillList()
            _list.Items.Clear()
            Dim p = GetNewOrvos()
            If p.PecsetSzam <> "" OrElse p.Nev <> "" Then AddItem(p.ToString(), "Elsődleges orvos", "")
            If DB IsNot Nothing Then
                Dim rows = DB.DBClient.RunSqlToTable("SELECT RecordType, RecordKey FROM Data WHERE (RecordType='Orvos' AND Version=2) OR RecordType='Nover' ORDER BY RecordType, RecordKey")
                If rows IsNot Nothing Then
                    For Each r As DataRow In rows.Rows
                        AddItem(CStr(r(1)), If(CStr(r(0)) = "Orvos", "Orvos", "Asszisztens"), CStr(r(0)))
                    Next
                End If
            End If
            SetButtons()
        End Sub

        Private Sub AddItem(key As String, type As String, recordType As String)
            Dim li As New ListViewItem({key, type, If(NucleusApplication.Security.UserHasPassword(key) > 0, "van", "nincs")}) With {.Tag = recordType}
            _list.Items.Add(li)
        End Sub

        Private Function SelectedItem() As ListViewItem
            Return If(_list.SelectedItems.Count > 0, _list.SelectedItems(0), Nothing)
        End Function

        Private Sub SetButtons()
            Dim li = SelectedItem()
            Dim canEdit = IsAdmin AndAlso DB IsNot Nothing
            _addOrvos.Enabled = canEdit
            _addNover.Enabled = canEdit
            _remove.Enabled = canEdit AndAlso li IsNot Nothing AndAlso CStr(li.Tag) <> ""
            ' A password is set for a stored user: by the administrator for anyone, by others for themselves.
            _pwd.Enabled = DB IsNot Nothing AndAlso li IsNot Nothing AndAlso _newPrimary Is Nothing AndAlso
                (IsAdmin OrElse (_user IsNot Nothing AndAlso li.Text = _user.ToString()))
        End Sub

        ''' <summary>Adds a doctor (stamp number and name) or a nurse (name) unless the key exists.</summary>
        Private Sub AddUser(doctor As Boolean)
            Dim nev = _nev.Text.Trim()
            Dim pecset = _pecset.Text.Trim()
            If nev = "" OrElse (doctor AndAlso pecset = "") Then
                MsgBox(If(doctor, "Adja meg az orvos pecsétszámát és nevét!", "Adja meg az asszisztens nevét!"), MsgBoxStyle.Information, "Felhasználók")
                Return
            End If
            Dim recordType = If(doctor, "Orvos", "Nover")
            Dim key = If(doctor, New Orvos(pecset, nev).ToString(), nev)
            If CInt(DB.DBClient.RunParametricScalar("SELECT Count(1) FROM Data WHERE RecordType=@Type AND RecordKey=@Key", "@Type", recordType, "@Key", key)) = 0 Then
                If doctor Then
                    DB.RunSqlAddRecord("Orvos", 2, key, 0, 0, New Orvos(pecset, nev).ToXML())
                Else
                    DB.RunSqlAddRecord("Nover", 3, key, 0, 0, "<>")
                End If
            End If
            _pecset.Clear()
            _nev.Clear()
            FillList()
        End Sub

        ''' <summary>Removes the selected doctor or nurse with its password; the primary doctor stays.</summary>
        Private Sub RemoveUser()
            Dim li = SelectedItem()
            If li Is Nothing OrElse CStr(li.Tag) = "" Then Return
            If MsgBox($"Biztos, hogy törli a felhasználót: {li.Text}?", MsgBoxStyle.YesNo, "Felhasználók") <> MsgBoxResult.Yes Then Return
            DB.DBClient.RunParametricSql("DELETE FROM Data WHERE RecordKey=@Key AND ((RecordType='Orvos' AND Version=2) OR RecordType='Nover' OR RecordType='Password')", "@Key", li.Text)
            FillList()
        End Sub

        Private Sub SetPassword()
            Dim li = SelectedItem()
            If li Is Nothing Then Return
            Using dlg As New PwdChange(li.Text)
                dlg.ShowDialog(Me)
            End Using
            FillList()
        End Sub

    End Class

End Namespace
