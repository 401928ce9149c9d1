' Builds a ticked list of patients who have an e-mail address, and on Send mails the same subject
' and text to every distinct ticked address over one SMTP connection. The constructor runs the
' query once, so the list does not change while the window is open. After sending, the window
' closes only when every address succeeded. Otherwise it stays open and reports the failed
' addresses.
Imports telroZo.Nucleus.Common.MailSupport

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The circular e-mail window: lists the practice's registered patients with an e-mail
    ''' address (attribute EMAIL of their contacts record 'Elerhet', master card open), and sends the subject and
    ''' text to the ticked ones through the communicator's account, Config CommClient
    ''' "server|pop3 port|smtp port|address|password|box".
    ''' </summary>
    Partial Public Class MassEMail
        Inherits Form

        Private ReadOnly _list As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .CheckBoxes = True, .FullRowSelect = True}
        Private ReadOnly _subject As New TextBox With {.Dock = DockStyle.Top}
        Private ReadOnly _body As New TextBox With {.Dock = DockStyle.Bottom, .Multiline = True, .Height = 180, .ScrollBars = ScrollBars.Vertical}

        ''' <summary>The window for the patients of the practice (0 = every practice).</summary>
        Public Sub New(praxis As Integer)
            Text = "Körlevél (email) küldése"
            Size = New Size(700, 600)
            StartPosition = FormStartPosition.CenterScreen
            _list.Columns.Add("Beteg", 380) : _list.Columns.Add("E-mail", 260)
            Dim send As New Button With {.Text = "Küldés", .Dock = DockStyle.Bottom}
            AddHandler send.Click, AddressOf SendAll
            Controls.Add(_list)
            Controls.Add(New Label With {.Text = "Tárgy:", .Dock = DockStyle.Top, .AutoSize = True})
            ' Docking is laid out from the back of the z-order. These BringToFront calls let the
            ' send button and body take the bottom and the label the top, put the subject box
            ' under the label, and leave the middle to the list.
            Controls.Add(_subject) : _subject.BringToFront()
            Controls.Add(_body) : Controls.Add(send)
            _list.BringToFront()
            ' A patient is listed when an open master card (Kartonok type starting with "Törzs",
            ' no close date) joins to the contacts row. The name shown is the RecordKey of the
            ' patient's 'SzemAdatok' row. The LIKE only narrows the rows; the EMAIL attribute
            ' itself is read below.
            Dim sql = "SELECT S.RecordKey, D.XML FROM Data D JOIN Kartonok K ON K.Root=D.Root AND K.Type LIKE 'Törzs%' AND K.DateClose IS NULL " &
                      "JOIN Data S ON S.Root=D.Root AND S.RecordType='SzemAdatok' WHERE D.RecordType='Elerhet' AND D.XML LIKE '%EMAIL=%'"
            If praxis > 0 Then sql &= " AND K.Prx=@Prx"
            ' @Prx is passed even when praxis is 0 and the condition is left out.
            Dim t = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(sql & " ORDER BY D.RecordKey", "@Prx", praxis)
            If t Is Nothing Then Return
            For Each r As DataRow In t.Rows
                Dim mail = If(CStr(XElement.Parse(CStr(r("XML"))).Attribute("EMAIL")), "").Trim()
                ' Addresses without "@" are dropped, and every listed row starts ticked.
                If mail.Contains("@") Then _list.Items.Add(New ListViewItem({CStr(r("RecordKey")), mail}) With {.Checked = True})
            Next
        End Sub

        Private Sub SendAll(sender As Object, e As EventArgs)
            ' Distinct sends one mail to an address shared by several ticked patients, so the
            ' counts in the messages count addresses, not patients.
            Dim targets = _list.CheckedItems.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text).Distinct().ToList()
            If targets.Count = 0 OrElse _subject.Text.Trim() = "" Then
                NucleusApplication.ShowWarrning("Körlevél", "Adja meg a levél tárgyát és válasszon címzettet!", Me)
                Return
            End If
            Dim cfg = NucleusApplication.NucleusApp.DBConn.GetConfig("CommClient").Split("|"c)
            Dim port As Integer
            ' Five parts are needed for indexes 0 to 4. Part 2 is the SMTP port, and parts 3 and 4
            ' are the address and the password.
            If cfg.Length < 5 OrElse Not Integer.TryParse(cfg(2), port) Then
                NucleusApplication.ShowWarrning("Körlevél", "A levelezés beállításai hiányoznak (CommClient)!", Me)
                Return
            End If
            Dim failed As New List(Of String)
            Using smtp As New SMTPClient(cfg(0), port, False, cfg(3), cfg(4), cfg(3))
                If Not smtp.Connect() Then
                    NucleusApplication.ShowError("Körlevél", "A levelező szerver nem érhető el: " & smtp.ErrMsg, Me)
                    Return
                End If
                UseWaitCursor = True
                For Each t In targets
                    If Not smtp.SendMail(t, _subject.Text.Trim(), _body.Text) Then failed.Add(t)
                Next
                smtp.DisConnect()
                UseWaitCursor = False
            End Using
            ' The window closes only on full success, so failed addresses can be sent again from
            ' the same window.
            If failed.Count = 0 Then
                NucleusApplication.ShowInfo("Körlevél", $"{targets.Count} levél elküldve.", Me)
                Close()
            Else
                NucleusApplication.ShowWarrning("Körlevél", $"{targets.Count - failed.Count} levél elküldve; nem sikerült:<br/>{String.Join("<br/>", failed)}", Me)
            End If
        End Sub

    End Class

End Namespace
