Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares

''' <summary>
''' The message and Yes/No boxes through Utils and MyMsg, and the unsaved-changes warning.
''' </summary>
Public Class MensagensTests
    Inherits Base

    <Fact>
    Public Sub YN_CorreAAccaoSoNoSim()
        ' YN passes its third argument, 7, to the action as the state.
        Dim corridas As New List(Of Object)
        MyMsg.YN("Deseja Remover?", Sub(estado) corridas.Add(estado), 7)
        Dim pergunta = Aberto(Of MyYesOrNoMessageBox)()
        Assert.Equal("Deseja Remover?", pergunta.LblMessageText.Text)
        ' Não closes the question without running the action.
        pergunta.BtNao.PerformClick()
        Assert.Empty(corridas)

        MyMsg.YN("Deseja Remover?", Sub(estado) corridas.Add(estado), 7)
        ' Sim runs the action once with that state and closes the box.
        Aberto(Of MyYesOrNoMessageBox)().BtSim.PerformClick()
        Assert.Equal(New Object() {7}, corridas)
        Assert.Null(Aberto(Of MyYesOrNoMessageBox)())
    End Sub

    <Fact>
    Public Sub W_EMostraMessageBox_MostramTextoETitulo()
        ' W uses "AVISO" as the box title.
        MyMsg.W("Não introduziu um valor válido")
        Dim caixa = Aberto(Of MyOwnMessageBox)()
        Assert.Equal("Não introduziu um valor válido", caixa.LblMessageText.Text)
        Assert.Equal("AVISO", caixa.Text)
        caixa.BtFechar.PerformClick()
        Assert.Null(Aberto(Of MyOwnMessageBox)())

        ' The title given to MostraMessageBox is shown in capitals, so "Importação" becomes
        ' "IMPORTAÇÃO".
        Utils.MostraMessageBox("Sem escolas", "Importação")
        Assert.Equal("IMPORTAÇÃO", Aberto(Of MyOwnMessageBox)().Text)
    End Sub

    <Fact>
    Public Sub AvisoDeAlteracoes_PintaGravarAoEscreverERepoeAoClicar()
        Dim ecra As New JEditarManual
        ' An empty Manual, empty dictionaries and blank strings are enough to open the edit screen
        ' for SASE.
        ecra.PopulateForm(Services.TipoPrograma.SASE, New Models.Manual, New Dictionary(Of Integer, String), New Dictionary(Of Integer, String), 2025, 2025, "", "", False)
        ecra.ShowDialog()
        Assert.Equal("BtGravar_Style", ecra.btGravar.CustomTemplate)
        ' Typing into a field adds the AlertGravar class to the save button's template.
        ecra.txtCodigo.PerformTyping("X")
        Assert.Equal("BtGravar_Style AlertGravar", ecra.btGravar.CustomTemplate)
        ' With no title the click saves nothing, but the warning is cleared.
        ecra.btGravar.PerformClick()
        Assert.Equal("BtGravar_Style", ecra.btGravar.CustomTemplate)
    End Sub
End Class
