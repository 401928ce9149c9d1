Imports telroZo.Nucleus
Imports telroZo.Nucleus.Common

''' <summary>
''' The settings dialog of the on-call (UGY) front-end: the GP dialog with the UGY licence element
''' ("NucleusUGY") and the database password of the UGY start. The provider and the shift leader
''' (the doctor of the licence file) are stored as practice 1, where LoadAndSetLicence reads them,
''' and through the on-call front-end's SaveLicence; its users page adds and removes the doctors and
''' nurses of the duty roster through AddUser and RemoveUser.
''' </summary>
Public Class BeallitasokUGY
    Inherits BeallitasokGP

    Protected Overrides ReadOnly Property LicElement As String
        Get
            Return "NucleusUGY"
        End Get
    End Property

    Protected Overrides ReadOnly Property DBPassword As String
        Get
            Return "<DB_PASSWORD>"
        End Get
    End Property

    Private ReadOnly Users As New ListBox With {.Name = "Users", .Location = New Point(10, 10), .Size = New Size(300, 300)}
    Private ReadOnly UserName As New TextBox With {.Name = "UserName", .Location = New Point(320, 10), .Width = 250}
    Private ReadOnly UserStamp As New TextBox With {.Name = "UserStamp", .Location = New Point(320, 40), .Width = 100}

    Public Sub New()
        Dim page As New TabPage("Felhasználók")
        page.Controls.AddRange(New Control() {Users, UserName, UserStamp, New Label With {.Text = "Pecsétszám (orvos)", .Location = New Point(425, 43), .AutoSize = True}})
        Dim buttons = {("B_AddDoctor", "Orvos felvétele"), ("B_AddNurse", "Nővér felvétele"), ("B_RemoveUser", "Törlés")}
        For i = 0 To 2
            Dim b As New Button With {.Name = buttons(i).Item1, .Text = buttons(i).Item2, .Location = New Point(320, 80 + i * 30), .Width = 150}
            AddHandler b.Click, AddressOf UserButton_Click
            page.Controls.Add(b)
        Next
        Controls.OfType(Of TabControl)().Single().TabPages.Add(page)
        AddHandler Load, Sub() ShowUsers()
    End Sub

    Private Sub ShowUsers()
        Users.Items.Clear()
        ' The first start (and a failed connection) opens the dialog before any database is connected.
        If NucleusApplication.NucleusApp.DBConn Is Nothing Then Return
        Users.Items.AddRange(NucleusApplication.NucleusApp.DBConn.RunSqlToList("SELECT RecordKey FROM Data WHERE (RecordType='Orvos' AND Version=2) OR RecordType='Nover' ORDER BY RecordKey").ToArray())
    End Sub

    Private Sub UserButton_Click(sender As Object, e As EventArgs)
        Select Case CType(sender, Button).Name
            Case "B_AddDoctor" : If UserName.Text <> "" AndAlso UserStamp.Text <> "" Then Program.UGY.AddUser(New Orvos(UserStamp.Text, UserName.Text))
            Case "B_AddNurse" : If UserName.Text <> "" Then Program.UGY.AddUser(UserName.Text)
            Case Else : If Users.SelectedItem IsNot Nothing Then Program.UGY.RemoveUser(CStr(Users.SelectedItem))
        End Select
        ShowUsers()
    End Sub

    Protected Overrides Sub SavePraxisData(lic As String, doctor As Orvos)
        MyBase.SavePraxisData(lic, doctor)
        If doctor IsNot Nothing Then Program.UGY.Ugyeletvezeto = doctor
        If NucleusApplication.NucleusApp.LoggedInUser IsNot Nothing Then Program.UGY.SaveLicence(lic)
    End Sub

End Class
