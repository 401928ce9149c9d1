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
        ''' </summary>
        Public Sub InitNucleusNet(port As Integer, useSSL As Boolean, callBack As EventHandler)
            Dim ctx = SynchronizationContext.Current
            Dim report = Sub(msg As String())
                             If ctx Is Nothing Then callBack(msg, EventArgs.Empty) Else ctx.Post(Sub() callBack(msg, EventArgs.Empty), Nothing)
                         End Sub
            NetServer?.Dispose()
            NetServer = New NucleusNet(port, useSSL, False)
            AddHandler NetServer.Logging, Sub(s, e) report({e.Message, e.HTTPResponse})
            NetServer.StartListening()
            If Not NetServer.ListenerIsRunning Then report({"Hiba", NetServer.ErrorMsg})
        End Sub

    End Class

End Namespace
