' Stand-in for Visual WebGUI (Gizmox.WebGUI.Forms): the base Control of a plain in-memory control
' model (no rendering, no browser), the styling values the designers set, and the shared enums and
' event arguments.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing

Namespace Gizmox.WebGUI.Forms

    Public Class Control
        Inherits Component

        Private Shared _lastId As Long
        Private Shared _focused As Control
        Private Shared _defaultFont As Font
        Private _font As Font
        Private _text As String = ""
        Private _size As Size
        Private _controls As ControlCollection

        Public ReadOnly Property ID As Long = Threading.Interlocked.Increment(_lastId)
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Location As Point
        Public Property Dock As DockStyle
        Public Property Anchor As AnchorStyles = AnchorStyles.Top Or AnchorStyles.Left
        Public Property Padding As Padding
        Public Property Margin As Padding
        Public ReadOnly Property DockPadding As New DockPaddingEdges
        Public Property BorderColor As BorderColor
        Public Property BorderWidth As BorderWidth
        Public Property BorderStyle As BorderStyle
        Public Property BackColor As Color
        Public Property ForeColor As Color
        Public Property BackgroundImageLayout As ImageLayout
        Public Property CustomTemplate As String = ""
        Public Property Cursor As Cursor = Cursors.Default
        ''' <summary>
        ''' Enabled and Visible are plain stored values here. A child of a disabled or hidden parent
        ''' still reads True, and PerformClick on it still raises Click. In the Windows Forms model
        ''' that Visual WebGUI follows, both also read False when a parent does.
        ''' </summary>
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property TabIndex As Integer
        Public Property AllowDrag As Boolean
        Public Property AutoSize As Boolean
        Public Property Parent As Control
        Public ReadOnly Property IsDisposed As Boolean

        Public Event Click As EventHandler
        Public Event DoubleClick As EventHandler
        Public Event TextChanged As EventHandler

        Public Overridable Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                If value Is Nothing Then value = ""
                If value = _text Then Return
                _text = value
                OnTextChanged(EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Set here, else the parent's, else Tahoma 8.25.</summary>
        Public Property Font As Font
            Get
                If _font IsNot Nothing Then Return _font
                If Parent IsNot Nothing Then Return Parent.Font
                If _defaultFont Is Nothing Then _defaultFont = New Font("Tahoma", 8.25!)
                Return _defaultFont
            End Get
            Set(value As Font)
                _font = value
            End Set
        End Property

        ''' <summary>
        ''' Setting Size, Width, Height, Left or Top here only stores the value and raises no
        ''' Resize, SizeChanged or LocationChanged event. Dock and Anchor never move or resize
        ''' anything.
        ''' </summary>
        Public Property Size As Size
            Get
                Return _size
            End Get
            Set(value As Size)
                _size = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _size.Width
            End Get
            Set(value As Integer)
                _size.Width = value
            End Set
        End Property

        Public Property Height As Integer
            Get
                Return _size.Height
            End Get
            Set(value As Integer)
                _size.Height = value
            End Set
        End Property

        Public Property Left As Integer
            Get
                Return Location.X
            End Get
            Set(value As Integer)
                Location = New Point(value, Location.Y)
            End Set
        End Property

        Public Property Top As Integer
            Get
                Return Location.Y
            End Get
            Set(value As Integer)
                Location = New Point(Location.X, value)
            End Set
        End Property

        Public ReadOnly Property Right As Integer
            Get
                Return Left + Width
            End Get
        End Property

        Public ReadOnly Property Bottom As Integer
            Get
                Return Top + Height
            End Get
        End Property

        Public ReadOnly Property Controls As ControlCollection
            Get
                If _controls Is Nothing Then _controls = New ControlCollection(Me)
                Return _controls
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return Controls.Count > 0
            End Get
        End Property

        ''' <summary>True only for the control focused last.</summary>
        Public ReadOnly Property Focused As Boolean
            Get
                Return _focused Is Me
            End Get
        End Property

        ''' <summary>User act: puts the focus on this control.</summary>
        Public Function Focus() As Boolean
            ' Focus always succeeds here, even on a disabled or hidden control, and one shared
            ' value holds the focus for every control and form. Windows Forms, which Visual WebGUI
            ' follows, returns False for a control that cannot take focus.
            _focused = Me
            Return True
        End Function

        ''' <summary>User act: a click, which focuses the control first; a disabled control takes none.</summary>
        Public Sub PerformClick()
            If Not Enabled Then Return
            Focus()
            OnClick(EventArgs.Empty)
        End Sub

        ''' <summary>User act: a double-click, as PerformClick.</summary>
        Public Sub PerformDoubleClick()
            If Not Enabled Then Return
            Focus()
            OnDoubleClick(EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnClick(e As EventArgs)
            RaiseEvent Click(Me, e)
        End Sub

        Protected Overridable Sub OnDoubleClick(e As EventArgs)
            RaiseEvent DoubleClick(Me, e)
        End Sub

        Protected Overridable Sub OnTextChanged(e As EventArgs)
            RaiseEvent TextChanged(Me, e)
        End Sub

        ' Layout and painting belong to the renderer, which the stand-in has not.
        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(Optional performLayout As Boolean = True)
        End Sub

        Public Sub Update()
        End Sub

        ''' <summary>Disposes the children and leaves the parent.</summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso Not _IsDisposed Then
                _IsDisposed = True
                If _focused Is Me Then _focused = Nothing
                For Each c In Controls.ToList()
                    c.Dispose()
                Next
                If Parent IsNot Nothing Then Parent.Controls.Remove(Me)
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public Class ControlCollection
            Inherits Collection(Of Control)

            Private ReadOnly _owner As Control

            Public Sub New(owner As Control)
                _owner = owner
            End Sub

            Protected Overrides Sub InsertItem(index As Integer, item As Control)
                If item.Parent IsNot Nothing AndAlso item.Parent IsNot _owner Then item.Parent.Controls.Remove(item)
                If Contains(item) Then Return
                MyBase.InsertItem(index, item)
                item.Parent = _owner
            End Sub

            Protected Overrides Sub RemoveItem(index As Integer)
                Me(index).Parent = Nothing
                MyBase.RemoveItem(index)
            End Sub

            Protected Overrides Sub ClearItems()
                For Each c In Me
                    c.Parent = Nothing
                Next
                MyBase.ClearItems()
            End Sub
        End Class
    End Class

    ''' <summary>Border colour of a control; a Color converts to it.</summary>
    Public Class BorderColor
        Public ReadOnly Property Color As Color

        Public Sub New(color As Color)
            Me.Color = color
        End Sub

        Public Shared Widening Operator CType(color As Color) As BorderColor
            Return New BorderColor(color)
        End Operator
    End Class

    Public Class BorderWidth
        Public ReadOnly Property Width As Integer

        Public Sub New(width As Integer)
            Me.Width = width
        End Sub
    End Class

    Public Structure Padding
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property Right As Integer
        Public Property Bottom As Integer

        Public Sub New(all As Integer)
            Me.New(all, all, all, all)
        End Sub

        Public Sub New(left As Integer, top As Integer, right As Integer, bottom As Integer)
            Me.Left = left
            Me.Top = top
            Me.Right = right
            Me.Bottom = bottom
        End Sub
    End Structure

    Public Class DockPaddingEdges
        Public Property All As Integer
    End Class

    Public Class Cursor
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public NotInheritable Class Cursors
        Public Shared ReadOnly Property [Default] As New Cursor("Default")
        Public Shared ReadOnly Property WaitCursor As New Cursor("WaitCursor")
    End Class

    Public Enum DialogResult
        None
        OK
        Cancel
        Abort
        Retry
        Ignore
        Yes
        No
    End Enum

    Public Enum DockStyle
        None
        Top
        Bottom
        Left
        Right
        Fill
    End Enum

    <Flags>
    Public Enum AnchorStyles
        None = 0
        Top = 1
        Bottom = 2
        Left = 4
        Right = 8
    End Enum

    Public Enum BorderStyle
        None
        FixedSingle
        Fixed3D
        Dotted
        Groove
        Material
        Outset
        Ridge
        Solid
        Vector
        Vertical
        Window
    End Enum

    Public Enum FormBorderStyle
        None
        FixedSingle
        Fixed3D
        FixedDialog
        Sizable
        FixedToolWindow
        SizableToolWindow
    End Enum

    Public Enum HorizontalAlignment
        Left
        Right
        Center
    End Enum

    Public Enum ImageLayout
        None
        Tile
        Center
        Stretch
        Zoom
    End Enum

    Public Enum ScrollBars
        None
        Horizontal
        Vertical
        Both
    End Enum

    Public Enum CheckState
        Unchecked
        Checked
        Indeterminate
    End Enum

    Public Enum ComboBoxStyle
        Simple
        DropDown
        DropDownList
    End Enum

    Public Enum SelectionMode
        None
        One
        MultiSimple
        MultiExtended
    End Enum

    Public Class KeyEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' KeyCode is a plain Integer here, while Visual WebGUI, like Windows Forms, gives a Keys
        ''' value.
        ''' </summary>
        Public ReadOnly Property KeyCode As Integer
        Public Property Handled As Boolean

        Public Sub New(keyCode As Integer)
            Me.KeyCode = keyCode
        End Sub
    End Class

    Public Delegate Sub KeyEventHandler(sender As Object, e As KeyEventArgs)

    Public Class KeyPressEventArgs
        Inherits EventArgs

        Public ReadOnly Property KeyChar As Char
        Public Property Handled As Boolean

        Public Sub New(keyChar As Char)
            Me.KeyChar = keyChar
        End Sub
    End Class

    Public Delegate Sub KeyPressEventHandler(sender As Object, e As KeyPressEventArgs)

    Public Class ItemCheckEventArgs
        Inherits EventArgs

        Public ReadOnly Property Index As Integer
        Public Property NewValue As CheckState
        Public ReadOnly Property CurrentValue As CheckState

        Public Sub New(index As Integer, newValue As CheckState, currentValue As CheckState)
            Me.Index = index
            Me.NewValue = newValue
            Me.CurrentValue = currentValue
        End Sub
    End Class

    Public Delegate Sub ItemCheckEventHandler(sender As Object, e As ItemCheckEventArgs)

End Namespace
