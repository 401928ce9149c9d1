' Stand-in for DevComponents DotNetBar: Command, an action that items and buttons are bound to.
Imports System.ComponentModel

Namespace DevComponents.DotNetBar

    ''' <summary>
    ''' A named action. The items bound to it show its text and state; executing it raises
    ''' <see cref="Executed"/> with the item (or other sender) that was clicked.
    ''' </summary>
    Public Class Command
        Inherits Component

        Private ReadOnly _items As New List(Of BaseItem)
        Private _text As String = ""
        Private _enabled As Boolean = True
        Private _checked As Boolean

        ''' <summary>Raised when the command is executed; sender is the clicked item.</summary>
        Public Event Executed As EventHandler

        ''' <summary>Creates a command.</summary>
        Public Sub New()
        End Sub

        ''' <summary>Creates a command and adds it to a container.</summary>
        Public Sub New(container As IContainer)
            container?.Add(Me)
        End Sub

        ''' <summary>Creates a command handled by the given handler.</summary>
        Public Sub New(container As IContainer, handler As EventHandler)
            Me.New(container)
            If handler IsNot Nothing Then AddHandler Executed, handler
        End Sub

        ''' <summary>The command's name (the click handlers select on it).</summary>
        Public Property Name As String = ""
        ''' <summary>Free data of the caller.</summary>
        Public Property Tag As Object
        ''' <summary>The items bound to the command.</summary>
        Public ReadOnly Property Items As IList(Of BaseItem)
            Get
                Return _items.AsReadOnly()
            End Get
        End Property

        ''' <summary>The caption given to the bound items.</summary>
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                For Each it In _items : it.Text = value : Next
            End Set
        End Property

        ''' <summary>Whether the command (and its items) can run.</summary>
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                For Each it In _items : it.Enabled = value : Next
            End Set
        End Property

        ''' <summary>The check state given to the bound items.</summary>
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                _checked = value
                For Each it In _items : it.Checked = value : Next
            End Set
        End Property

        ''' <summary>Runs the command with the given sender, unless disabled.</summary>
        Public Sub Execute(sender As Object)
            If _enabled Then RaiseEvent Executed(If(sender, Me), EventArgs.Empty)
        End Sub

        ''' <summary>Runs the command with itself as sender.</summary>
        Public Sub Execute()
            Execute(Me)
        End Sub

        Friend Sub Bind(item As BaseItem)
            If Not _items.Contains(item) Then _items.Add(item)
            If _text <> "" Then item.Text = _text
            item.Enabled = _enabled
        End Sub

        Friend Sub Unbind(item As BaseItem)
            _items.Remove(item)
        End Sub
    End Class
End Namespace
