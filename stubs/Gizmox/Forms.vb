' Stand-in for Visual WebGUI (Gizmox.WebGUI.Forms): forms (ShowDialog does not block), containers,
' labels, buttons, tooltips, the HTML box and the upload dialog of the in-memory control model.
Imports System.ComponentModel
Imports System.Drawing

Namespace Gizmox.WebGUI.Forms

    Public Class Form
        Inherits Control

        Private Shared ReadOnly _open As New List(Of Form)
        Private _loaded As Boolean
        Private _closed As Boolean

        Public Property FormBorderStyle As FormBorderStyle
        Public Property MaximizeBox As Boolean = True
        Public Property MinimizeBox As Boolean = True
        Public Property DialogResult As DialogResult

        Public Event Load As EventHandler
        Public Event FormClosed As EventHandler

        Public Sub New()
            Visible = False
        End Sub

        ''' <summary>The forms shown and not yet closed, oldest first.</summary>
        Public Shared ReadOnly Property OpenForms As List(Of Form)
            Get
                Return _open
            End Get
        End Property

        ''' <summary>Does not block: shows the form, raises Load the first time and returns.</summary>
        Public Function ShowDialog() As DialogResult
            Show()
            Return DialogResult
        End Function

        Public Sub Show()
            _closed = False
            Visible = True
            If Not _open.Contains(Me) Then _open.Add(Me)
            If _loaded Then Return
            _loaded = True
            RaiseEvent Load(Me, EventArgs.Empty)
        End Sub

        ''' <summary>Hides the form, takes it off OpenForms and raises FormClosed once.</summary>
        Public Sub Close()
            _open.Remove(Me)
            If _closed Then Return
            _closed = True
            Visible = False
            RaiseEvent FormClosed(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _open.Remove(Me)
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class UserControl
        Inherits Control
    End Class

    Public Class Panel
        Inherits Control
    End Class

    Public Class Label
        Inherits Control

        Public Property TextAlign As ContentAlignment
    End Class

    Public Class Button
        Inherits Control
    End Class

    Public Class ToolTip
        Inherits Component

        Private ReadOnly _tips As New Dictionary(Of Control, String)

        Public Sub SetToolTip(control As Control, caption As String)
            _tips(control) = caption
        End Sub
    End Class

    Public Class HtmlBox
        Inherits Control

        Public Property Url As String = ""
        Public Property Html As String = ""
        Public Property ContentType As String = ""
        Public Property Expires As Integer
        ''' <summary>How often printing was asked for (the browser's print has no stand-in).</summary>
        Public ReadOnly Property PrintCount As Integer

        Public Sub Print()
            _PrintCount += 1
        End Sub
    End Class

    ''' <summary>
    ''' The upload dialog. A test or the example chooses the file with ChooseFile; the next
    ''' ShowDialog then takes it, raises FileOk and returns OK (Cancel with no file or a cancelled
    ''' FileOk).
    ''' </summary>
    Public Class OpenFileDialog
        Inherits Component

        Private _chosen As UploadedFile

        Public Property Title As String = ""
        Public Property Tag As Object
        Public Property FileName As String = ""
        Public Property File As UploadedFile

        Public Event FileOk As CancelEventHandler

        ''' <summary>User act: the file (path on disk, name on the user's machine) to upload next.</summary>
        Public Sub ChooseFile(path As String, originalFileName As String)
            _chosen = New UploadedFile(path, originalFileName)
        End Sub

        Public Function ShowDialog() As DialogResult
            If _chosen Is Nothing Then Return DialogResult.Cancel
            File = _chosen
            FileName = _chosen.FileName
            _chosen = Nothing
            Dim e As New CancelEventArgs
            RaiseEvent FileOk(Me, e)
            Return If(e.Cancel, DialogResult.Cancel, DialogResult.OK)
        End Function

        Public Class UploadedFile
            Public ReadOnly Property FileName As String
            Public ReadOnly Property OriginalFileName As String

            Public Sub New(fileName As String, originalFileName As String)
                Me.FileName = fileName
                Me.OriginalFileName = originalFileName
            End Sub
        End Class
    End Class

End Namespace
