Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text

Namespace telroZo.Nucleus.Common.MailSupport

    ''' <summary>
    ''' A line-based connection to a mail server: plain TCP, or TLS from the first byte when secure.
    ''' The POP3 and SMTP clients share it.
    ''' </summary>
    Public MustInherit Class MailConnection
        Implements IDisposable

        Protected ReadOnly Server As String
        Protected ReadOnly Port As Integer
        Protected ReadOnly Secure As Boolean
        Protected ReadOnly User As String
        Protected ReadOnly Password As String
        Private _Client As TcpClient
        Private _Stream As Stream
        Private _Reader As StreamReader

        ''' <summary>The last error: the server's answer or the network's message.</summary>
        Public Property ErrMsg As String = ""

        Protected Sub New(server As String, port As Integer, secure As Boolean, user As String, password As String)
            Me.Server = server
            Me.Port = port
            Me.Secure = secure
            Me.User = user
            Me.Password = password
        End Sub

        ''' <summary>True while the connection to the server is open.</summary>
        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _Client IsNot Nothing AndAlso _Client.Connected
            End Get
        End Property

        ''' <summary>Opens the connection; false (and ErrMsg) when the server can't be reached.</summary>
        Protected Function Open() As Boolean
            Try
                _Client = New TcpClient()
                _Client.ReceiveTimeout = 30000
                _Client.SendTimeout = 30000
                _Client.Connect(Server, Port)
                _Stream = _Client.GetStream()
                If Secure Then
                    Dim ssl As New SslStream(_Stream, False)
                    ssl.AuthenticateAsClient(Server)
                    _Stream = ssl
                End If
                _Reader = New StreamReader(_Stream, Encoding.UTF8, False)
                Return True
            Catch ex As Exception
                ErrMsg = ex.Message
                Close()
                Return False
            End Try
        End Function

        ''' <summary>Closes the connection without a word to the server.</summary>
        Protected Sub Close()
            If _Reader IsNot Nothing Then _Reader.Dispose()
            If _Stream IsNot Nothing Then _Stream.Dispose()
            If _Client IsNot Nothing Then _Client.Close()
            _Reader = Nothing
            _Stream = Nothing
            _Client = Nothing
        End Sub

        ''' <summary>One line from the server without its line end; Nothing when the connection is lost.</summary>
        Protected Function ReadLine() As String
            Try
                Dim line = _Reader.ReadLine()
                If line Is Nothing Then ErrMsg = "A kapcsolat megszakadt."
                Return line
            Catch ex As Exception
                ErrMsg = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>Sends text as it is (the caller adds the line ends); false when the connection is lost.</summary>
        Protected Function Write(text As String) As Boolean
            Try
                Dim buf = Encoding.UTF8.GetBytes(text)
                _Stream.Write(buf, 0, buf.Length)
                _Stream.Flush()
                Return True
            Catch ex As Exception
                ErrMsg = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>Closes the connection.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

End Namespace
