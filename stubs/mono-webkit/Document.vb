' Stand-in for the browser engine of Mono's WebBrowser control: the page's document and its root
' element, which keep the page's HTML as the control writes it and reads it back.
Imports Mono.WebBrowser.DOM

Namespace Mono.WebKit

    ''' <summary>
    ''' A node of the page. The stand-in keeps the page as its HTML, not as a tree: a node has no
    ''' children, attributes or events of its own.
    ''' </summary>
    Public MustInherit Class Node
        Implements INode

        Public Overrides Function GetHashCode() As Integer Implements INode.GetHashCode
            Return MyBase.GetHashCode()
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean Implements INode.Equals
            Return ReferenceEquals(Me, obj)
        End Function
        ''' <summary>
        ''' InsertBefore, ReplaceChild, RemoveChild and AppendChild return Nothing and leave the
        ''' page unchanged, while a DOM node's methods of these names change its children and return
        ''' the node concerned.
        ''' </summary>
        Public Function InsertBefore(newChild As INode, refChild As INode) As INode Implements INode.InsertBefore
            Return Nothing
        End Function
        Public Function ReplaceChild(newChild As INode, oldChild As INode) As INode Implements INode.ReplaceChild
            Return Nothing
        End Function
        Public Function RemoveChild(child As INode) As INode Implements INode.RemoveChild
            Return Nothing
        End Function
        Public Function AppendChild(child As INode) As INode Implements INode.AppendChild
            Return Nothing
        End Function
        ''' <summary>
        ''' FireEvent and the handler methods do nothing and the events below are never raised, so
        ''' no handler given to a node here ever runs.
        ''' </summary>
        Public Sub FireEvent(eventName As String) Implements INode.FireEvent
        End Sub
        Public Sub AttachEventHandler(eventName As String, handler As EventHandler) Implements INode.AttachEventHandler
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As EventHandler) Implements INode.DetachEventHandler
        End Sub
        Public Sub AttachEventHandler(eventName As String, handler As [Delegate]) Implements INode.AttachEventHandler
        End Sub
        Public Sub DetachEventHandler(eventName As String, handler As [Delegate]) Implements INode.DetachEventHandler
        End Sub
        Public ReadOnly Property Attributes As IAttributeCollection Implements INode.Attributes
        Public ReadOnly Property ChildNodes As INodeList Implements INode.ChildNodes
        Public ReadOnly Property FirstChild As INode Implements INode.FirstChild
        Public ReadOnly Property LastChild As INode Implements INode.LastChild
        Public ReadOnly Property LocalName As String Implements INode.LocalName
        Public ReadOnly Property [Next] As INode Implements INode.Next
        Public MustOverride ReadOnly Property Owner As IDocument Implements INode.Owner
        Public ReadOnly Property Parent As INode Implements INode.Parent
        Public ReadOnly Property Previous As INode Implements INode.Previous
        Public MustOverride ReadOnly Property Type As NodeType Implements INode.Type
        Public Property Value As String Implements INode.Value
        Public ReadOnly Property AccessibleObject As IntPtr Implements INode.AccessibleObject
        Public Event Click As NodeEventHandler Implements INode.Click
        Public Event DoubleClick As NodeEventHandler Implements INode.DoubleClick
        Public Event KeyDown As NodeEventHandler Implements INode.KeyDown
        Public Event KeyPress As NodeEventHandler Implements INode.KeyPress
        Public Event KeyUp As NodeEventHandler Implements INode.KeyUp
        Public Event MouseDown As NodeEventHandler Implements INode.MouseDown
        Public Event MouseEnter As NodeEventHandler Implements INode.MouseEnter
        Public Event MouseLeave As NodeEventHandler Implements INode.MouseLeave
        Public Event MouseMove As NodeEventHandler Implements INode.MouseMove
        Public Event MouseOver As NodeEventHandler Implements INode.MouseOver
        Public Event MouseUp As NodeEventHandler Implements INode.MouseUp
        Public Event OnFocus As NodeEventHandler Implements INode.OnFocus
        Public Event OnBlur As NodeEventHandler Implements INode.OnBlur

    End Class

    ''' <summary>
    ''' The page's document: its HTML, written by Write (the first Write after a load starts a new
    ''' page, the next ones add to it, as a browser's document.write does) or set whole through
    ''' the root element (the control's DocumentText). The engine shows each change.
    ''' </summary>
    Public Class Document
        Inherits Node
        Implements IDocument

        Private ReadOnly _engine As Engine
        Private _html As String = ""

        Friend Sub New(engine As Engine)
            _engine = engine
            DocumentElement = New Element(Me)
        End Sub

        ''' <summary>The page's HTML.</summary>
        Friend Property Html As String
            Get
                Return _html
            End Get
            Set(value As String)
                _html = If(value, "")
                _engine.Show(_html)
            End Set
        End Property

        ''' <summary>True once a load has finished: the next Write starts a new page.</summary>
        Friend Property Closed As Boolean = True

        Public Sub Write(text As String) Implements IDocument.Write
            Html = If(Closed, "", _html) & text
            Closed = False
        End Sub

        Public ReadOnly Property DocumentElement As IElement Implements IDocument.DocumentElement
        Public Property Url As String = "about:blank" Implements IDocument.Url
        Public Overrides ReadOnly Property Owner As IDocument
            Get
                Return Me
            End Get
        End Property
        Public Overrides ReadOnly Property Type As NodeType
            Get
                Return NodeType.Document
            End Get
        End Property
        Public Property Title As String = "" Implements IDocument.Title

        ' The rest of the document interface: nothing the control reads of a page of text.
        Private Function DocumentHash() As Integer Implements IDocument.GetHashCode
            Return GetHashCode()
        End Function
        Public Function CreateAttribute(name As String) As IAttribute Implements IDocument.CreateAttribute
            Return Nothing
        End Function
        Public Function CreateElement(tagName As String) As IElement Implements IDocument.CreateElement
            Return Nothing
        End Function
        ''' <summary>
        ''' CreateElement, GetElementById, GetElementsByTagName and GetElement return Nothing in
        ''' this stub; a DOM document gives a new element from CreateElement and a collection,
        ''' possibly empty, from GetElementsByTagName.
        ''' </summary>
        Public Function GetElementById(id As String) As IElement Implements IDocument.GetElementById
            Return Nothing
        End Function
        Public Function GetElement(x As Integer, y As Integer) As IElement Implements IDocument.GetElement
            Return Nothing
        End Function
        Public Function GetElementsByTagName(id As String) As IElementCollection Implements IDocument.GetElementsByTagName
            Return Nothing
        End Function
        ''' <summary>
        ''' The script is not run: this stub always returns Nothing.
        ''' </summary>
        Public Function InvokeScript(script As String) As String Implements IDocument.InvokeScript
            Return Nothing
        End Function
        Public ReadOnly Property Active As IElement Implements IDocument.Active
        Public Property ActiveLinkColor As String = "" Implements IDocument.ActiveLinkColor
        Public ReadOnly Property Anchors As IElementCollection Implements IDocument.Anchors
        Public ReadOnly Property Applets As IElementCollection Implements IDocument.Applets
        Public Property Background As String = "" Implements IDocument.Background
        Public Property BackColor As String = "" Implements IDocument.BackColor
        ''' <summary>
        ''' Body stays Nothing even when the page has a body.
        ''' </summary>
        Public ReadOnly Property Body As IElement Implements IDocument.Body
        Public Property Charset As String = "UTF-8" Implements IDocument.Charset
        Public Property Cookie As String = "" Implements IDocument.Cookie
        Public ReadOnly Property DocType As IDocumentType Implements IDocument.DocType
        Public ReadOnly Property Domain As String = "" Implements IDocument.Domain
        Public Property ForeColor As String = "" Implements IDocument.ForeColor
        Public ReadOnly Property Forms As IElementCollection Implements IDocument.Forms
        Public ReadOnly Property Images As IElementCollection Implements IDocument.Images
        Public ReadOnly Property Implementation As IDOMImplementation Implements IDocument.Implementation
        Public Property LinkColor As String = "" Implements IDocument.LinkColor
        Public ReadOnly Property Links As IElementCollection Implements IDocument.Links
        Public ReadOnly Property Stylesheets As IStylesheetList Implements IDocument.Stylesheets
        Public Property VisitedLinkColor As String = "" Implements IDocument.VisitedLinkColor
        Public ReadOnly Property Window As IWindow Implements IDocument.Window
        ''' <summary>
        ''' LoadStopped is never raised; loads are reported only through the engine's handlers.
        ''' </summary>
        Public Event LoadStopped As EventHandler Implements IDocument.LoadStopped

    End Class

    ''' <summary>The page's root element: its outer HTML is the whole page (the control's DocumentText).</summary>
    Public Class Element
        Inherits Node
        Implements IElement

        Private ReadOnly _document As Document

        Friend Sub New(document As Document)
            _document = document
        End Sub

        Public Property OuterHTML As String Implements IElement.OuterHTML
            Get
                Return _document.Html
            End Get
            Set(value As String)
                _document.Html = value
            End Set
        End Property

        Public Overrides ReadOnly Property Owner As IDocument
            Get
                Return _document
            End Get
        End Property
        Public Overrides ReadOnly Property Type As NodeType
            Get
                Return NodeType.Element
            End Get
        End Property
        Public ReadOnly Property TagName As String = "HTML" Implements IElement.TagName

        ' The rest of the element interface: nothing the control reads of a page of text.
        Private Function ElementHash() As Integer Implements IElement.GetHashCode
            Return GetHashCode()
        End Function
        Public Overloads Function AppendChild(child As IElement) As IElement Implements IElement.AppendChild
            Return Nothing
        End Function
        Public Sub Blur() Implements IElement.Blur
        End Sub
        Public Sub Focus() Implements IElement.Focus
        End Sub
        ''' <summary>
        ''' No attribute is kept: SetAttribute ignores its arguments, so HasAttribute is False and
        ''' GetAttribute is Nothing even after a set.
        ''' </summary>
        Public Function HasAttribute(name As String) As Boolean Implements IElement.HasAttribute
            Return False
        End Function
        Public Function GetAttribute(name As String) As String Implements IElement.GetAttribute
            Return Nothing
        End Function
        Public Function GetElementsByTagName(id As String) As IElementCollection Implements IElement.GetElementsByTagName
            Return Nothing
        End Function
        Public Sub ScrollIntoView(alignWithTop As Boolean) Implements IElement.ScrollIntoView
        End Sub
        Public Sub SetAttribute(name As String, value As String) Implements IElement.SetAttribute
        End Sub
        Public ReadOnly Property All As IElementCollection Implements IElement.All
        Public ReadOnly Property Children As IElementCollection Implements IElement.Children
        ''' <summary>
        ''' Layout is never computed: these sizes and offsets stay 0 and OffsetParent stays Nothing.
        ''' </summary>
        Public ReadOnly Property ClientWidth As Integer Implements IElement.ClientWidth
        Public ReadOnly Property ClientHeight As Integer Implements IElement.ClientHeight
        Public ReadOnly Property ScrollHeight As Integer Implements IElement.ScrollHeight
        Public ReadOnly Property ScrollWidth As Integer Implements IElement.ScrollWidth
        Public Property ScrollLeft As Integer Implements IElement.ScrollLeft
        Public Property ScrollTop As Integer Implements IElement.ScrollTop
        Public ReadOnly Property OffsetHeight As Integer Implements IElement.OffsetHeight
        Public ReadOnly Property OffsetWidth As Integer Implements IElement.OffsetWidth
        Public ReadOnly Property OffsetLeft As Integer Implements IElement.OffsetLeft
        Public ReadOnly Property OffsetTop As Integer Implements IElement.OffsetTop
        Public ReadOnly Property OffsetParent As IElement Implements IElement.OffsetParent
        ''' <summary>
        ''' InnerText, InnerHTML and OuterText are plain stored values unrelated to the page;
        ''' setting InnerHTML does not change the page, which only OuterHTML reaches, whereas in a
        ''' browser the root's innerHTML replaces its content.
        ''' </summary>
        Public Property InnerText As String Implements IElement.InnerText
        Public Property InnerHTML As String Implements IElement.InnerHTML
        Public Property OuterText As String Implements IElement.OuterText
        Public Property Style As String Implements IElement.Style
        Public Property TabIndex As Integer Implements IElement.TabIndex
        Public Property Disabled As Boolean Implements IElement.Disabled
        Public ReadOnly Property ContentStream As IO.Stream Implements IElement.ContentStream

    End Class

End Namespace
