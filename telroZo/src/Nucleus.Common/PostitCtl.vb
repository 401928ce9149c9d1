Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' The note ("post-it") of a patient on the card: collapsed it covers the place of the anchor
    ''' control, coloured by the note's priority (red urgent, yellow normal, pale with "+" when
    ''' there is no note); a click opens it, and expanded it shows the text and the urgency box.
    ''' The note is kept as the Data record 'Postit' under the patient's root (Parent = root,
    ''' RecordKey = the priority "A" urgent or "B" normal, XML &lt;Record PRIO="…" SZOVEG="…"/&gt;);
    ''' it is saved when the note is collapsed or the control is disposed, and an emptied note
    ''' is deleted.
    ''' </summary>
    Public Class PostitCtl
        Inherits UserControl

        Private Const RecType As String = "Postit"
        Private ReadOnly _root As Long
        Private ReadOnly _small As Size
        Private ReadOnly _scale As Decimal
        Private _id As Long
        Private _prio As String = ""
        Private _szoveg As String = ""
        Private _expanded As Boolean
        Private ReadOnly _box As New TextBox With {.Multiline = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Vertical, .BorderStyle = BorderStyle.None, .Visible = False}
        Private ReadOnly _surgos As New CheckBox With {.Text = "Sürgős", .AutoSize = True}
        Private ReadOnly _bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 26, .WrapContents = False, .Visible = False}
        Private ReadOnly _tip As New ToolTip

        ''' <summary>The note of the patient <paramref name="root"/> at the place of <paramref name="anchor"/>; expanded eight times the anchor's size.</summary>
        Public Sub New(root As Long, anchor As Control)
            Me.New(root, anchor, 8D)
        End Sub

        ''' <summary>The note of the patient <paramref name="root"/> at the place of <paramref name="anchor"/>; expanded <paramref name="scale"/> times the anchor's size.</summary>
        Public Sub New(root As Long, anchor As Control, scale As Decimal)
            _root = root
            _scale = Math.Max(1D, scale)
            _small = If(anchor Is Nothing OrElse anchor.Width <= 0 OrElse anchor.Height <= 0, New Size(16, 24), anchor.Size)
            If anchor IsNot Nothing Then Location = anchor.Location : Me.Anchor = anchor.Anchor
            Name = "POSTIT"
            Dim bezar As New Button With {.Text = "×", .Width = 24, .Height = 22, .FlatStyle = FlatStyle.Flat}
            AddHandler bezar.Click, Sub() Collapse()
            _bar.Controls.AddRange({_surgos, bezar})
            AddHandler _surgos.CheckedChanged, Sub() BackColor = Szin(If(_surgos.Checked, "A", "B"))
            Controls.Add(_box)
            Controls.Add(_bar)
            LoadNote()
            Collapse()
        End Sub

        Private Sub LoadNote()
            Dim row = If(_root > 0, NucleusApplication.NucleusApp.DBConn?.DBClient.RunSqlToRow("SELECT ID, RecordKey, XML FROM Data WHERE Root=@Root AND RecordType=@T ORDER BY ID DESC", "@Root", _root, "@T", RecType), Nothing)
            If row Is Nothing Then Return
            _id = CLng(row(0))
            _prio = If(IsDBNull(row(1)), "", CStr(row(1)))
            _szoveg = XmlFunctions.GetXMLAttribute(If(IsDBNull(row(2)), "", CStr(row(2))), "SZOVEG")
        End Sub

        Private Shared Function Szin(prio As String) As Color
            Select Case prio
                Case "A" : Return Color.Salmon
                Case "" : Return Color.LightYellow
                Case Else : Return Color.Khaki
            End Select
        End Function

        ''' <summary>The priority of the note: "A" urgent, "B" normal, "" when there is none.</summary>
        Public Function GetPrio() As String
            Return _prio
        End Function

        ''' <summary>Opens the note for reading and editing.</summary>
        Public Sub Expand()
            _expanded = True
            _box.Text = _szoveg
            _surgos.Checked = _prio = "A"
            BackColor = Szin(If(_prio = "", "B", _prio))
            _box.BackColor = BackColor
            Size = New Size(Math.Max(180, CInt(_small.Width * _scale)), Math.Max(120, CInt(_small.Height * _scale)))
            _bar.Visible = True : _box.Visible = True
            _tip.SetToolTip(Me, Nothing)
            BringToFront()
            _box.Focus()
        End Sub

        ''' <summary>Saves the note and shrinks it back to the anchor's place.</summary>
        Public Sub Collapse()
            If _expanded Then Save()
            _expanded = False
            _bar.Visible = False : _box.Visible = False
            Size = _small
            BackColor = Szin(_prio)
            _tip.SetToolTip(Me, If(_szoveg = "", "Megjegyzés hozzáadása", _szoveg))
            Invalidate()
        End Sub

        ''' <summary>Stores the edited note (deletes it when emptied); a patient not saved yet keeps it in memory only.</summary>
        Private Sub Save()
            Dim szoveg = _box.Text.Trim()
            Dim prio = If(szoveg = "", "", If(_surgos.Checked, "A", "B"))
            If szoveg = _szoveg AndAlso prio = _prio Then Return
            _szoveg = szoveg : _prio = prio
            Dim db = NucleusApplication.NucleusApp.DBConn
            If _root <= 0 OrElse db Is Nothing Then Return
            If szoveg = "" Then
                If _id > 0 Then db.DBClient.RunParametricSql("DELETE FROM Data WHERE ID=@ID", "@ID", _id)
                _id = 0
                Return
            End If
            Dim xml = New XElement("Record", New XAttribute("PRIO", prio), New XAttribute("SZOVEG", szoveg)).ToString(SaveOptions.DisableFormatting)
            If _id > 0 AndAlso db.RunSqlUpdtRecord(_id, RecType, 1, prio, _root, _root, xml) > 0 Then Return
            _id = Math.Max(0L, db.RunSqlAddRecord(RecType, 1, prio, _root, _root, xml))
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            If Not _expanded Then Expand()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            ControlPaint.DrawBorder(e.Graphics, ClientRectangle, Color.DarkGoldenrod, ButtonBorderStyle.Solid)
            If _expanded Then Return
            Dim jel = If(_szoveg = "", "+", If(_prio = "A", "!", "…"))
            TextRenderer.DrawText(e.Graphics, jel, Font, ClientRectangle, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                If _expanded Then Save()
                _tip.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
