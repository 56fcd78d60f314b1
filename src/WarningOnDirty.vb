Imports Gizmox.WebGUI.Forms
Imports System.Collections.Generic
Imports Gizmox.WebGUI.Common
Imports InovarMais.Core.Web.Extensions.UI
Imports InovarMais.Core.Web.Style

''' <summary>
''' Tracks edits on a page: watched input controls mark it as being in edit mode and restyle a save
''' button, and clicking that button restores the button's look and leaves edit mode.
''' </summary>
Public Class WarningOnDirty : Implements IDisposable
  Private gCtrl As Button
  ''' <summary>
  ''' Used unless SetWarningCostumeTemplate replaces it.
  ''' </summary>
  Private gWStyle As String = "AlertGravar"
  Private gWOriginalStyle As String = ""
  Private gWatchedCtrls As List(Of Control) ' contem um obj com o clean extension method
  ''' <summary>
  ''' False by default, so the button is not restyled until SetWarningsToEnableTo(True) is called.
  ''' </summary>
  Private gEnabled As Boolean
  Private _IsInEditMode As Boolean
  Private _dirtyChangedExternalAction As Action

#Region " Events "

  Public Event IsInEditModeChanged(ByVal isInEditMode As Boolean)

#End Region
#Region " Functions "
  ''' <summary>
  ''' Set the control that was clicked to leave the page (BUT will be prompted to save changes)
  ''' </summary>
  ''' <param name="ctrl">The name od the button control that will trigger the funtionality</param>
  ''' <remarks></remarks>
  Public Sub SetWarningControl(ByVal ctrl As Button)
    ' The previous button, if any, stops restoring on its clicks.
    CleanWarningControl()
    gCtrl = ctrl
    ' Captured once here; every restore writes back this exact value, whatever was appended since.
    gWOriginalStyle = ctrl.CustomTemplate
    ' Clicking the button leaves edit mode and restores the captured template.
    AddHandler ctrl.Click, AddressOf PaintWarningControlToOriginalColor
  End Sub

  ''' <summary>
  ''' Set the costume template that would need to be applied to the warning control in order to achiece the required effect
  ''' </summary>
  ''' <param name="style"></param>
  ''' <remarks></remarks>
  Public Sub SetWarningCostumeTemplate(ByVal style As String)
    gWStyle = style
  End Sub

  ''' <summary>
  '''Set the controls that will trigger the prompting to save changes if left dirty and user wants to leave the page
  ''' </summary>
  ''' <param name="ctrl"></param>
  ''' <remarks></remarks>
  Public Sub SetControlsToHandlerWhenDirty(ByVal ParamArray ctrl() As Control)
    ' Handlers on previously watched controls are removed before the list is replaced.
    Disable()
    ' First initialize bc object implementing IDisposable 
    gWatchedCtrls = New List(Of Control)

    AddControlsToHandlerWhenDirty(ctrl)
  End Sub


  ''' <summary>
  ''' Add more controls that will trigger the prompting to save changes if left dirty and user wants to leave the page (without cleaning the previous list first)
  ''' </summary>
  ''' <param name="ctrl"></param>
  ''' <remarks></remarks>
  Public Sub AddControlsToHandlerWhenDirty(ByVal ParamArray ctrl() As Control)
    If gWatchedCtrls Is Nothing Then
      gWatchedCtrls = New List(Of Control)
    End If
    ' Then handler them as needed
    For Each c As Control In ctrl
      ' A control without children is hooked itself; a container is not hooked, only its
      ' descendants are.
      If c.Controls.Count = 0 Then
        SearchHandlersToSetIfDirty(c)
      Else
        SearchHandlersToSetIfDirty(c.Controls)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Deletes the watched controls
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub ClearControlsToHandlerWhenDirty()
    If gWatchedCtrls Is Nothing Then
      Return
    End If
    Disable()
    ' Handlers are removed before the children are disposed, while the list still holds the
    ' controls.
    For Each c As Control In gWatchedCtrls
      c.DisposeChildren()
    Next
    ' Left empty rather than Nothing, so later calls can add to it directly.
    gWatchedCtrls = New List(Of Control)
  End Sub

  ''' <summary>
  ''' If the warning for leaving dirty pages is to be activated or deactivated
  ''' </summary>
  ''' <param name="enabledValue"></param>
  ''' <remarks></remarks>
  Public Sub SetWarningsToEnableTo(ByVal enabledValue As Boolean)
    gEnabled = enabledValue
  End Sub

  ''' <summary>
  ''' Paint the WarningControl to its original control
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub SetOriginalWarningControlTemplate()
    PaintWarningControlToOriginalColor(Nothing, Nothing)
  End Sub

  Public Property IsInEditMode As Boolean
    Get
      Return _IsInEditMode
    End Get
    Set(value As Boolean)
      ' The backing field is set by the paint routines, which also raise IsInEditModeChanged.
      If value Then
        PaintWarningControl(Nothing, Nothing)
      Else
        PaintWarningControlToOriginalColor(Nothing, Nothing)
      End If
    End Set
  End Property
#End Region

#Region " Private Routines "
  ''' <summary>
  ''' The action runs after a restore whenever a button is set, but after a paint only when warnings
  ''' are enabled.
  ''' </summary>
  Public Sub SetExternalActionToDirtyChanged(action As Action)
    _dirtyChangedExternalAction = action
  End Sub
  Private Sub PaintWarningControl(ByVal sender As Object, ByVal e As EventArgs)
    ' Edit mode and the event are updated even with no button set or warnings disabled; those only
    ' gate the restyling.
    _IsInEditMode = True

    RaiseEvent IsInEditModeChanged(True)

    If gCtrl Is Nothing Then
      Return
    End If

    If Not gEnabled Then Return

    ' Appends to the button's captured template, e.g. "Btn" with "AlertGravar" becomes "Btn
    ' AlertGravar", however often it is painted.
    gCtrl.CustomTemplate = String.Join(" ", gWOriginalStyle, gWStyle)
    Styler.ForceApply(gCtrl)

    _dirtyChangedExternalAction?.Invoke()
  End Sub

  Private Sub PaintWarningControlToOriginalColor(ByVal sender As Object, ByVal e As EventArgs)
    ' A restore is not gated by gEnabled.
    _IsInEditMode = False

    RaiseEvent IsInEditModeChanged(False)

    If gCtrl Is Nothing Then
      Return
    End If
    gCtrl.CustomTemplate = gWOriginalStyle
    Styler.ForceApply(gCtrl)

    _dirtyChangedExternalAction?.Invoke()
  End Sub

  ''' <summary>
  ''' Run the watched controls collection and handler them
  ''' </summary>
  ''' <param name="ctrl"></param>
  ''' <remarks></remarks>
  Private Sub SearchHandlersToSetIfDirty(ByVal ctrl As Control.ControlCollection)
    ' Each child is hooked, and then its own descendants at any depth.
    For Each c As Control In ctrl
      SearchHandlersToSetIfDirty(c)
      If c.HasChildren Then
        SearchHandlersToSetIfDirty(c.Controls)
      End If
    Next
  End Sub
  ''' <summary>
  ''' Handlers the control based on its type and the event that would need to be handler [Only to be called when the control passes the dirty save test]
  ''' </summary>
  ''' <param name="ct"></param>
  ''' <remarks></remarks>
  Private Sub SearchHandlersToSetIfDirty(ByVal ct As Control)
    ' TextBox
    If TypeOf ct Is TextBox Then
      AddHandler DirectCast(ct, TextBox).KeyPress, AddressOf PaintWarningControl
      ' The list keeps each control once.
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    '' MaskedTextBox
    If TypeOf ct Is MaskedTextBox Then
      AddHandler DirectCast(ct, MaskedTextBox).KeyPress, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    ' ComboBox
    If TypeOf ct Is ComboBox Then
      AddHandler DirectCast(ct, ComboBox).SelectedValueChanged, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    ' Datetime picker
    If TypeOf ct Is DateTimePicker Then
      AddHandler DirectCast(ct, DateTimePicker).ValueChanged, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    ' CheckBox
    If TypeOf ct Is CheckBox Then
      AddHandler DirectCast(ct, CheckBox).CheckedChanged, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    ' RadioButton
    If TypeOf ct Is RadioButton Then
      AddHandler DirectCast(ct, RadioButton).CheckedChanged, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    'DataGrid
    If TypeOf ct Is DataGridView Then
      ' Marks the page dirty when a cell edit ends, not on each keystroke.
      AddHandler DirectCast(ct, DataGridView).CellEndEdit, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    ' CheckedListBox
    If TypeOf ct Is CheckedListBox Then
      AddHandler DirectCast(ct, CheckedListBox).ItemCheck, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If

    ' ListBox
    If TypeOf ct Is ListBox Then
      ' Any click on the list counts as an edit.
      AddHandler DirectCast(ct, ListBox).Click, AddressOf PaintWarningControl
      If Not gWatchedCtrls.Contains(ct) Then
        gWatchedCtrls.Add(ct)
      End If
    End If
  End Sub


  ''' <summary>
  ''' Disable the form from requesting you to save the screen in order to move to another system page...
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub Disable()
    If gWatchedCtrls Is Nothing Then
      Return
    End If
    For Each ct As Control In gWatchedCtrls

      ' TextBox
      If TypeOf ct Is TextBox Then
        RemoveHandler DirectCast(ct, TextBox).KeyPress, AddressOf PaintWarningControl
      End If

      '' MaskedTextBox
      If TypeOf ct Is MaskedTextBox Then
        RemoveHandler DirectCast(ct, MaskedTextBox).KeyPress, AddressOf PaintWarningControl
      End If

      ' ComboBox
      If TypeOf ct Is ComboBox Then
        RemoveHandler DirectCast(ct, ComboBox).SelectedValueChanged, AddressOf PaintWarningControl
      End If

      ' Datetime picker
      If TypeOf ct Is DateTimePicker Then
        RemoveHandler DirectCast(ct, DateTimePicker).ValueChanged, AddressOf PaintWarningControl
      End If

      ' CheckBox
      If TypeOf ct Is CheckBox Then
        RemoveHandler DirectCast(ct, CheckBox).CheckedChanged, AddressOf PaintWarningControl
      End If

      ' RadioButton
      If TypeOf ct Is RadioButton Then
        RemoveHandler DirectCast(ct, RadioButton).CheckedChanged, AddressOf PaintWarningControl
      End If

      'DataGrid
      If TypeOf ct Is DataGridView Then
        RemoveHandler DirectCast(ct, DataGridView).CellEndEdit, AddressOf PaintWarningControl
      End If

      ' CheckedListBox
      If TypeOf ct Is CheckedListBox Then
        RemoveHandler DirectCast(ct, CheckedListBox).ItemCheck, AddressOf PaintWarningControl
      End If

      ' ListBox
      If TypeOf ct Is ListBox Then
        RemoveHandler DirectCast(ct, ListBox).Click, AddressOf PaintWarningControl
      End If
    Next
  End Sub

  ''' <summary>
  ''' Expects gWatchedCtrls to be set.
  ''' </summary>
  Private Sub Enable()
    For Each ct As Control In gWatchedCtrls
      If ct.Controls.Count = 0 Then
        SearchHandlersToSetIfDirty(ct)
      Else
        SearchHandlersToSetIfDirty(ct.Controls)
      End If
    Next
  End Sub
  ''' <summary>
  ''' Clean the warning control (button that triggers a warning if dirty form and it is [was] navigating away)
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub CleanWarningControl()
    If gCtrl Is Nothing Then Return
    RemoveHandler gCtrl.Click, AddressOf PaintWarningControlToOriginalColor
    gCtrl = Nothing
  End Sub

  ''' <summary>
  ''' Remove handlers added to this instance
  ''' </summary>
  Private Sub DisposeHandlers()
    ' IsInEditModeChangedEvent is the delegate field generated for the event; removing every entry
    ' makes this instance drop its references to the subscribers.
    If IsInEditModeChangedEvent IsNot Nothing Then
      ' Enumerate invocation list
      For Each d As [Delegate] In IsInEditModeChangedEvent.GetInvocationList()
        ' Remove
        RemoveHandler IsInEditModeChanged, DirectCast(d, IsInEditModeChangedEventHandler)
      Next
    End If
  End Sub

#End Region

#Region " IDisposable Implementation "
  ' To detect redundant calls
  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' Only the first call does cleanup; later calls find disposedValue already True.
    If Not Me.disposedValue Then
      If disposing Then
        ' Must run before the list is set to Nothing, since it walks the list to remove the
        ' handlers.
        Disable()
        CleanWarningControl()
        DisposeHandlers()
        gWatchedCtrls = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
