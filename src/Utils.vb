Imports Gizmox.WebGUI.Forms
Imports InovarMais.Core.Extensions

''' <summary>
''' Helpers shared by the screens: the project's own message box and errors popup, and the
''' quantity validator.
''' </summary>
Public Class Utils

    Public Shared Sub MostraMessageBox(ByVal Mensagem As String, ByVal Titulo As String)
        Dim msgBox As New MyOwnMessageBox
        msgBox.TituloMensagem = Titulo
        msgBox.ConteudoMensagem = Mensagem
        msgBox.PopulateForm()
        msgBox.ShowDialog()
    End Sub

    Public Shared Sub OpenPopupErrosProgressBar(ByVal Erros As String, ByVal Titulo As String)
        Dim popup As New JErrosProgressBar
        popup.PopulateForm(Erros, Titulo)
        popup.ShowDialog()
    End Sub

    ''' <summary>
    ''' Accepts whole numbers from 0 up, written with digits only.
    ''' </summary>
    Public Shared ReadOnly Property PositiveInteger As TextBoxValidation
        Get
            Return New TextBoxValidation("^\d+$", "Introduza um número inteiro positivo")
        End Get
    End Property

    ''' <summary>
    ''' "(1,2,3)" for an IN clause. Integer keys need no quotes, so Aspas is not used.
    ''' </summary>
    Public Shared Function BuildIN(ByVal Lista As List(Of Integer), ByVal Aspas As String) As String
        Return Lista.BuildIN()
    End Function

End Class
