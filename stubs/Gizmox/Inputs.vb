' Stand-in for Visual WebGUI (Gizmox.WebGUI.Forms): input controls of the in-memory control model
' (text boxes, check and radio buttons, date picker) and the list controls bound to a DataTable or
' DataView (ComboBox, ListBox, CheckedListBox).
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Globalization

Namespace Gizmox.WebGUI.Forms

    Public MustInherit Class TextBoxBase
        Inherits Control

        Public Property [ReadOnly] As Boolean
        Public Property Multiline As Boolean
        Public Property ScrollBars As ScrollBars
        Public Property TextAlign As HorizontalAlignment
        Public Property SelectionStart As Integer
        Public Property SelectionLength As Integer

        Public Event KeyPress As KeyPressEventHandler
        Public Event EnterKeyDown As KeyEventHandler

        Public Sub SelectAll()
            SelectionStart = 0
            SelectionLength = Text.Length
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            SelectionLength = 0
            MyBase.OnTextChanged(e)
        End Sub

        ''' <summary>
        ''' User act: types the characters, each raising KeyPress; unless handled or read-only, each
        ''' replaces the selection or is appended.
        ''' </summary>
        Public Sub PerformTyping(characters As String)
            If Not Enabled Then Return
            For Each ch In characters
                Dim e As New KeyPressEventArgs(ch)
                RaiseEvent KeyPress(Me, e)
                If e.Handled OrElse [ReadOnly] Then Continue For
                Dim t = Text
                If SelectionLength > 0 AndAlso SelectionStart + SelectionLength <= t.Length Then
                    Text = t.Remove(SelectionStart, SelectionLength).Insert(SelectionStart, ch)
                Else
                    Text = t & ch
                End If
            Next
        End Sub

        ''' <summary>User act: presses Enter in the box.</summary>
        Public Sub PerformEnterKeyDown()
            If Enabled Then RaiseEvent EnterKeyDown(Me, New KeyEventArgs(13))
        End Sub
    End Class

    Public Class TextBox
        Inherits TextBoxBase

        ''' <summary>Kept as set; the checks are the caller's.</summary>
        Public Property Validator As TextBoxValidation
    End Class

    Public Class MaskedTextBox
        Inherits TextBoxBase

        Public Property Mask As String = ""
    End Class

    ''' <summary>A rule for a text box: a regular expression the text must match, and the message when not.</summary>
    Public Class TextBoxValidation
        Public ReadOnly Property Expression As String
        Public ReadOnly Property InvalidMessage As String

        Public Sub New(expression As String, invalidMessage As String)
            Me.Expression = expression
            Me.InvalidMessage = invalidMessage
        End Sub
    End Class

    Public MustInherit Class CheckControl
        Inherits Control

        Private _checked As Boolean

        Public Property CheckAlign As ContentAlignment
        Public Event CheckedChanged As EventHandler

        Public Overridable Property Checked As Boolean
            Get
                Return _checked
            End Get
            Set(value As Boolean)
                If value = _checked Then Return
                _checked = value
                RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    Public Class CheckBox
        Inherits CheckControl

        Public Property CheckState As CheckState
            Get
                Return If(Checked, CheckState.Checked, CheckState.Unchecked)
            End Get
            Set(value As CheckState)
                ' Indeterminate is not kept in this stub: it sets Checked and then reads back as
                ' CheckState.Checked, while the library's CheckBox keeps the third state.
                Checked = value <> CheckState.Unchecked
            End Set
        End Property

        ''' <summary>A click toggles the box before Click is raised.</summary>
        Protected Overrides Sub OnClick(e As EventArgs)
            Checked = Not Checked
            MyBase.OnClick(e)
        End Sub
    End Class

    Public Class RadioButton
        Inherits CheckControl

        ''' <summary>Checking one unchecks the other radio buttons of the same parent.</summary>
        Public Overrides Property Checked As Boolean
            Get
                Return MyBase.Checked
            End Get
            Set(value As Boolean)
                If value AndAlso Parent IsNot Nothing Then
                    For Each r In Parent.Controls.OfType(Of RadioButton)()
                        If r IsNot Me Then r.Checked = False
                    Next
                End If
                MyBase.Checked = value
            End Set
        End Property

        Protected Overrides Sub OnClick(e As EventArgs)
            Checked = True
            MyBase.OnClick(e)
        End Sub
    End Class

    Public Class DateTimePicker
        Inherits Control

        Private _value As Date = Date.Today

        Public Event ValueChanged As EventHandler

        Public Property Value As Date
            Get
                Return _value
            End Get
            Set(value As Date)
                If value = _value Then Return
                _value = value
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A list bound to a DataTable or DataView: one item (DataRowView) per row. Binding selects the
    ''' first row; DisplayMember and ValueMember may be set in any order, and a member that is not
    ''' a column falls back to DisplayMember, then to the first column.
    ''' </summary>
    Public MustInherit Class ListControl
        Inherits Control

        Private _dataSource As Object
        Private _selectedIndex As Integer = -1

        Public Property DisplayMember As String = ""
        Public Property ValueMember As String = ""

        Public Event SelectedIndexChanged As EventHandler
        Public Event SelectedValueChanged As EventHandler

        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                OnDataSourceChanged()
                SetSelectedIndex(If(Items.Count > 0, 0, -1), True)
            End Set
        End Property

        Public Sub SetDataSource(dataSource As Object, valueMember As String, displayMember As String)
            Me.ValueMember = valueMember
            Me.DisplayMember = displayMember
            Me.DataSource = dataSource
        End Sub

        Public ReadOnly Property Items As ReadOnlyCollection(Of DataRowView)
            Get
                Dim view = If(TryCast(_dataSource, DataView), TryCast(_dataSource, DataTable)?.DefaultView)
                ' Any source other than a DataView or a DataTable gives no items here, whereas the
                ' library's list controls also bind other IList sources such as arrays and lists.
                If view Is Nothing Then Return New ReadOnlyCollection(Of DataRowView)(New List(Of DataRowView))
                Return New ReadOnlyCollection(Of DataRowView)(view.Cast(Of DataRowView)().ToList())
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return If(_selectedIndex < Items.Count, _selectedIndex, -1)
            End Get
            Set(value As Integer)
                If value < -1 OrElse value >= Items.Count Then Throw New ArgumentOutOfRangeException(NameOf(SelectedIndex))
                SetSelectedIndex(value, False)
            End Set
        End Property

        Public ReadOnly Property SelectedItem As DataRowView
            Get
                Return If(SelectedIndex < 0, Nothing, Items(SelectedIndex))
            End Get
        End Property

        ''' <summary>The selected row's value; setting a value that no row has selects nothing.</summary>
        Public Property SelectedValue As Object
            Get
                Dim item = SelectedItem
                If item Is Nothing Then Return Nothing
                Dim v = Field(item, ValueMember)
                Return If(v Is DBNull.Value, Nothing, v)
            End Get
            Set(value As Object)
                SetSelectedIndex(IndexOf(ValueMember, value), False)
            End Set
        End Property

        ''' <summary>The selected row's display text.</summary>
        Public Overrides Property Text As String
            Get
                Dim item = SelectedItem
                Return If(item Is Nothing, "", Convert.ToString(Field(item, DisplayMember), CultureInfo.CurrentCulture))
            End Get
            Set(value As String)
                SetSelectedIndex(IndexOf(DisplayMember, value), False)
            End Set
        End Property

        Protected Overridable Sub OnDataSourceChanged()
        End Sub

        Private Sub SetSelectedIndex(index As Integer, force As Boolean)
            If index = _selectedIndex AndAlso Not force Then Return
            _selectedIndex = index
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            RaiseEvent SelectedValueChanged(Me, EventArgs.Empty)
        End Sub

        Private Function Field(item As DataRowView, member As String) As Object
            Dim columns = item.Row.Table.Columns
            If columns.Contains(member) Then Return item(member)
            If columns.Contains(DisplayMember) Then Return item(DisplayMember)
            Return item(0)
        End Function

        ' Values compare by their invariant text, so 3 finds a row whose ID is "3".
        Private Function IndexOf(member As String, value As Object) As Integer
            If value Is Nothing Then Return -1
            Dim wanted = Convert.ToString(value, CultureInfo.InvariantCulture)
            Dim list = Items
            For i = 0 To list.Count - 1
                If Convert.ToString(Field(list(i), member), CultureInfo.InvariantCulture) = wanted Then Return i
            Next
            Return -1
        End Function
    End Class

    Public Class ComboBox
        Inherits ListControl

        Public Property DropDownStyle As ComboBoxStyle
        Public Property DropDownWidth As Integer
    End Class

    Public Class ListBox
        Inherits ListControl

        Public Property SelectionMode As SelectionMode = SelectionMode.One
    End Class

    Public Class CheckedListBox
        Inherits ListControl

        Private ReadOnly _checked As New HashSet(Of Integer)

        Public Property SelectionMode As SelectionMode = SelectionMode.One
        Public Event ItemCheck As ItemCheckEventHandler

        Public Function GetItemChecked(index As Integer) As Boolean
            Return _checked.Contains(index)
        End Function

        ''' <summary>Raises ItemCheck (whose NewValue the handlers may change), then applies it.</summary>
        Public Sub SetItemChecked(index As Integer, value As Boolean)
            If index < 0 OrElse index >= Items.Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
            Dim current = If(GetItemChecked(index), CheckState.Checked, CheckState.Unchecked)
            Dim e As New ItemCheckEventArgs(index, If(value, CheckState.Checked, CheckState.Unchecked), current)
            If e.NewValue = current Then Return
            RaiseEvent ItemCheck(Me, e)
            If e.NewValue = CheckState.Unchecked Then _checked.Remove(index) Else _checked.Add(index)
        End Sub

        ''' <summary>The checked rows, in list order.</summary>
        Public ReadOnly Property CheckedItems As ReadOnlyCollection(Of DataRowView)
            Get
                Dim list = Items
                Return New ReadOnlyCollection(Of DataRowView)(
                    Enumerable.Range(0, list.Count).Where(Function(i) _checked.Contains(i)).Select(Function(i) list(i)).ToList())
            End Get
        End Property

        Protected Overrides Sub OnDataSourceChanged()
            _checked.Clear()
        End Sub
    End Class

End Namespace
