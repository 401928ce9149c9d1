Imports System.Threading
Imports telroZo.Nucleus.Common.Net

Namespace telroZo.Nucleus

    Partial Public Class NucleusApplication

        ''' <summary>The Nucleus NET listener that this front-end runs (Nothing when it runs none).</summary>
        Public Property NetServer As NucleusNet

        ''' <summary>
        ''' Starts the Nucleus NET listener of this computer on the port. The callback gets a
        ''' String array as sender: {message, HTTP response} for each request, {"Hiba", text} for an
        ''' error or when the listener could not start; it runs on the thread that called this.
        ''' Each of them is also listed in the server's status window, AppForms.NetKonzol.
        ''' </summary>
        Public Sub InitNucleusNet(port As Integer, useSSL As Boolean, callBack As EventHandler)
            Dim ctx = SynchronizationContext.Current
            If AppForms.NetKonzol Is Nothing Then AppForms.NetKonzol = New NetConsole
            Dim konzol = CType(AppForms.NetKonzol, NetConsole)
            konzol.Port = port
            Dim report = Sub(msg As String())
                             Dim show = Sub()
                                            konzol.AddLine(msg)
                                            callBack(msg, EventArgs.Empty)
                                        End Sub
                             If ctx Is Nothing Then show() Else ctx.Post(Sub() show(), Nothing)
                         End Sub
            NetServer?.Dispose()
            NetServer = New NucleusNet(port, useSSL, False)
            AddHandler NetServer.Logging, Sub(s, e) report({e.Message, e.HTTPResponse})
            NetServer.StartListening()
            If Not NetServer.ListenerIsRunning Then report({"Hiba", NetServer.ErrorMsg})
        End Sub

        ''' <summary>
        ''' The status window of the Nucleus NET listener (AppForms.NetKonzol): its port and state,
        ''' and the requests served and errors, newest first. Closing it only hides it.
        ''' </summary>
        Private NotInheritable Class NetConsole
            Inherits Form

            Private ReadOnly _State As New Label With {.Name = "NetState", .Dock = DockStyle.Top, .Height = 24}
            Private ReadOnly _List As New ListView With {.Name = "NetLog", .Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

            ''' <summary>The port the listener was started on.</summary>
            Public Property Port As Integer

            Public Sub New()
                Text = "Nucleus <NET> szerver státusz"
                Size = New Size(640, 320)
                ShowInTaskbar = False
                _List.Columns.Add("Időpont", 130)
                _List.Columns.Add("Kérés", 300)
                _List.Columns.Add("Válasz", 180)
                Controls.Add(_List)
                Controls.Add(_State)
            End Sub

            ''' <summary>Shows the listener's state when the window comes up.</summary>
            Protected Overrides Sub OnVisibleChanged(e As EventArgs)
                Dim srv = NucleusApp.NetServer
                _State.Text = If(srv IsNot Nothing AndAlso srv.ListenerIsRunning, $"A szerver fut, port: {Port}", $"A szerver nem fut. {srv?.ErrorMsg}")
                MyBase.OnVisibleChanged(e)
            End Sub

            ''' <summary>Lists one report of the listener: {request, response} or {"Hiba", text}.</summary>
            Public Sub AddLine(msg As String())
                If IsDisposed Then Return
                _List.Items.Insert(0, New ListViewItem({Now.ToString("yyyy.MM.dd HH:mm:ss"), msg(0), If(msg.Length > 1, msg(1), "")}))
            End Sub

            Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
                If e.CloseReason = CloseReason.UserClosing Then
                    e.Cancel = True
                    Hide()
                End If
                MyBase.OnFormClosing(e)
            End Sub
        End Class

    End Class

End Namespace
