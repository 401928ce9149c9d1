Imports telroZo.Common
Imports telroZo.Common.nedForms

Namespace telroZo.Nucleus.Common

    ''' <summary>
    ''' A dialog window showing one panel definition (Resources 'nedPanel', the newest version)
    ''' with OK/Cancel buttons, or with a single close button for the panels that work by their
    ''' own buttons and lists. The panel is built at once, so the program can fill it
    ''' (<see cref="GetDialogPanel"/>) before ShowDialog. OK returns DialogResult.OK only when the
    ''' panel's mandatory fields are filled.
    ''' </summary>
    Partial Public Class PanelDialog
        Inherits Form

        Private ReadOnly _panel As nedFormPanel

        ''' <summary>
        ''' Builds the dialog: its panel is announced to the callback ("PanelCreated", as a card's
        ''' panels are) and, unless the callback built it, built from its definition.
        ''' </summary>
        ''' <param name="title">The window's caption.</param>
        ''' <param name="panelName">The panel definition's name (also the panel's Name).</param>
        ''' <param name="root">The root the panel's record belongs to (its RecordRoot).</param>
        ''' <param name="callback">Receives the panel's events.</param>
        ''' <param name="okCancel">True: OK and Cancel buttons; False: a close button only.</param>
        ''' <param name="kartScale">The cards' font size (GUI.KartScale).</param>
        ''' <param name="dpiScale">The screen's DPI scale (GUI.DPIScale).</param>
        Public Sub New(title As String, panelName As String, root As Long, callback As EventHandler, okCancel As Boolean, kartScale As Integer, dpiScale As Single)
            Text = title
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.CenterParent
            Font = New Font(Font.FontFamily, If(kartScale > 0, kartScale, 8))
            Dim app = NucleusApplication.NucleusApp
            Dim version = 1
            Dim v = app.DBConn?.DBClient.RunParametricScalar("SELECT MAX(Version) FROM Resources WHERE ResourceType='nedPanel' AND ResourceName=@N", "@N", panelName)
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then version = CInt(v)
            _panel = New nedFormPanel With {.Name = panelName, .PanelXMLName = panelName, .PanelXMLVersion = version, .RecordRoot = root, .AutoScroll = True}
            Controls.Add(_panel)
            callback?.Invoke(_panel, New oEventArgs("PanelCreated", _panel, panelName))
            If Not _panel.IsInitialized Then
                If Not app.ResMgr.GetPanel(panelName, version, _panel.Descriptor) Then
                    Dim xml = app.DBConn?.DBClient.RunParametricScalar("SELECT XML FROM Resources WHERE ResourceType='nedPanel' AND ResourceName=@N AND Version=@V", "@N", panelName, "@V", version)
                    _panel.Descriptor = app.ResMgr.AddPanel(panelName, version, If(xml Is Nothing OrElse IsDBNull(xml), "", CStr(xml)), app.GUI.Colors)
                End If
                _panel.Initialize(callback)
            End If
            Dim panelSize = _panel.Size
            _panel.Dock = DockStyle.Fill
            Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
            Dim cancel As New Button With {.Text = If(okCancel, "Mégsem", "Bezárás"), .DialogResult = DialogResult.Cancel, .AutoSize = True}
            bar.Controls.Add(cancel)
            CancelButton = cancel
            If okCancel Then
                Dim ok As New Button With {.Text = "OK", .AutoSize = True}
                AddHandler ok.Click, Sub()
                                         If _panel.Validate() Then
                                             DialogResult = DialogResult.OK
                                         Else
                                             NucleusApplication.ShowWarrning(title, "Nincs minden kötelező adat kitöltve!", Me)
                                         End If
                                     End Sub
                bar.Controls.Add(ok)
                AcceptButton = ok
            End If
            Controls.Add(bar)
            ClientSize = New Size(Math.Max(panelSize.Width, 240) + 8, panelSize.Height + bar.Height + 8)
            If dpiScale > 0 AndAlso dpiScale <> 1.0F Then Scale(New SizeF(dpiScale, dpiScale))
        End Sub

        ''' <summary>The dialog's panel.</summary>
        Public Function GetDialogPanel() As nedFormPanel
            Return _panel
        End Function

    End Class

End Namespace
