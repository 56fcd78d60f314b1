Imports Gizmox.WebGUI.Forms
Imports InovarMais.Core.Web.Extensions.UI
Imports ManuaisEscolares

''' <summary>
''' The stock screen (MovimentosStockManuais), its movements and the stock registers
''' (JLstRegistoManEntradaSaida).
''' </summary>
Public Class StockTests
    Inherits Base

    ' Seeded by Semeia: textbook 111 at schools A (r1) and B (r2), textbook 222 at A (r3), all 2024.
    Private r1, r2, r3 As Integer

    ''' <summary>
    ''' Registers Entrada 10 of r1 on 01-09-2024 and 5 of r2 on 02-09-2024; Ana borrows r1 on 03-09-2024.
    ''' </summary>
    Private Sub Semeia()
        ' Two schools, so the same textbook gives two records (r1, r2) that the stock screen
        ' groups together.
        Dim escA = Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome) VALUES ('Escola A') RETURNING Pk_EscolaAgrupamento")
        Dim escB = Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome) VALUES ('Escola B') RETURNING Pk_EscolaAgrupamento")
        Dim m1 = Catalogo("Matemática A", "111", "Matemática", 14)
        r1 = Registo(m1, escA, 14, 2024)
        r2 = Registo(m1, escB, 14, 2024)
        r3 = Registo(Catalogo("Português", "222", "Português", 15), escA, 15, 2024)
        Regista(r1, #9/1/2024#, "Entrada", 10)
        Regista(r2, #9/2/2024#, "Entrada", 5)
        Empresta("Ana Silva", 2024, r1, #9/3/2024#)
    End Sub

    ''' <summary>
    ''' Friend Shared so other test classes can reuse these inserts. The textbook is marked
    ''' available, with its reference grade.
    ''' </summary>
    Friend Shared Function Catalogo(titulo As String, isbn As String, disciplina As String, anoRef As Integer) As Integer
        Return Bd.Exec("INSERT INTO dalident.ManualEscolar (Titulo, Isbn, Disciplina, Fk_AnoEscolarRefer, EstaDisponivel) VALUES (@p0, @p1, @p2, @p3, true) RETURNING Pk_ManualEscolar",
                       titulo, isbn, disciplina, anoRef)
    End Function

    ''' <summary>
    ''' Each record starts with 0 initial units, price 12.5, and is active and regular.
    ''' </summary>
    Friend Shared Function Registo(manual As Integer, escola As Object, ano As Integer, anoLetivo As Integer) As Integer
        Return Bd.Exec("INSERT INTO dalident.ManualEscolarAnoLetivo (Fk_ManualEscolar, Fk_EscolaAgrupamento, AnoLectivo, Fk_AnoEscolar, Profissional, Recorrente, UnidadesIniciais, Preco, Ativo) " &
                       "VALUES (@p0, @p1, @p2, @p3, false, false, 0, 12.5, true) RETURNING Pk_ManualEscolarAnoLetivo", manual, escola, anoLetivo, ano)
    End Function

    Friend Shared Sub Regista(registo As Integer, data As Date, tipo As String, qt As Integer)
        Bd.Exec("INSERT INTO dalsase.RegistoManualEntradaSaida (Fk_ManualEscolarAnoLetivo, DataMovimento, TipoMovimento, Quantidade) VALUES (@p0, @p1, @p2, @p3)", registo, data, tipo, qt)
    End Sub

    ''' <summary>A pupil, an application of that school year and its loan of the record (returned when devolucao is given).</summary>
    Friend Shared Sub Empresta(nome As String, anoLetivo As Integer, registo As Integer, data As Date, Optional devolucao As Object = Nothing)
        ' Each call adds a new pupil, always with process number 1. The application is grade 14
        ' with the loan flag set.
        Dim aluno = Bd.Exec("INSERT INTO dalident.IdentAluno (Nome, NumeroProcesso) VALUES (@p0, 1) RETURNING Pk_IdentAluno", nome)
        Dim cand = Bd.Exec("INSERT INTO dalsase.Candidatura (Fk_Aluno, AnoLectivo, Fk_Ano, EmprestimoLivros) VALUES (@p0, @p1, 14, true) RETURNING Pk_Candidatura", aluno, anoLetivo)
        ' The loan is numbered 1. The return date is cast to date, and DBNull is used when no
        ' return is given.
        Bd.Exec("INSERT INTO dalsase.ManualEscolarAluno (Fk_Candidatura, Fk_ManualEscolarAnoLetivo, NRegisto, Data, Devolucao) VALUES (@p0, @p1, 1, @p2, @p3::date)",
                cand, registo, data, If(devolucao, DBNull.Value))
    End Sub

    ''' <summary>Each row's sub-item texts at the given indexes (all when none), joined by "|".</summary>
    Friend Shared Function Linhas(lv As ListView, ParamArray colunas() As Integer) As String()
        ' With no indexes every sub-item is joined, otherwise only the listed columns in the order
        ' given.
        Return lv.Items.Select(Function(it) String.Join("|", If(colunas.Length = 0, it.SubItems.Select(Function(s) s.Text),
                                                                colunas.Select(Function(c) it.SubItems(c).Text)))).ToArray
    End Function

    Private Shared Function Dia(d As Integer) As String
        ' CStr formats the date in the current culture, the same way the screen is expected to
        ' show it.
        Return CStr(New Date(2024, 9, d))
    End Function

    Private Function AbreEcra() As MovimentosStockManuais
        Semeia()
        Dim ecra As New MovimentosStockManuais
        ' The screen is filled for school year 2024 after seeding. It is not shown as a dialog
        ' here.
        ecra.PopulateForm(2024)
        Return ecra
    End Function

    <Fact>
    Public Sub Ecra_AgrupaFiltraERecarrega()
        Dim ecra = AbreEcra()
        ' Group row: subject|ISBN|grade|title|stock. Mathematics stock 14 = 10 in at A + 5 in at B
        ' − 1 loan, and Português has no movements, so 0.
        Dim mat = "Matemática|111|10º Ano|Matemática A|14", por = "Português|222|11º Ano|Português|0"
        Assert.Equal({mat, por}, Linhas(ecra.LV_Manuais))

        ecra.CmbDisciplina.Focus()
        ' Index 2 of the subject combo leaves only Português.
        ecra.CmbDisciplina.SelectedIndex = 2
        Assert.Equal({por}, Linhas(ecra.LV_Manuais))

        ' Each reload clears the previous filter before the next one is tried.
        ecra.btReload.PerformClick()
        ecra.CmbAnoEscolar.Focus()
        ecra.CmbAnoEscolar.SelectedValue = 14
        Assert.Equal({mat}, Linhas(ecra.LV_Manuais))
        ecra.CmbEscola.Focus()
        ecra.CmbEscola.Text = "Escola B"
        ' Filtering by school B keeps only B's entry of 5.
        Assert.Equal({"Matemática|111|10º Ano|Matemática A|5"}, Linhas(ecra.LV_Manuais))

        ecra.btReload.PerformClick()
        ' Changing the text alone does not filter; Enter applies it.
        ecra.txtManual.Text = "portu"
        Assert.Equal(2, ecra.LV_Manuais.Items.Count)
        ecra.txtManual.PerformEnterKeyDown()
        Assert.Equal({por}, Linhas(ecra.LV_Manuais))

        ' The reload clears the filters and reads the stock again.
        Regista(r3, #9/4/2024#, "Entrada", 4)
        ecra.btReload.PerformClick()
        Assert.Equal({mat, "Português|222|11º Ano|Português|4"}, Linhas(ecra.LV_Manuais))
        Assert.Equal("", ecra.txtManual.Text)
    End Sub

    <Fact>
    Public Sub Movimentos_DoGrupoDoRegistoEDetalheDoDia()
        Dim ecra = AbreEcra()
        ' Selecting the group row lists its movements by day, with a running stock: 10, then 15,
        ' then 14 after the loan counted as one out.
        Dim grupo = ecra.LV_Manuais.Items(0)
        ecra.LV_Manuais.SelectedItem = grupo
        ecra.LV_Manuais.PerformClick()
        Assert.Equal({Dia(1) & "|10|0|10", Dia(2) & "|5|0|15", Dia(3) & "|0|1|14"}, Linhas(ecra.LV_Stock))
        Assert.Equal({"15", "1", "14"}, {ecra.txtTotalEntrada.Text, ecra.txtTotalSaida.Text, ecra.txtTotalStock.Text})

        ' The group's panel lists one row per school. A has 9 (10 in, 1 loan) and B has 5, and the
        ' rows are sorted because their order is not fixed.
        Dim painel = UiExtensions.TryCastObjectPanelTo(Of GrupoManuaisControlMovimentos)(grupo)
        Assert.True(painel.Visible)
        Assert.Equal({"2024/25|10º Ano|Escola A|9", "2024/25|10º Ano|Escola B|5"}, Linhas(painel.LV_ManuaisEsc, 1, 2, 3, 5).OrderBy(Function(s) s))

        ' Selecting a day row opens its detail, naming the borrower with 0 in and 1 out.
        ecra.LV_Stock.SelectedItem = ecra.LV_Stock.Items(2)
        ecra.LV_Stock.PerformClick()
        Dim detalhe = UiExtensions.TryCastObjectPanelTo(Of ManualStockInfoControl)(ecra.LV_Stock.Items(2))
        Assert.True(detalhe.Visible)
        Assert.Equal({"Ana Silva|0|1"}, Linhas(detalhe.LV_Movimentos))

        ' Choosing school B's row narrows the stock list and totals to r2's movements.
        painel.LV_ManuaisEsc.SelectedItem = painel.LV_ManuaisEsc.Items.First(Function(it) it.SubItems(3).Text = "Escola B")
        painel.LV_ManuaisEsc.PerformClick()
        Assert.Equal({Dia(2) & "|5|0|5"}, Linhas(ecra.LV_Stock))
        Assert.Equal({"5", "0", "5"}, {ecra.txtTotalEntrada.Text, ecra.txtTotalSaida.Text, ecra.txtTotalStock.Text})
    End Sub

    ''' <summary>Opens the registers of r1 (school A) from the group panel's button, as the user does.</summary>
    Private Function AbreRegistos(ecra As MovimentosStockManuais) As JLstRegistoManEntradaSaida
        Dim painel = UiExtensions.TryCastObjectPanelTo(Of GrupoManuaisControlMovimentos)(ecra.LV_Manuais.Items(0))
        Dim linha = painel.LV_ManuaisEsc.Items.First(Function(it) it.SubItems(3).Text = "Escola A")
        ' Column 6 of the school row holds a control whose click opens that record's registers.
        CType(linha.SubItems(6), ListViewItem.ListViewSubControlItem).Control.PerformClick()
        Return Aberto(Of JLstRegistoManEntradaSaida)()
    End Function

    Private Shared Sub NovaLinha(dialogo As JLstRegistoManEntradaSaida, data As String, tipo As String, qt As String)
        ' The new row is the last one. Date, type (through its combo) and quantity are set before
        ' saving.
        dialogo.btNovo.PerformClick()
        Dim linha = dialogo.LV_Movimentos.Items.Last
        linha.SubItems(0).Text = data
        CType(CType(linha.SubItems(1), ListViewItem.ListViewSubControlItem).Control, ComboBox).SelectedValue = tipo
        linha.SubItems(2).Text = qt
        dialogo.btGravar.PerformClick()
    End Sub

    Private Function Registos() As Integer
        ' Counts the register entries of r1. The seeded Entrada makes 1.
        Return CInt(Bd.Exec("SELECT count(*) FROM dalsase.RegistoManualEntradaSaida WHERE Fk_ManualEscolarAnoLetivo = @p0", r1))
    End Function

    <Fact>
    Public Sub Registos_AcrescentaRemoveEAtualizaOStockDoGrupo()
        Dim ecra = AbreEcra()
        Dim dialogo = AbreRegistos(ecra)
        ' Register row: date|type|quantity|X, where column 3 holds the remove control.
        Assert.Equal({Dia(1) & "|Entrada|10|X"}, Linhas(dialogo.LV_Movimentos))

        NovaLinha(dialogo, "05-09-2024", "Saida", "3")
        Assert.Equal("Gravação Completa", Aberto(Of MyOwnMessageBox)().LblMessageText.Text)
        Assert.Equal({Dia(1) & "|Entrada|10|X", Dia(5) & "|Saida|3|X"}, Linhas(dialogo.LV_Movimentos))

        ' Removing asks for confirmation. After Sim, the seeded Entrada is deleted and only the
        ' new Saida remains.
        CType(dialogo.LV_Movimentos.Items(0).SubItems(3), ListViewItem.ListViewSubControlItem).Control.PerformClick()
        Dim pergunta = Aberto(Of MyYesOrNoMessageBox)()
        Assert.Equal("Deseja Remover?", pergunta.LblMessageText.Text)
        pergunta.BtSim.PerformClick()
        Assert.Equal({Dia(5) & "|Saida|3|X"}, Linhas(dialogo.LV_Movimentos))
        Assert.Equal("Saida", Bd.Exec("SELECT TipoMovimento FROM dalsase.RegistoManualEntradaSaida WHERE Fk_ManualEscolarAnoLetivo = @p0", r1))

        ' r1 is now -4 (the loan and the exit of 3) and r2 5: closing shows 1 on the group row.
        dialogo.Close()
        ' The group row's stock column is found through cQtStock.Index rather than a fixed
        ' position.
        Assert.Equal("1", ecra.LV_Manuais.Items(0).SubItems(ecra.cQtStock.Index).Text)
    End Sub

    <Theory>
    <InlineData("01-09-2024", "Entrada", "2", "Entrada: Não pode registar porque já existe um registo de entrada nesta data, ")>
    <InlineData("06-09-2024", "Saida", "0", "Saida: Quantidade Deve Ser Superior a Zero")>
    <InlineData("31-02-2024", "Entrada", "2", "Data inválida")>
    Public Sub Registos_RecusaMesmoDiaETipoQuantidadeZeroEDataInvalida(data As String, tipo As String, qt As String, mensagem As String)
        ' Entrada on 01-09-2024 clashes with the seeded entry of that date. A quantity of 0 and
        ' 31-02-2024 are refused too.
        Dim dialogo = AbreRegistos(AbreEcra())
        NovaLinha(dialogo, data, tipo, qt)
        ' The refusal is matched by its start among all open message boxes. No "Gravação Completa"
        ' box may appear, and r1 keeps its single entry.
        Assert.Contains(Form.OpenForms.OfType(Of MyOwnMessageBox), Function(m) m.LblMessageText.Text.StartsWith(mensagem))
        Assert.DoesNotContain(Form.OpenForms.OfType(Of MyOwnMessageBox), Function(m) m.LblMessageText.Text = "Gravação Completa")
        Assert.Equal(1, Registos())
    End Sub
End Class
