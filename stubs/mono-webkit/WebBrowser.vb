' Stand-in for the browser engine of Mono's WebBrowser control: Mono.WebBrowser's Manager creates
' Mono.WebKit.WebBrowser from the assembly mono-webkit when MONO_BROWSER_ENGINE=webkit is set.
Imports System.Net
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

Namespace Mono.WebKit

    ''' <summary>
    ''' The engine that the Manager creates and casts to IWebBrowser. That interface holds an event
    ''' whose handler returns a value (CreateNewWindow), which Visual Basic cannot declare; so creating
    ''' this class gives a proxy (<see cref="EngineAttribute"/>) that is an IWebBrowser and answers
    ''' each call with the <see cref="Engine"/>'s member of that name.
    ''' </summary>
    <Engine>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    ''' <summary>Creates the proxy in place of a <see cref="WebBrowser"/>.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class EngineAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return CType(New EngineProxy().GetTransparentProxy(), MarshalByRefObject)
        End Function
    End Class

    ''' <summary>
    ''' Passes the control's calls to an <see cref="Engine"/>: a method or property by its name and
    ''' parameters, the adding or removing of an event's handler to the engine's handlers. It is a
    ''' proxy of a plain MarshalByRefObject (the casts are answered by CanCastTo): Mono calls a
    ''' context-bound proxy's methods on the object itself where it takes the call as made in the
    ''' object's context, as it does for the control's finalizer (Shutdown) after Environment.Exit,
    ''' and an interface's method has no body there.
    ''' </summary>
    Friend Class EngineProxy
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Private ReadOnly _engine As New Engine

        Public Sub New()
            MyBase.New(GetType(MarshalByRefObject))
        End Sub

        Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return fromType Is GetType(IWebBrowser) OrElse fromType.IsInstanceOfType(_engine)
        End Function

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            If TypeOf msg Is IConstructionCallMessage Then
                Return EnterpriseServicesHelper.CreateConstructionReturnMessage(CType(msg, IConstructionCallMessage), CType(GetTransparentProxy(), MarshalByRefObject))
            End If
            Dim c = CType(msg, IMethodCallMessage)
            Try
                Dim result As Object = Nothing
                If c.MethodName.StartsWith("add_") Then
                    _engine.Listen(c.MethodName.Substring(4), CType(c.Args(0), [Delegate]), True)
                ElseIf c.MethodName.StartsWith("remove_") Then
                    _engine.Listen(c.MethodName.Substring(7), CType(c.Args(0), [Delegate]), False)
                Else
                    result = GetType(Engine).GetMethod(c.MethodName, CType(c.MethodSignature, Type())).Invoke(_engine, c.Args)
                End If
                Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
            Catch ex As TargetInvocationException
                Return New ReturnMessage(ex.InnerException, c)
            End Try
        End Function
    End Class

    ''' <summary>
    ''' A plain engine: it keeps the page written into its document (Write, DocumentText, Render),
    ''' shows the page's text in the control with its links, and navigates: an address given to the
    ''' control (Navigate, a link clicked) starts a load that the control reports as Navigating, then
    ''' the load finishes at once. about:blank empties the page; no other address is fetched, the page
    ''' stays (the program's own links are "about:…"). A reload finishes with the page kept.
    ''' </summary>
    Friend Class Engine
        Implements INavigation

        Private ReadOnly _document As New Document(Me)
        Private ReadOnly _handlers As New Dictionary(Of String, [Delegate])
        Private _view As LinkLabel

        ''' <summary>Binds the engine to the control's window: the page's text shows in it.</summary>
        Public Function Load(handle As IntPtr, width As Integer, height As Integer) As Boolean
            Dim host = Control.FromHandle(handle)
            If host IsNot Nothing Then
                _view = New LinkLabel With {.Dock = DockStyle.Fill, .AutoSize = False, .BackColor = SystemColors.Window}
                AddHandler _view.LinkClicked, Sub(s, e) Go(CStr(e.Link.LinkData))
                host.Controls.Add(_view)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Adds (or removes) a handler of the event name. A new engine holds the empty page
        ''' about:blank: the first handler of LoadFinished hears that load finish.
        ''' </summary>
        Friend Sub Listen(name As String, handler As [Delegate], add As Boolean)
            Dim old As [Delegate] = Nothing
            _handlers.TryGetValue(name, old)
            _handlers(name) = If(add, [Delegate].Combine(old, handler), [Delegate].Remove(old, handler))
            If add AndAlso name = "LoadFinished" AndAlso old Is Nothing Then CType(handler, LoadFinishedEventHandler)(Me, New LoadFinishedEventArgs("about:blank"))
        End Sub

        Private Function Handler(name As String) As [Delegate]
            Dim d As [Delegate] = Nothing
            _handlers.TryGetValue(name, d)
            Return d
        End Function

        ''' <summary>Loads url: reports its start, empties the page for about:blank and finishes.</summary>
        Public Sub Go(url As String) Implements INavigation.Go
            CType(Handler("LoadStarted"), LoadStartedEventHandler)?.Invoke(Me, New LoadStartedEventArgs(url, ""))
            If url = "about:blank" Then _document.Html = ""
            Finish(url)
        End Sub

        Public Sub Go(url As String, flags As LoadFlags) Implements INavigation.Go
            Go(url)
        End Sub

        ''' <summary>Loads the page again: it stays as it is.</summary>
        Public Sub Reload() Implements INavigation.Reload
            Finish(_document.Url)
        End Sub

        Public Sub Reload(opt As ReloadOption) Implements INavigation.Reload
            Reload()
        End Sub

        Private Sub Finish(url As String)
            _document.Url = url
            _document.Closed = True
            CType(Handler("LoadCommited"), LoadCommitedEventHandler)?.Invoke(Me, New LoadCommitedEventArgs(url))
            CType(Handler("LoadFinished"), LoadFinishedEventHandler)?.Invoke(Me, New LoadFinishedEventArgs(url))
        End Sub

        ''' <summary>Shows the page as text: blocks on their own lines, cells apart, links as links.</summary>
        Friend Sub Show(html As String)
            If _view Is Nothing OrElse _view.IsDisposed Then Return
            Dim text As New StringBuilder, href As String = Nothing, linkStart = 0
            Dim links As New List(Of LinkLabel.Link)
            Dim body = Regex.Replace(html, "<(head|script|style)\b.*?</\1\s*>|<!--.*?-->|<!DOCTYPE[^>]*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            For Each m As Match In Regex.Matches(body, "<(/?)(\w+)([^>]*)>|[^<]+")
                If Not m.Groups(2).Success Then
                    text.Append(WebUtility.HtmlDecode(Regex.Replace(m.Value, "\s+", " ")))
                    Continue For
                End If
                Select Case m.Groups(2).Value.ToLowerInvariant()
                    Case "br", "p", "div", "tr", "table", "li", "h1", "h2", "h3", "h4" : If text.Length > 0 AndAlso text(text.Length - 1) <> vbLf Then text.Append(vbLf)
                    Case "td", "th" : If m.Groups(1).Value = "" AndAlso text.Length > 0 AndAlso text(text.Length - 1) <> vbLf Then text.Append(vbTab)
                    Case "a"
                        If m.Groups(1).Value = "" Then
                            href = WebUtility.HtmlDecode(Regex.Match(m.Groups(3).Value, "href\s*=\s*[""']([^""']*)").Groups(1).Value)
                            linkStart = text.Length
                        ElseIf href <> "" Then
                            links.Add(New LinkLabel.Link(linkStart, text.Length - linkStart, href))
                            href = Nothing
                        End If
                End Select
            Next
            _view.Links.Clear()
            _view.Text = text.ToString()
            For Each l In links
                _view.Links.Add(l)
            Next
        End Sub

        Public ReadOnly Property Document As IDocument
            Get
                Return _document
            End Get
        End Property

        Public ReadOnly Property Navigation As INavigation
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Initialized As Boolean = True

        ''' <summary>Renders html as the page.</summary>
        Public Sub Render(html As String)
            _document.Html = html
        End Sub

        Public Sub Render(html As String, uri As String, contentType As String)
            Render(html)
        End Sub

        Public Sub Render(data As Byte())
            Render(Encoding.UTF8.GetString(data))
        End Sub

        ' What the control calls that a page of text needs nothing for.
        Public Sub Shutdown()
        End Sub
        Public Sub FocusIn(focus As FocusOption)
        End Sub
        Public Sub FocusOut()
        End Sub
        Public Sub Activate()
        End Sub
        Public Sub Deactivate()
        End Sub
        Public Sub Resize(width As Integer, height As Integer)
        End Sub
        Public Sub ExecuteScript(script As String)
        End Sub
        Public ReadOnly Property Window As IWindow
        Public Property Offline As Boolean

        ' No history: each load replaces the page.
        Public Sub Home() Implements INavigation.Home
            Go("about:blank")
        End Sub
        Public Sub [Stop]() Implements INavigation.Stop
        End Sub
        Public Function Back() As Boolean Implements INavigation.Back
            Return False
        End Function
        Public Function Forward() As Boolean Implements INavigation.Forward
            Return False
        End Function
        Public Sub Go(index As Integer) Implements INavigation.Go
        End Sub
        Public Sub Go(index As Integer, relative As Boolean) Implements INavigation.Go
        End Sub
        Public ReadOnly Property CanGoBack As Boolean Implements INavigation.CanGoBack
        Public ReadOnly Property CanGoForward As Boolean Implements INavigation.CanGoForward
        Public ReadOnly Property HistoryCount As Integer Implements INavigation.HistoryCount

    End Class

End Namespace
