Imports System.Net
Imports System.Text.RegularExpressions
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

#Region "Message windows"

        ''' <summary>
        ''' Turns the HTML-marked messages into plain text: &lt;br/&gt; and paragraph ends become
        ''' line breaks, other tags are dropped and entities decoded.
        ''' </summary>
        Friend Shared Function HtmlToText(html As String) As String
            If String.IsNullOrEmpty(html) Then Return ""
            Dim s = Regex.Replace(html, "<\s*br\s*/?\s*>|</\s*(p|div|li)\s*>", vbCrLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]*>", "")
            Return WebUtility.HtmlDecode(s).Trim(ControlChars.Cr, ControlChars.Lf)
        End Function

        ''' <summary>
        ''' The window that a message is shown over: the owner control's form. A form that is not a dialog
        ''' yet (shown only to own the message, then hidden and opened as a dialog, as the settings dialogs'
        ''' ShowDialogMsg does) is enabled when it comes back as a dialog: Mono's ShowDialog disables every
        ''' form that was loaded before, the dialog itself too, and leaves it grey for good.
        ''' </summary>
        Private Shared Function OwnerOf(owner As Object) As IWin32Window
            Dim c = TryCast(owner, Control)
            If c IsNot Nothing Then
                If c.IsDisposed OrElse Not c.IsHandleCreated Then Return Nothing
                Dim f = c.FindForm()
                If f IsNot Nothing AndAlso Not f.Modal Then
                    RemoveHandler f.VisibleChanged, AddressOf EnableAsDialog
                    AddHandler f.VisibleChanged, AddressOf EnableAsDialog
                End If
                Return If(CType(f, IWin32Window), c)
            End If
            Return TryCast(owner, IWin32Window)
        End Function

        Private Shared Sub EnableAsDialog(sender As Object, e As EventArgs)
            Dim f = CType(sender, Form)
            If Not f.Visible OrElse Not f.Modal Then Return
            RemoveHandler f.VisibleChanged, AddressOf EnableAsDialog
            f.Enabled = True
        End Sub

        Private Shared Function Box(owner As Object, msg As String, title As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Dim w = OwnerOf(owner)
            Dim text = HtmlToText(msg)
            If w Is Nothing Then Return MessageBox.Show(text, If(title, ""), buttons, icon)
            Return MessageBox.Show(w, text, If(title, ""), buttons, icon)
        End Function

        ''' <summary>Shows a warning with no title.</summary>
        Public Shared Sub ShowWarrning(msg As String)
            Box(Nothing, msg, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

        ''' <summary>
        ''' Shows a warning: <c>(msg, owner)</c>, or <c>(title, msg)</c> when the second argument
        ''' is a string.
        ''' </summary>
        Public Shared Sub ShowWarrning(msg As String, owner As Object)
            If TypeOf owner Is String Then
                Box(Nothing, CStr(owner), msg, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Else
                Box(owner, msg, "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Sub

        ''' <summary>Shows a warning with a title over the owner window (Nothing = none).</summary>
        Public Shared Sub ShowWarrning(title As String, msg As String, owner As Object)
            Box(owner, msg, title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Sub

        ''' <summary>
        ''' Shows a warning with a button for each command besides OK. A command's button runs the
        ''' command and answers Yes; OK answers Ok.
        ''' </summary>
        Public Shared Function ShowWarrning(title As String, msg As String, commands As Command(), owner As Object) As eTaskDialogResult
            Using dlg As New CommandDialog(title, HtmlToText(msg), commands)
                Dim w = OwnerOf(owner)
                If w Is Nothing Then dlg.ShowDialog() Else dlg.ShowDialog(w)
                If dlg.Chosen IsNot Nothing Then
                    dlg.Chosen.Execute()
                    Return eTaskDialogResult.Yes
                End If
                Return If(dlg.DialogResult = DialogResult.OK, eTaskDialogResult.Ok, eTaskDialogResult.Close)
            End Using
        End Function

        ''' <summary>
        ''' Shows an information: <c>(msg, owner)</c>, or <c>(title, msg)</c> when the second
        ''' argument is a string.
        ''' </summary>
        Public Shared Sub ShowInfo(msg As String, owner As Object)
            If TypeOf owner Is String Then
                Box(Nothing, CStr(owner), msg, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Box(owner, msg, "", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Sub

        ''' <summary>Shows an information with a title.</summary>
        Public Shared Sub ShowInfo(title As String, msg As String, owner As Object)
            Box(owner, msg, title, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub

        ''' <summary>Shows an error message.</summary>
        Public Shared Sub ShowError(title As String, msg As String, Optional owner As Object = Nothing)
            Box(owner, msg, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>Asks a yes/no question; True = yes.</summary>
        Public Shared Function ShowYesNoQuestion(title As String, msg As String, Optional owner As Object = Nothing) As Boolean
            Return Box(owner, msg, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
        End Function

        ''' <summary>
        ''' Shows a message with OK and Cancel; <paramref name="caption"/> heads the text. True = OK.
        ''' </summary>
        Public Shared Function ShowOkCancelDialog(title As String, msg As String, caption As String, owner As Object) As Boolean
            Dim text = If(String.IsNullOrEmpty(caption) OrElse caption = title, msg, $"<b>{caption}</b><br/><br/>{msg}")
            Return Box(owner, text, title, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.OK
        End Function

        ''' <summary>
        ''' The warning window with command buttons.
        ''' </summary>
        Private NotInheritable Class CommandDialog
            Inherits Form

            ''' <summary>The command whose button was clicked, Nothing for OK or close.</summary>
            Public Property Chosen As Command

            Public Sub New(title As String, text As String, commands As Command())
                Me.Text = If(title, "")
                FormBorderStyle = FormBorderStyle.FixedDialog
                MinimizeBox = False : MaximizeBox = False : ShowInTaskbar = False
                StartPosition = FormStartPosition.CenterParent
                AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
                Dim lbl As New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(460, 0), .Margin = New Padding(12)}
                Dim buttons As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .AutoSize = True, .Dock = DockStyle.Fill}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .AutoSize = True}
                buttons.Controls.Add(ok)
                AcceptButton = ok
                For Each cmd In If(commands, New Command() {})
                    If cmd Is Nothing Then Continue For
                    Dim c = cmd
                    Dim b As New Button With {.Text = If(String.IsNullOrEmpty(c.Text), c.Name, c.Text), .AutoSize = True, .Enabled = c.Enabled}
                    AddHandler b.Click, Sub()
                                            Chosen = c
                                            DialogResult = DialogResult.Yes
                                        End Sub
                    buttons.Controls.Add(b)
                Next
                Dim layout As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 1, .Dock = DockStyle.Fill}
                layout.Controls.Add(lbl)
                layout.Controls.Add(buttons)
                Controls.Add(layout)
            End Sub
        End Class

#End Region

#Region "Help pages"

        ''' <summary>
        ''' Shows a help page, release notes or a message page in a window titled "title - subtitle". The page is
        ''' fetched first: one that can't be had is told in a warning. A browser control shows it; where the
        ''' browser has no engine (Mono's has none) the page's text is shown.
        ''' </summary>
        ''' <param name="modal">Wait until the window is closed.</param>
        ''' <param name="url">The page's address.</param>
        ''' <param name="title">The window's title.</param>
        ''' <param name="subtitle">Added to the title ("" = none).</param>
        ''' <param name="toolbar">Show back/forward buttons for browsing a table of contents.</param>
        Public Sub ShowHelp(modal As Boolean, url As String, title As String, subtitle As String, toolbar As Boolean)
            If String.IsNullOrEmpty(url) Then Return
            Dim html As String
            Try
                Using wc As New WebClient With {.Encoding = Text.Encoding.UTF8}
                    html = wc.DownloadString(url)
                End Using
            Catch ex As Exception
                AddLogEntry(1, $"A súgó oldal nem nyitható meg ({url}): {ex.Message}")
                ShowWarrning(title, $"A súgó oldal nem érhető el:<br/>{url}<br/>{ex.Message}", Nothing)
                Return
            End Try
            Dim frm As New Form With {.Text = If(String.IsNullOrEmpty(subtitle), title, $"{title} - {subtitle}"),
                                      .Size = New Size(900, 700), .StartPosition = FormStartPosition.CenterScreen}
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                html = Regex.Replace(html, "<head.*?</head>|<script.*?</script>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                html = Regex.Replace(Regex.Replace(html, "\s+", " "), "</\s*(h\d|ul|ol|tr)\s*>", "$0<br/>", RegexOptions.IgnoreCase)
                frm.Controls.Add(New RichTextBox With {.Name = "HelpText", .Dock = DockStyle.Fill, .ReadOnly = True, .Text = HtmlToText(html)})
            Else
                Dim browser As New WebBrowser With {.Dock = DockStyle.Fill}
                frm.Controls.Add(browser)
                If toolbar Then
                    Dim bar As New ToolStrip With {.Dock = DockStyle.Top}
                    bar.Items.Add("<", Nothing, Sub() browser.GoBack())
                    bar.Items.Add(">", Nothing, Sub() browser.GoForward())
                    frm.Controls.Add(bar)
                End If
                browser.Navigate(url)
            End If
            If modal Then
                frm.ShowDialog()
                frm.Dispose()
            Else
                frm.Show()
            End If
        End Sub

#End Region

#Region "Alerts, toasts and popups"

        ''' <summary>
        ''' Shows a short note at the bottom right of the screen for five seconds, without taking
        ''' the focus.
        ''' </summary>
        Public Shared Sub ShowDesktopAlert(text As String, image As AlertImage, Optional color As eDesktopAlertColor = eDesktopAlertColor.Default)
            Dim back = Drawing.Color.SteelBlue
            Select Case color
                Case eDesktopAlertColor.Green : back = Drawing.Color.ForestGreen
                Case eDesktopAlertColor.Red : back = Drawing.Color.Firebrick
                Case eDesktopAlertColor.Orange, eDesktopAlertColor.DarkOrange : back = Drawing.Color.DarkOrange
                Case eDesktopAlertColor.Gray : back = Drawing.Color.DimGray
                Case eDesktopAlertColor.Magenta, eDesktopAlertColor.Purple : back = Drawing.Color.Purple
                Case eDesktopAlertColor.Cyan, eDesktopAlertColor.Teal : back = Drawing.Color.Teal
            End Select
            Dim alert As New AlertWindow(HtmlToText(text), back)
            alert.Show()
        End Sub

        Private NotInheritable Class AlertWindow
            Inherits Form

            Private ReadOnly _timer As New Timer With {.Interval = 5000}

            Public Sub New(text As String, back As Color)
                FormBorderStyle = FormBorderStyle.None
                ShowInTaskbar = False : TopMost = True
                StartPosition = FormStartPosition.Manual
                BackColor = back
                Size = New Size(320, 80)
                Dim area = Screen.PrimaryScreen.WorkingArea
                Location = New Point(area.Right - Width - 8, area.Bottom - Height - 8)
                Controls.Add(New Label With {.Text = text, .ForeColor = Drawing.Color.White, .Dock = DockStyle.Fill,
                                             .TextAlign = ContentAlignment.MiddleCenter, .Padding = New Padding(8)})
                AddHandler _timer.Tick, Sub()
                                            _timer.Stop()
                                            Close()
                                        End Sub
                _timer.Start()
            End Sub

            Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
                Get
                    Return True
                End Get
            End Property

            Protected Overrides Sub Dispose(disposing As Boolean)
                If disposing Then _timer.Dispose()
                MyBase.Dispose(disposing)
            End Sub
        End Class

        Private Shared _toolTip As ToolTip

        ''' <summary>
        ''' Shows a short note (HTML-marked) over a control for a few seconds.
        ''' </summary>
        ''' <param name="ctl">The control the note points at.</param>
        ''' <param name="html">The note.</param>
        ''' <param name="colorName">Text colour name (Nothing = default).</param>
        Public Shared Sub ShowToast(ctl As Control, html As String, Optional colorName As String = Nothing)
            If ctl Is Nothing OrElse ctl.IsDisposed Then Return
            If _toolTip Is Nothing Then _toolTip = New ToolTip With {.OwnerDraw = False}
            _toolTip.ForeColor = If(String.IsNullOrEmpty(colorName), SystemColors.InfoText, Drawing.Color.FromName(colorName))
            _toolTip.Show(HtmlToText(html), ctl, 8, 8, 4000)
        End Sub

        Private Shared _popup As ToolStripDropDown

        ''' <summary>True while a popup of <see cref="ShowPopup(Control, Control)"/> is open.</summary>
        Public Shared Function IsPopupVisible() As Boolean
            Return _popup IsNot Nothing AndAlso Not _popup.IsDisposed AndAlso _popup.Visible
        End Function

        ''' <summary>
        ''' Opens a control (a list, calendar, chart …) in a popup under the target control. The
        ''' popup closes when it loses the focus.
        ''' </summary>
        Public Shared Sub ShowPopup(content As Control, target As Control)
            ShowPopup(content, target, New Point(0, If(target Is Nothing, 0, target.Height)), ToolStripDropDownDirection.BelowRight)
        End Sub

        ''' <summary>
        ''' Opens a popup under the target; <paramref name="fieldName"/> names the field the chosen
        ''' value belongs to (kept in the popup's Tag).
        ''' </summary>
        Public Shared Sub ShowPopup(content As Control, target As Control, fieldName As String)
            ShowPopup(content, target)
            If _popup IsNot Nothing Then _popup.Tag = fieldName
        End Sub

        ''' <summary>
        ''' Opens a popup at a point of the target in the given direction.
        ''' </summary>
        Public Shared Sub ShowPopup(content As Control, target As Control, location As Point, direction As ToolStripDropDownDirection)
            If content Is Nothing Then Return
            If IsPopupVisible() Then _popup.Close()
            Dim host As New ToolStripControlHost(content) With {.Margin = Padding.Empty, .Padding = Padding.Empty, .AutoSize = False, .Size = content.Size}
            _popup = New ToolStripDropDown With {.Padding = Padding.Empty, .AutoClose = True}
            _popup.Items.Add(host)
            If target Is Nothing Then
                _popup.Show(Cursor.Position, direction)
            Else
                _popup.Show(target, location, direction)
            End If
            content.Focus()
        End Sub

#End Region

    End Class

End Namespace
