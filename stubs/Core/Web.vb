' Stand-in for the core library's UI part (InovarMais.Core.Web): the base form and user control of
' the screens, the styler and the UI extensions, over the Visual WebGUI stand-in (Gizmox.WebGUI.Forms).
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Gizmox.WebGUI.Forms
Imports InovarMais.Core.Shared

Namespace InovarMais.Core.Web
    Public Class FormBase
        Inherits Form

        Private _onFinished As Action
        Private _working As Boolean
        Private _finished As Boolean

        ''' <summary>What a screen shows when the host opens it; the screens declare their own.</summary>
        Public Overridable Sub PopulateForm()
        End Sub

        ''' <summary>
        ''' Runs the work now, on this thread; onFinished runs once the work has called
        ''' SetAsyncTaskAsFinished (after the work returns), or when it is called later.
        ''' </summary>
        Public Sub StartAsyncTask(ByVal work As Action, ByVal onFinished As Action, Optional ByVal interval As Integer = 0,
                                  Optional ByVal message As String = "", Optional ByVal state As Object = Nothing)
            _onFinished = onFinished
            _finished = False
            _working = True
            Try
                work()
            Finally
                _working = False
            End Try
            If _finished Then Finish()
        End Sub

        Public Sub SetAsyncTaskAsFinished()
            _finished = True
            If Not _working Then Finish()
        End Sub

        Private Sub Finish()
            Dim onFinished = _onFinished
            _onFinished = Nothing
            onFinished?.Invoke()
        End Sub

        ''' <summary>
        ''' The browser download: writes the whole stream as fileName in the folder named by
        ''' MANUAIS_DOWNLOADS (default: manuais-downloads in the temp folder) and returns its path.
        ''' </summary>
        Public Function SendFile(ByVal stream As Stream, ByVal fileName As String, ByVal contentType As DownloadContentType) As String
            Dim folder = Environment.GetEnvironmentVariable("MANUAIS_DOWNLOADS")
            If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "manuais-downloads")
            Directory.CreateDirectory(folder)
            Dim target = Path.Combine(folder, fileName)
            If stream.CanSeek Then stream.Position = 0
            Using f = File.Create(target)
                stream.CopyTo(f)
            End Using
            Return target
        End Function
    End Class

    Public Class UserControlBase
        Inherits UserControl
    End Class
End Namespace

Namespace InovarMais.Core.Web.Style
    Public NotInheritable Class Styler
        ''' <summary>Applies the control's CustomTemplate again; drawing it is the renderer's, which the stand-in has not.</summary>
        Public Shared Sub ForceApply(ByVal control As Control)
            control.Update()
        End Sub
    End Class
End Namespace

Namespace InovarMais.Core.Web.Extensions.UI
    Public Module UiExtensions
        ''' <summary>The control that the item carries as its panel, as T; Nothing when none or not a T.</summary>
        Public Function TryCastObjectPanelTo(Of T As Class)(ByVal item As ListViewItem) As T
            If item Is Nothing Then Return Nothing
            Return TryCast(item.ObjectPanel, T)
        End Function

        <Extension>
        Public Sub DisposeChildren(ByVal control As Control)
            For Each c In control.Controls.ToList()
                c.Dispose()
            Next
        End Sub
    End Module
End Namespace
