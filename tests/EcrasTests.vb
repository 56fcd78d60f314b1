Imports System.IO
Imports Gizmox.WebGUI.Forms
Imports iTextSharp.text.pdf
Imports ManuaisEscolares

''' <summary>
''' Textbook states, the export choice and the errors popup.
''' </summary>
Public Class EcrasTests
    Inherits BaseEdicao

    Private Shared Function AbreEstados() As JConfEstadosManuais
        Dim ecra As New JConfEstadosManuais
        ecra.PopulateForm(2025, 2025, "10.0.0.1", "ana")
        ecra.ShowDialog()
        Return ecra
    End Function

    ''' <summary>The control in a row's column (0: description box, 1: active box).</summary>
    Private Shared Function Celula(Of T As Control)(ecra As JConfEstadosManuais, linha As Integer, coluna As Integer) As T
        ' Column 0 holds a TextBox and column 1 a CheckBox, each as a control sub-item. A plain
        ' text sub-item in that column would fail the cast.
        Return CType(CType(ecra.LVEstados.Items(linha).SubItems(coluna), ListViewItem.ListViewSubControlItem).Control, T)
    End Function

    <Fact>
    Public Sub Estados_AdicionaEditaAtivaEGravaTodos()
        Bd.Exec("INSERT INTO dalsase.EstadoManual (Descricao, Activo) VALUES ('Novo', true), ('Usado', false)")
        Dim ecra = AbreEstados()
        ' For a control sub-item, SubItems(0).Text is the text of its box.
        Assert.Equal({"Novo|True", "Usado|False"},
                     ecra.LVEstados.Items.Select(Function(i) i.SubItems(0).Text & "|" & Celula(Of CheckBox)(ecra, i.Index, 1).Checked).ToArray())

        ecra.btNovoEstado.PerformClick()
        Celula(Of TextBox)(ecra, 2, 0).PerformTyping("Danificado")
        ' As in the deletion test, clicking a row's box selects that row before typing. The
        ' checkbox click on row 1 then turns Usado active.
        Celula(Of TextBox)(ecra, 0, 0).PerformClick()
        Celula(Of TextBox)(ecra, 0, 0).PerformTyping("Como novo")
        Celula(Of CheckBox)(ecra, 1, 1).PerformClick()
        ecra.btGravar.PerformClick()

        Assert.Equal("Gravação Completa", Mensagem())
        Assert.Null(Aberto(Of JConfEstadosManuais)())
        ' The added state is saved last, after both edited rows, and the screen closes behind the
        ' success message.
        Assert.Equal({"Como novo|True", "Usado|True", "Danificado|True"}, LinhasBd("SELECT Descricao, Activo FROM dalsase.EstadoManual ORDER BY Pk_EstadoManual"))
    End Sub

    <Fact>
    Public Sub Estados_ApagaAposSimSoOQueNenhumAlunoUsa()
        Dim usado = Bd.Exec("INSERT INTO dalsase.EstadoManual (Descricao, Activo) VALUES ('Novo', true) RETURNING Pk_EstadoManual")
        Dim livre = Bd.Exec("INSERT INTO dalsase.EstadoManual (Descricao, Activo) VALUES ('Perdido', false) RETURNING Pk_EstadoManual")
        Bd.Exec("INSERT INTO dalsase.ManualEscolarAluno (Fk_Estado) VALUES (@p0)", usado)
        Dim ecra = AbreEstados()
        ecra.btnApagaEstado.PerformClick()
        Assert.Equal("Selecione o estado a apagar!", Mensagem())

        ' Row 0, Novo, is used by a pupil's textbook, so it stays even after Sim. The loop relies
        ' on that, since row 1 would not exist had row 0 gone. A yes/no box opens for both rows.
        For linha = 0 To 1
            Celula(Of TextBox)(ecra, linha, 0).PerformClick()
            ecra.btnApagaEstado.PerformClick()
            Aberto(Of MyYesOrNoMessageBox)().BtSim.PerformClick()
        Next
        Assert.Equal({"Novo"}, ecra.LVEstados.Items.Select(Function(i) i.SubItems(0).Text).ToArray())
        ecra.btGravar.PerformClick()

        Assert.Equal({"Novo"}, LinhasBd("SELECT Descricao FROM dalsase.EstadoManual"))
        ' Only the deleted free state is logged, with its key in both the details and TargetId.
        Assert.Equal({"GESTÃO STOCKS APAGAR ESTADO MANUAL ESCOLAR|Estado com ID " & livre & ", descricao Perdido, não ativo.|" & livre},
                     LinhasBd("SELECT Titulo, Detalhes, TargetId FROM dalsase.LogManuaisEscolares"))
    End Sub

    <Theory>
    <InlineData("Todos", 0)>
    <InlineData("Ativos", 1)>
    <InlineData("Não Ativos", 2)>
    Public Sub Exportar_DevolveAOpcaoEscolhida(escolha As String, opcao As Integer)
        Dim ecra As New JExportarManual
        ecra.PopulateForm()
        ecra.ShowDialog()
        ecra.cmbAtivos.Text = escolha
        Assert.False(ecra.Gravou)
        ecra.btGravar.PerformClick()
        Assert.True(ecra.Gravou)
        Assert.Equal(opcao, ecra.Opcao)
        Assert.Null(Aberto(Of JExportarManual)())
    End Sub

    <Theory>
    <InlineData("Lista Final", "Lista Final", "Lista_Final.pdf")>
    <InlineData(" ", "ERROS", "Erros.pdf")>
    Public Sub Erros_MostraEImprimeEmPdf(titulo As String, rotulo As String, ficheiro As String)
        ' The PDF goes to the folder named by MANUAIS_DOWNLOADS. That variable points at a fresh
        ' temp folder here and is restored in Finally.
        Dim antes = Environment.GetEnvironmentVariable("MANUAIS_DOWNLOADS")
        Dim pasta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MANUAIS_DOWNLOADS", pasta)
        Try
            ' A blank title shows "ERROS" and writes Erros.pdf, while "Lista Final" is written as
            ' Lista_Final.pdf.
            Utils.OpenPopupErrosProgressBar("Linha 3: ISBN em falta", titulo)
            Dim ecra = Aberto(Of JErrosProgressBar)()
            Assert.Equal(rotulo, ecra.lbltitulo.Text)
            Assert.Equal("Linha 3: ISBN em falta", ecra.txtErros.Text)
            ecra.btImprimir.PerformClick()
            Dim pdf As New PdfReader(Path.Combine(pasta, ficheiro))
            ' The page content holds shown text as PDF literal strings in parentheses, hence the
            ' brackets around the text sought.
            Assert.Contains("(Linha 3: ISBN em falta)", Text.Encoding.ASCII.GetString(pdf.GetPageContent(1)))
        Finally
            Environment.SetEnvironmentVariable("MANUAIS_DOWNLOADS", antes)
            If Directory.Exists(pasta) Then Directory.Delete(pasta, True)
        End Try
    End Sub
End Class
