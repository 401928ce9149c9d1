Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' The set-up of the web surgery (Web Rendelő): the patients who may log in (Data records
    ''' 'WebLogin', RecordKey = login, Root = patient). "Új felhasználó" raises
    ''' <see cref="SelectNewUser"/>, whose handler makes the login and adds it with
    ''' <see cref="AddNewUser"/>; "Törlés" removes the selected login.
    ''' </summary>
    Public Class WebRendelo
        Inherits Form

        Private ReadOnly _List As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False}

        ''' <summary>The user asked for a new login.</summary>
        Public Event SelectNewUser As EventHandler

        ''' <summary>Lists the logins.</summary>
        Public Sub New()
            Text = "Web Rendelő konfigurálása"
            Size = New Size(560, 420)
            StartPosition = FormStartPosition.CenterParent
            _List.Columns.Add("Név", 280)
            _List.Columns.Add("Azonosító", 200)
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34}
            Dim add As New Button With {.Text = "Új felhasználó", .AutoSize = True}
            AddHandler add.Click, Sub() RaiseEvent SelectNewUser(Me, EventArgs.Empty)
            Dim del As New Button With {.Text = "Törlés", .AutoSize = True}
            AddHandler del.Click, AddressOf DeleteUser
            bar.Controls.AddRange({add, del})
            Controls.Add(_List)
            Controls.Add(bar)
            Dim t = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT D.ID, S.RecordKey, D.RecordKey FROM Data D LEFT JOIN Data S ON S.Root=D.Root AND S.RecordType='SzemAdatok' WHERE D.RecordType='WebLogin' ORDER BY S.RecordKey")
            If t IsNot Nothing Then
                For Each r As DataRow In t.Rows
                    AddNewUser(CLng(r(0)), If(IsDBNull(r(1)), "", CStr(r(1))), If(IsDBNull(r(2)), "", CStr(r(2))))
                Next
            End If
        End Sub

        ''' <summary>Shows login <paramref name="recID"/> of <paramref name="name"/> with identifier <paramref name="login"/>.</summary>
        Public Sub AddNewUser(recID As Long, name As String, login As String)
            _List.Items.Add(New ListViewItem({name, login}) With {.Tag = recID})
        End Sub

        Private Sub DeleteUser(sender As Object, e As EventArgs)
            If _List.SelectedItems.Count = 0 Then Return
            Dim it = _List.SelectedItems(0)
            If Not NucleusApplication.ShowYesNoQuestion(Text, $"Törli {it.Text} web rendelői hozzáférését?", Me) Then Return
            NucleusApplication.NucleusApp.DBConn.RunParametricSql("DELETE FROM Data WHERE ID=@ID AND RecordType='WebLogin'", "@ID", CLng(it.Tag))
            _List.Items.Remove(it)
        End Sub

    End Class

End Namespace
