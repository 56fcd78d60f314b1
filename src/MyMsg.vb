''' <summary>
''' Short forms of the project's message boxes: W warns, YN asks and runs the action only on Sim.
''' </summary>
Public Class MyMsg

    Public Shared Sub W(ByVal Mensagem As String)
        W(Mensagem, "AVISO")
    End Sub

    Public Shared Sub W(ByVal Mensagem As String, ByVal Titulo As String)
        Utils.MostraMessageBox(Mensagem, Titulo)
    End Sub

    Public Shared Sub YN(ByVal Mensagem As String, ByVal Accao As Action)
        Dim pergunta = AbrePergunta(Mensagem)
        ' The action is called only from the Sim button's event. Any other way of closing the
        ' dialog calls nothing, and the handler is attached before the dialog is shown.
        AddHandler pergunta.BotaoSimClicked, Sub() Accao()
        pergunta.ShowDialog()
    End Sub

    Public Shared Sub YN(ByVal Mensagem As String, ByVal Accao As Action(Of Object), ByVal Estado As Object)
        Dim pergunta = AbrePergunta(Mensagem)
        ' The lambda captures Estado and hands it to the action unchanged, so one action can serve
        ' several calls with different state.
        AddHandler pergunta.BotaoSimClicked, Sub() Accao(Estado)
        pergunta.ShowDialog()
    End Sub

    Private Shared Function AbrePergunta(ByVal Mensagem As String) As MyYesOrNoMessageBox
        Dim pergunta As New MyYesOrNoMessageBox
        pergunta.TituloMensagem = "Confirmar"
        pergunta.ConteudoMensagem = Mensagem
        Return pergunta
    End Function

End Class
