' A yes/no dialog whose property setters write straight to the form: the title sets the
' upper-cased caption and the content sets the message label, so no populate step is needed. Each
' button closes and disposes the form, then raises BotaoSimClicked or BotaoNaoClicked to report
' the choice.
Imports Gizmox.WebGUI.Forms

Public Class MyYesOrNoMessageBox

    Private _TituloMensagem As String
    Private _ConteudoMensagem As String

    <System.ComponentModel.Browsable(False)>
    Public Property TituloMensagem As String
        Get
            Return Me._TituloMensagem
        End Get
        Set(value As String)
            Me._TituloMensagem = value
            Me.Text = Me.TituloMensagem.ToUpper
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ConteudoMensagem As String
        Get
            Return Me._ConteudoMensagem
        End Get
        Set(value As String)
            Me._ConteudoMensagem = value
            Me.LblMessageText.Text = Me.ConteudoMensagem
        End Set
    End Property


    Public Event BotaoNaoClicked()
    Public Event BotaoSimClicked()


    Private Sub BtNao_Click(sender As Object, e As System.EventArgs) Handles BtNao.Click
        MyBase.Close()
        MyBase.Dispose()
        ' The event is raised only after Close and Dispose, so handlers run once the form is
        ' already gone.
        RaiseEvent BotaoNaoClicked()
    End Sub

    Private Sub BtSim_Click(sender As System.Object, e As System.EventArgs) Handles BtSim.Click
        MyBase.Close()
        MyBase.Dispose()
        RaiseEvent BotaoSimClicked()
    End Sub

End Class
