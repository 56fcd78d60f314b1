' Stand-in for Visual WebGUI (Gizmox.WebGUI.Forms): the ListView of the in-memory control model,
' whose items hold text or control sub-items and may carry a control as their panel. The controls
' of the listed items are children of the ListView while listed.
Imports System.Collections.ObjectModel
Imports System.Drawing

Namespace Gizmox.WebGUI.Forms

    Public Enum ListViewColumnType
        Text
        TextBox
        CheckBox
        FreeSpace
    End Enum

    Public Enum ExtendedHorizontalAlignment
        Left
        Right
        Center
    End Enum

    Public Class ColumnHeader
        Friend Owner As ListView

        Public Property Text As String = ""
        Public Property Width As Integer = 60
        Public Property Visible As Boolean = True
        Public Property Image As Image
        Public Property TextAlign As HorizontalAlignment
        Public Property ContentAlign As ExtendedHorizontalAlignment
        Public Property Type As ListViewColumnType

        ''' <summary>Position in its ListView's Columns, -1 when in none.</summary>
        Public ReadOnly Property Index As Integer
            Get
                Return If(Owner Is Nothing, -1, Owner.Columns.IndexOf(Me))
            End Get
        End Property
    End Class

    Public Class ListView
        Inherits Control

        Private _selectedItem As ListViewItem

        Public ReadOnly Property Columns As ColumnHeaderCollection
        Public ReadOnly Property Items As ListViewItemCollection
        Public Property AutoGenerateColumns As Boolean
        Public Property DataMember As String
        Public Property FullRowSelect As Boolean
        Public Property ItemsPerPage As Integer
        Public Property MultiSelect As Boolean = True
        Public Property ShowItemToolTips As Boolean

        Public Sub New()
            Columns = New ColumnHeaderCollection(Me)
            Items = New ListViewItemCollection(Me)
        End Sub

        ''' <summary>Set by the user's pick (or the code); Nothing or an item of this list.</summary>
        Public Property SelectedItem As ListViewItem
            Get
                Return _selectedItem
            End Get
            Set(value As ListViewItem)
                _selectedItem = value
            End Set
        End Property

        Public Class ColumnHeaderCollection
            Inherits Collection(Of ColumnHeader)

            Private ReadOnly _owner As ListView

            Public Sub New(owner As ListView)
                _owner = owner
            End Sub

            Public Sub AddRange(columns() As ColumnHeader)
                For Each c In columns
                    Add(c)
                Next
            End Sub

            Protected Overrides Sub InsertItem(index As Integer, item As ColumnHeader)
                MyBase.InsertItem(index, item)
                item.Owner = _owner
            End Sub

            Protected Overrides Sub RemoveItem(index As Integer)
                Me(index).Owner = Nothing
                MyBase.RemoveItem(index)
            End Sub
        End Class

        Public Class ListViewItemCollection
            Inherits Collection(Of ListViewItem)

            Private ReadOnly _owner As ListView

            Public Sub New(owner As ListView)
                _owner = owner
            End Sub

            ''' <summary>An item whose SubItems(0) is the text and which carries the control as its panel.</summary>
            Public Overloads Function Add(panel As Control, text As String) As ListViewItem
                Dim item As New ListViewItem(New String() {text})
                item.Panel = panel
                Add(item)
                Return item
            End Function

            Protected Overrides Sub InsertItem(index As Integer, item As ListViewItem)
                If item.ListView IsNot Nothing Then item.ListView.Items.Remove(item)
                MyBase.InsertItem(index, item)
                item.InList = _owner
                For Each c In item.ItemControls()
                    _owner.Controls.Add(c)
                Next
            End Sub

            Protected Overrides Sub RemoveItem(index As Integer)
                Leave(Me(index))
                MyBase.RemoveItem(index)
            End Sub

            Protected Overrides Sub ClearItems()
                For Each it In Me
                    Leave(it)
                Next
                MyBase.ClearItems()
            End Sub

            Private Sub Leave(item As ListViewItem)
                For Each c In item.ItemControls()
                    _owner.Controls.Remove(c)
                Next
                item.InList = Nothing
                If _owner._selectedItem Is item Then _owner._selectedItem = Nothing
            End Sub
        End Class
    End Class

    Public Class ListViewItem
        Public ReadOnly Property SubItems As ListViewSubItemCollection
        Friend InList As ListView
        Friend Panel As Control
        Public Property Tag As Object
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property Font As Font
        Public Property ToolTipText As String = ""

        ''' <summary>An item with no sub-items; the first one added is SubItems(0).</summary>
        Public Sub New()
            SubItems = New ListViewSubItemCollection(Me)
        End Sub

        Public Sub New(items() As String)
            Me.New()
            SubItems.AddRange(items)
        End Sub

        ''' <summary>The list the item is in, if any.</summary>
        Public ReadOnly Property ListView As ListView
            Get
                Return InList
            End Get
        End Property

        ''' <summary>The control the item carries as its panel (ListView.Items.Add(control, text)).</summary>
        Public ReadOnly Property ObjectPanel As Control
            Get
                Return Panel
            End Get
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return If(ListView Is Nothing, -1, ListView.Items.IndexOf(Me))
            End Get
        End Property

        ' Painting belongs to the renderer, which the stand-in has not.
        Public Sub Update()
        End Sub

        Friend Iterator Function ItemControls() As IEnumerable(Of Control)
            If ObjectPanel IsNot Nothing Then Yield ObjectPanel
            For Each s In SubItems.OfType(Of ListViewSubControlItem)()
                Yield s.Control
            Next
        End Function

        Public Class ListViewSubItem
            Private _text As String = ""

            Public Sub New(text As String)
                _text = If(text, "")
            End Sub

            Public Overridable Property Text As String
                Get
                    Return _text
                End Get
                Set(value As String)
                    _text = If(value, "")
                End Set
            End Property
        End Class

        ''' <summary>A sub-item that holds a control; its Text is the control's Text.</summary>
        Public Class ListViewSubControlItem
            Inherits ListViewSubItem

            Public ReadOnly Property Control As Control

            Public Sub New(control As Control)
                MyBase.New("")
                Me.Control = control
            End Sub

            Public Overrides Property Text As String
                Get
                    Return Control.Text
                End Get
                Set(value As String)
                    Control.Text = value
                End Set
            End Property
        End Class

        Public Class ListViewSubItemCollection
            Inherits Collection(Of ListViewSubItem)

            Private ReadOnly _owner As ListViewItem

            Public Sub New(owner As ListViewItem)
                _owner = owner
            End Sub

            Public Overloads Function Add(text As String) As ListViewSubItem
                Dim s As New ListViewSubItem(text)
                Add(s)
                Return s
            End Function

            Public Overloads Function Add(control As Control) As ListViewSubItem
                Dim s As New ListViewSubControlItem(control)
                Add(s)
                Return s
            End Function

            Public Sub AddRange(items() As String)
                For Each t In items
                    Add(t)
                Next
            End Sub

            Protected Overrides Sub InsertItem(index As Integer, item As ListViewSubItem)
                MyBase.InsertItem(index, item)
                Dim s = TryCast(item, ListViewSubControlItem)
                If s IsNot Nothing AndAlso _owner.ListView IsNot Nothing Then _owner.ListView.Controls.Add(s.Control)
            End Sub
        End Class
    End Class

End Namespace
