' Stand-in for DevComponents DotNetBar: menu items (BaseItem, ButtonItem), their sub-item collection and ItemEventArgs.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace DevComponents.DotNetBar

    ''' <summary>
    ''' A menu or toolbar item. It holds its name, caption and state; the window that shows it
    ''' forwards the user's click through <see cref="RaiseClick"/>.
    ''' </summary>
    Public Class BaseItem
        Inherits Component

        Private _text As String = ""
        Private _enabled As Boolean = True
        Private _visible As Boolean = True
        Private _checked As Boolean
        Private _beginGroup As Boolean
        Private _tooltip As String = ""
        Private _image As Image
        Private _command As Command

        ''' <summary>Raised when the item is clicked.</summary>
        Public Event Click As EventHandler
        ''' <summary>Raised when a shown property (caption, state, image, sub-items) changes.</summary>
        Public Event Changed As EventHandler

        ''' <summary>Creates an item without a name.</summary>
        Public Sub New()
            SubItems = New SubItemsCollection(Me)
        End Sub

        ''' <summary>Creates an item with the given name and caption.</summary>
        Public Sub New(sName As String, ItemText As String)
            Me.New()
            Name = sName
            _text = ItemText
        End Sub

        ''' <summary>The item's name.</summary>
        Public Property Name As String = ""
        ''' <summary>Free data of the caller.</summary>
        Public Property Tag As Object
        ''' <summary>The item that holds this one in its SubItems, or Nothing.</summary>
        Public Property Parent As BaseItem
        ''' <summary>The sub-items shown under this item.</summary>
        Public ReadOnly Property SubItems As SubItemsCollection

        ''' <summary>The caption.</summary>
        Public Overridable Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value : OnChanged()
            End Set
        End Property

        ''' <summary>Whether the item can be clicked.</summary>
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value : OnChanged()
            End Set
        End Property

        ''' <summary>Whether the item is shown.</summary>
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value : OnChanged()
            End Set
        End Property

        ''' <summary>Whether the item shows a check mark.</summary>
        Public Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                _checked = value : OnChanged()
            End Set
        End Property

        ''' <summary>Whether a separator goes before the item.</summary>
        Public Property BeginGroup As Boolean
            Get
                Return _beginGroup
            End Get
            Set(value As Boolean)
                _beginGroup = value : OnChanged()
            End Set
        End Property

        ''' <summary>The tooltip text.</summary>
        Public Property Tooltip As String
            Get
                Return _tooltip
            End Get
            Set(value As String)
                _tooltip = value : OnChanged()
            End Set
        End Property

        ''' <summary>The item's image.</summary>
        Public Property Image As Image
            Get
                Return _image
            End Get
            Set(value As Image)
                _image = value : OnChanged()
            End Set
        End Property

        ''' <summary>The command bound to the item; it gives the item its caption and is executed on click.</summary>
        Public Property Command As Command
            Get
                Return _command
            End Get
            Set(value As Command)
                If _command IsNot Nothing Then _command.Unbind(Me)
                _command = value
                If value IsNot Nothing Then value.Bind(Me)
                OnChanged()
            End Set
        End Property

        ''' <summary>Raises <see cref="Changed"/>.</summary>
        Protected Friend Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Clicks the item: raises Click and executes the bound command, unless the item is disabled.</summary>
        Public Sub RaiseClick()
            If Not _enabled Then Return
            RaiseEvent Click(Me, EventArgs.Empty)
            If _command IsNot Nothing Then _command.Execute(Me)
        End Sub

        ''' <summary>Same as <see cref="RaiseClick"/>.</summary>
        Public Sub PerformClick()
            RaiseClick()
        End Sub

        ''' <summary>The caption.</summary>
        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

    ''' <summary>A clickable menu or toolbar button.</summary>
    Public Class ButtonItem
        Inherits BaseItem

        ''' <summary>Creates a button without a name.</summary>
        Public Sub New()
        End Sub

        ''' <summary>Creates a button with a name and no caption.</summary>
        Public Sub New(sName As String)
            MyBase.New(sName, "")
        End Sub

        ''' <summary>Creates a button with a name and a caption.</summary>
        Public Sub New(sName As String, ItemText As String)
            MyBase.New(sName, ItemText)
        End Sub
    End Class

    ''' <summary>The sub-items of an item.</summary>
    Public Class SubItemsCollection
        Inherits Collection(Of BaseItem)

        Private ReadOnly _owner As BaseItem

        ''' <summary>Creates the collection of an item.</summary>
        Public Sub New(owner As BaseItem)
            _owner = owner
        End Sub

        ''' <summary>Adds the items in order.</summary>
        Public Sub AddRange(items As BaseItem())
            For Each it In items
                Add(it)
            Next
        End Sub

        ''' <summary>The item with the given name, or Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(name As String) As BaseItem
            Get
                Return Me.FirstOrDefault(Function(i) i.Name = name)
            End Get
        End Property

        ''' <summary>Whether an item of the given name is here.</summary>
        Public Overloads Function Contains(name As String) As Boolean
            Return Item(name) IsNot Nothing
        End Function

        Protected Overrides Sub InsertItem(index As Integer, item As BaseItem)
            MyBase.InsertItem(index, item)
            item.Parent = _owner
            _owner.OnChanged()
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As BaseItem)
            MyBase.SetItem(index, item)
            item.Parent = _owner
            _owner.OnChanged()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Parent = Nothing
            MyBase.RemoveItem(index)
            _owner.OnChanged()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each it In Me
                it.Parent = Nothing
            Next
            MyBase.ClearItems()
            _owner.OnChanged()
        End Sub
    End Class

    ''' <summary>Event data naming an item.</summary>
    Public Class ItemEventArgs
        Inherits EventArgs

        ''' <summary>Creates the data for an item.</summary>
        Public Sub New(item As BaseItem)
            Me.Item = item
        End Sub

        ''' <summary>The item.</summary>
        Public ReadOnly Property Item As BaseItem
    End Class
End Namespace
