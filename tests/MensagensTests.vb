Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares

''' <summary>
''' Job 12: the message and Yes/No boxes through Utils and MyMsg, and the unsaved-changes warning.
''' </summary>
Public Class MensagensTests
    Inherits Base

    <Fact>
    Public Sub YN_CorreAAccaoSoNoSim()
        Dim corridas As New List(Of Object)
        MyMsg.YN("Deseja Remover?", Sub(estado) corridas.Add(estado), 7)
        Dim pergunta = Aberto(Of MyYesOrNoMessageBox)()
        Assert.Equal("Deseja Remover?", pergunta.LblMessageText.Text)
        pergunta.BtNao.PerformClick()
        Assert.Empty(corridas)

        MyMsg.YN("Deseja Remover?", Sub(estado) corridas.Add(estado), 7)
        Aberto(Of MyYesOrNoMessageBox)().BtSim.PerformClick()
        Assert.Equal(New Object() {7}, corridas)
        Assert.Null(Aberto(Of MyYesOrNoMessageBox)())
    End Sub
End Class
