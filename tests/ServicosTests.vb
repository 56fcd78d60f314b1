Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services

''' <summary>
''' The public calls the host makes on ManuaisGeral, AnosEscolares and Escolas.
''' </summary>
Public Class ServicosTests
    Inherits Base

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test has its own service and its
    ''' own keys set by Semeia.
    ''' </summary>
    Private ReadOnly Servico As New ManuaisGeral
    ' Seeded by Semeia: two offers of one catalogue textbook (mx1, mx2), another (my); applications c1, c2, c3.
    Private mx1, mx2, my, c1, c2, c3 As Integer

    ''' <summary>
    ''' The title is passed once and used for both Titulo and Isbn, with the discipline fixed as
    ''' 'D'.
    ''' </summary>
    Private Shared Function Catalogo(ByVal titulo As String) As Integer
        Return Bd.Exec("INSERT INTO dalident.ManualEscolar (Titulo, Isbn, Disciplina) VALUES (@p0, @p0, 'D') RETURNING Pk_ManualEscolar", titulo)
    End Function

    ''' <summary>
    ''' An offer is a catalogue textbook for one grade, school and school year. Profissional and
    ''' Recorrente are false, and the new key is returned.
    ''' </summary>
    Private Shared Function Oferta(ByVal catalogo As Integer, ByVal ano As Integer, ByVal escola As Integer, ByVal anoLetivo As Integer, Optional ByVal ativo As Boolean = True) As Integer
        Return Bd.Exec("INSERT INTO dalident.ManualEscolarAnoLetivo (Fk_ManualEscolar, Fk_AnoEscolar, Fk_EscolaAgrupamento, AnoLectivo, Ativo, Profissional, Recorrente) " &
                       "VALUES (@p0, @p1, @p2, @p3, @p4, false, false) RETURNING Pk_ManualEscolarAnoLetivo", catalogo, ano, escola, anoLetivo, ativo)
    End Function

    Private Shared Function Candidatura(ByVal aluno As Integer, ByVal anoLetivo As Integer, ByVal ano As Integer, Optional ByVal emprestimo As Boolean = False) As Integer
        Return Bd.Exec("INSERT INTO dalsase.Candidatura (Fk_Aluno, AnoLectivo, Fk_Ano, EmprestimoLivros) VALUES (@p0, @p1, @p2, @p3) RETURNING Pk_Candidatura", aluno, anoLetivo, ano, emprestimo)
    End Function

    ''' <summary>
    ''' Every loan gets the same fixed date. nregisto defaults to 1 when the test does not care
    ''' about numbering.
    ''' </summary>
    Private Shared Function Emprestimo(ByVal candidatura As Integer, ByVal oferta As Integer, Optional ByVal nregisto As Integer = 1) As Integer
        Return Bd.Exec("INSERT INTO dalsase.ManualEscolarAluno (Fk_Candidatura, Fk_ManualEscolarAnoLetivo, NRegisto, Data) VALUES (@p0, @p1, @p2, '2024-09-15') RETURNING Pk_ManualEscolarAluno", candidatura, oferta, nregisto)
    End Function

    ''' <summary>
    ''' The first column of each result row is read as an Integer.
    ''' </summary>
    Private Shared Function Inteiros(ByVal sql As String, ParamArray valores() As Object) As List(Of Integer)
        Return Bd.Tabela(sql, valores).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToList
    End Function

    Private Shared Function TemEmprestimo(ByVal candidatura As Integer) As Boolean
        Return CBool(Bd.Exec("SELECT EmprestimoLivros FROM dalsase.Candidatura WHERE Pk_Candidatura = @p0", candidatura))
    End Function

    ''' <summary>
    ''' Results are sorted so the assertions do not depend on the order the queries return rows.
    ''' </summary>
    Private Shared Function Ordenados(Of T)(ByVal valores As IEnumerable(Of T)) As List(Of T)
        Return valores.OrderBy(Function(v) v).ToList
    End Function

    ' Pupils Ana (1, proc. 101) and Rui (2, proc. 102); c1: Ana 2024 grade 14, loans mx1 (nº 3) and my (nº 4);
    ' c2: Rui 2024 grade 5, loans mx2 and a textbook no longer in the catalogue (999); c3: Ana 2023, loan mx1.
    Private Sub Semeia()
        ' Later calls refer to the pupils as 1 and 2, so these two inserts are expected to receive
        ' those keys.
        Bd.Exec("INSERT INTO dalident.IdentAluno (Nome, NumeroProcesso) VALUES ('Ana', 101), ('Rui', 102)")
        Dim x = Catalogo("Matemática 10")
        mx1 = Oferta(x, 14, 1, 2024) : mx2 = Oferta(x, 14, 2, 2024) : my = Oferta(Catalogo("Português 10"), 14, 1, 2024)
        c1 = Candidatura(1, 2024, 14) : c2 = Candidatura(2, 2024, 5) : c3 = Candidatura(1, 2023, 13)
        ' Offer 999 is never inserted, so c2's second loan points to no textbook.
        Emprestimo(c1, mx1, 3) : Emprestimo(c1, my, 4) : Emprestimo(c2, mx2) : Emprestimo(c2, 999) : Emprestimo(c3, mx1)
    End Sub

    <Fact>
    Public Sub EmprestimosPorCandidaturaEPorAluno()
        Semeia()
        ' Ordering by NRegisto gives 3 then 4, which fixes the order of titles and offer keys in
        ' the next assertions.
        Dim daC1 = Servico.GetManuaisAlunoPelaCandidatura(c1).OrderBy(Function(m) m.NRegisto).ToList
        Assert.Equal({"Matemática 10", "Português 10"}, daC1.Select(Function(m) m.Manual.Titulo))
        Assert.Equal({3, 4}, daC1.Select(Function(m) m.NRegisto))
        Assert.Equal({mx1, my}, daC1.Select(Function(m) m.FK_ManualEscolarAnoLetivo))
        ' A loan whose textbook is gone is still listed, with a blank textbook.
        Assert.Equal({0, mx2}, Ordenados(Servico.GetManuaisAlunoPelaCandidatura(c2).Select(Function(m) m.FK_ManualEscolarAnoLetivo)))
        ' An application key with no loans gives an empty list.
        Assert.Empty(Servico.GetManuaisAlunoPelaCandidatura(c3 + 1))

        ' By pupil, loans from every school year count: Ana's two loans under c1 (2024) and one
        ' under c3 (2023).
        Dim daAna = Servico.GetManuaisAlunoPeloAluno(1)
        Assert.Equal({c1, c1, c3}, Ordenados(daAna.Select(Function(m) m.IdCandidatura)))
        Assert.All(daAna, Sub(m) Assert.Equal(1, m.FK_Aluno))
    End Sub

    <Fact>
    Public Sub EmprestimosDoAnoLetivo()
        Semeia()
        ' All four 2024 loans are listed, including the one whose textbook is gone, while c3's
        ' 2023 loan is not. FK_Ano comes from the application, so Rui's row shows grade 5.
        Dim doAno = Servico.GetManuaisAlunos(2024)
        Assert.Equal({c1, c1, c2, c2}, Ordenados(doAno.Select(Function(m) m.IdCandidatura)))
        Dim rui = doAno.Single(Function(m) m.FK_ManualEscolarAnoLetivo = mx2)
        Assert.Equal({2, 5}, {rui.FK_Aluno, rui.FK_Ano})

        ' The totals drop the loan whose textbook is gone; a grade filters on the application's grade.
        Assert.Equal({mx1, mx2, my}, Ordenados(Servico.GetManuaisTotaisEmAnoLectivo(2024, 0).Select(Function(m) m.FK_ManualEscolarAnoLetivo)))
        ' Grade 14 keeps only c1's offers, because c2 is grade 5. For 2023 only c3's mx1 remains.
        Assert.Equal({mx1, my}, Ordenados(Servico.GetManuaisTotaisEmAnoLectivo(2024, 14).Select(Function(m) m.FK_ManualEscolarAnoLetivo)))
        Assert.Equal({mx1}, Servico.GetManuaisTotaisEmAnoLectivo(2023, 0).Select(Function(m) m.FK_ManualEscolarAnoLetivo))
    End Sub

    <Fact>
    Public Sub CandidaturasComEmprestimos()
        Semeia()
        ' Only applications with loans in the given year are returned, so c3 (2023) is left out.
        Assert.Equal({c1, c2}, Ordenados(Servico.GetCandidaturasAseComManuais(2024)))
        Assert.Equal({c1}, Servico.GetListaIdsCandidaturasRequisitantesManual(mx1, 2024))
        Assert.Equal({c3}, Servico.GetListaIdsCandidaturasRequisitantesManual(mx1, 2023))
        Assert.True(Servico.AlunoTemManual(c1, mx1))
        Assert.False(Servico.AlunoTemManual(c2, mx1))
        ' c1 has numbers 3 and 4, so the highest is 4. An application with no loans gives 0.
        Assert.Equal(4, Servico.DevMaxNRegistoManualAluno(c1))
        Assert.Equal(0, Servico.DevMaxNRegistoManualAluno(c3 + 1))
        ' Of the 2024 applications, only c1 has grade 14.
        Assert.Equal({c1}, Servico.DaCandidaturasParaDistribuicaoManuais(2024, 14).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Pk_Candidatura"))))
    End Sub

    <Fact>
    Public Sub SaveManuaisAlunos_NumeraOsSemNumeroEMarcaOEmprestimo()
        Dim c = Candidatura(1, 2024, 14)
        Dim m = Oferta(Catalogo("Matemática 10"), 14, 1, 2024)
        ' Three items for the same application and offer, numbered 0, 5 and 0. Only the one
        ' numbered 5 gets True as its last argument, and it is the only row expected with Bolsa
        ' set.
        Dim itens = {0, 5, 0}.Select(Function(n) New ManuaisAlunos(0, n, #9/15/2024#, Nothing, "10A", 0, 12.5, False, #1/1/1900#, c, m, n = 5)).ToList
        Servico.SaveManuaisAlunos(itens, "prof")
        Dim sql = "SELECT NRegisto FROM dalsase.ManualEscolarAluno WHERE Fk_Candidatura = @p0 AND Fk_ManualEscolarAnoLetivo = @p1 ORDER BY Pk_ManualEscolarAluno"
        ' The items numbered 0 receive 1 and 2 in list order, and the given 5 is kept. The
        ' application's loan flag becomes true.
        Assert.Equal({1, 5, 2}, Inteiros(sql, c, m))
        Assert.True(TemEmprestimo(c))
        Assert.Equal({5}, Inteiros("SELECT NRegisto FROM dalsase.ManualEscolarAluno WHERE Bolsa"))
        ' The keys were written back: saving again updates the same rows.
        Servico.SaveManuaisAlunos(itens, "prof")
        Assert.Equal({1, 5, 2}, Inteiros(sql, c, m))
    End Sub

    <Fact>
    Public Sub RetiraLigacaoAlunoManual_TiraOEmprestimoSoNoUltimo()
        Dim m = Oferta(Catalogo("Matemática 10"), 14, 1, 2024)
        ' Both applications start with the loan flag set. ca has two loans of the offer, and cb
        ' has one.
        Dim ca = Candidatura(1, 2024, 14, True), cb = Candidatura(2, 2024, 14, True)
        Dim a1 = Emprestimo(ca, m), a2 = Emprestimo(ca, m), b1 = Emprestimo(cb, m)
        ' With True, removing a loan clears the flag only when it was the application's last loan:
        ' after a1 it stays, after a2 it is cleared.
        Servico.RetiraLigacaoAlunoManual(a1, True, ca)
        Assert.True(TemEmprestimo(ca))
        Servico.RetiraLigacaoAlunoManual(a2, True, ca)
        Assert.False(TemEmprestimo(ca))
        ' With False, the flag stays even though cb's only loan is removed. All three loan rows
        ' are deleted either way.
        Servico.RetiraLigacaoAlunoManual(b1, False, cb)
        Assert.True(TemEmprestimo(cb))
        Assert.Equal(0L, Bd.Exec("SELECT count(*) FROM dalsase.ManualEscolarAluno"))
    End Sub

    <Fact>
    Public Sub AlunosComOManual()
        Semeia()
        ' The keys are pupil keys: mx2 was lent only to Rui (2). An empty list of offers gives an
        ' empty result.
        Assert.Equal({2}, Servico.GetAlunosComEstesManuais(New List(Of Integer) From {mx2}).Keys)
        Assert.Empty(Servico.GetAlunosComEstesManuais(New List(Of Integer)))
        Assert.Equal({"Ana"}, Servico.GetDadosAlunosComEstesManuais(New List(Of Integer) From {my}).Values.Select(Function(d) d.Nome))
        ' Every offer of the same catalogue textbook counts: mx2 brings Ana's mx1 loans too.
        Assert.Equal({"Ana", "Rui"}, Ordenados(Servico.DevAlunosComEsteManual(mx2).Values))
        Assert.Equal({101, 102}, Ordenados(Servico.DevDadosAlunosComEsteManual(mx1).Values.Select(Function(d) d.NumeroProcessoInt)))
        ' The keys are application keys: 2 is found and mapped to Rui, pupil 2 with process 102,
        ' while 99 has no application and is dropped.
        Dim rui = Assert.Single(Servico.GetDicDadosAlunosPorCandidaturas(New List(Of Integer) From {2, 99}))
        Assert.Equal({2, 2, 102}, {rui.Key, rui.Value.Pk_Aluno, rui.Value.NumeroProcessoInt})
    End Sub

    <Fact>
    Public Sub DistribuicaoPorEscalao_InsereEAtualiza()
        Dim x = Catalogo("Matemática 10")
        ' Rules with key 0 are inserted. The second rule refers to textbook 999, which is not in
        ' the catalogue.
        Servico.GravaRegistosDistribuicaoManuaisPorEscalao(New List(Of DistribuicaoManualEscaloes) From {
            New DistribuicaoManualEscaloes(0, Nothing, x, True, False, True, False),
            New DistribuicaoManualEscaloes(0, Nothing, 999, True, True, True, True)}, 2024)
        ' The rule of a textbook not in the catalogue is left out.
        Dim regra = Assert.Single(Servico.GetDistribuicaoManuaisEscolaresPorAnoLectivo(2024))
        Assert.Equal("Matemática 10", regra.Manual.Titulo)
        Assert.Equal({True, False, True, False}, {regra.EscalaoA, regra.EscalaoB, regra.EscalaoPOPHA, regra.EscalaoPOPHB})

        ' Saving the loaded rule again updates it by its key, so the table still holds two rows,
        ' the hidden 999 rule included.
        regra.EscalaoB = True
        Servico.GravaRegistosDistribuicaoManuaisPorEscalao(New List(Of DistribuicaoManualEscaloes) From {regra}, 2024)
        Assert.Equal(2L, Bd.Exec("SELECT count(*) FROM dalsase.DistribuicaoManuaisPorEscalo"))
        Assert.True(Assert.Single(Servico.GetDistribuicaoManuaisEscolaresPorAnoLectivo(2024)).EscalaoB)
        ' Rules are kept per school year, so 2023 has none.
        Assert.Empty(Servico.GetDistribuicaoManuaisEscolaresPorAnoLectivo(2023))
    End Sub

    <Fact>
    Public Sub CatalogoPorAnoEscolaEstado()
        ' The titles are inserted as B, A, C, so the sorted results below show ordering by title,
        ' not by insertion.
        Dim x = Catalogo("B Mat"), y = Catalogo("A Port"), z = Catalogo("C Hist")
        ' ay is inactive, cz is grade 5 at school 2, and bx23 is the same textbook as bx in 2023
        ' at school 2.
        Dim bx = Oferta(x, 14, 1, 2024), ay = Oferta(y, 14, 1, 2024, False), cz = Oferta(z, 5, 2, 2024), bx23 = Oferta(x, 14, 2, 2023)
        Dim titulos = Function(l As List(Of Manual)) l.Select(Function(m) m.Titulo).ToList
        Assert.Equal({"A Port", "B Mat", "C Hist"}, titulos(Servico.GetManuaisAnoLetivo(2024)))
        ' The overload (grade, school, active) returns active or inactive offers of that grade and
        ' school.
        Assert.Equal({"B Mat"}, titulos(Servico.GetManuaisEscolares(14, 1, True)))
        Assert.Equal({"A Port"}, titulos(Servico.GetManuaisEscolares(14, 1, False)))
        ' The overload (grade, active, year) fills DescAno from the grade: key 14 gives "10º Ano".
        ' Grade 0 means any grade.
        Dim ativos = Servico.GetManuaisEscolares(14, True, 2024)
        Assert.Equal({"B Mat"}, titulos(ativos))
        Assert.Equal("10º Ano", ativos(0).DescAno)
        Assert.Equal({"B Mat", "C Hist"}, titulos(Servico.GetManuaisEscolares(0, True, 2024)))
        ' The overload (grade, year) includes inactive offers, and grade 0 again means any grade.
        Assert.Equal({"A Port", "B Mat"}, titulos(Servico.GetManuaisEscolares(14, 2024)))
        Assert.Equal({"A Port", "B Mat", "C Hist"}, titulos(Servico.GetManuaisEscolares(0, 2024)))

        Dim porId = Assert.Single(Servico.GetManuaisEscolares(New List(Of Integer) From {bx23}))
        Assert.Equal({x, bx23, 2023}, {porId.IDManual, porId.ID_ManualEscolarAnoLetivo, porId.AnoLetivo})
        ' An empty list of keys returns every offer (four) or every catalogue textbook (three),
        ' not none.
        Assert.Equal(4, Servico.GetManuaisEscolares(New List(Of Integer)).Count)
        Assert.Equal({"A Port"}, titulos(Servico.GetManuaisIdManuais(New List(Of Integer) From {y})))
        Assert.Equal(3, Servico.GetManuaisIdManuais(New List(Of Integer)).Count)
        ' Offers of the same catalogue textbook are found across schools and school years. An
        ' unknown offer gives none.
        Assert.Equal({bx, bx23}, Ordenados(Servico.ProcuraManuaisIguais(bx).Select(Function(m) m.ID_ManualEscolarAnoLetivo)))
        Assert.Empty(Servico.ProcuraManuaisIguais(999))
    End Sub

    <Fact>
    Public Sub DevIdEscolaPelaTurma_RegularEProfissional()
        ' Regular classes are read from dalensinobasico and vocational ones from profissional,
        ' chosen by the flag. An unknown class gives 0.
        Dim regular = Bd.Exec("INSERT INTO dalensinobasico.Turma (Fk_Escola) VALUES (3) RETURNING Pk_Turma")
        Dim profissional = Bd.Exec("INSERT INTO profissional.Turma (Fk_EscolaAgrupamento) VALUES (4) RETURNING Pk_Turma")
        Assert.Equal(3, Servico.DevIdEscolaPelaTurma(regular, False))
        Assert.Equal(4, Servico.DevIdEscolaPelaTurma(profissional, True))
        Assert.Equal(0, Servico.DevIdEscolaPelaTurma(99, False))
        Assert.Equal(0, Servico.DevIdEscolaPelaTurma(99, True))
    End Sub

    <Theory>
    <InlineData(99014, 14), InlineData(99914, 14), InlineData(99015, 15), InlineData(99915, 15), InlineData(99016, 16), InlineData(99916, 16), InlineData(7, 7)>
    Public Sub DevIdAnoPeloCodigo(ByVal codigo As Integer, ByVal ano As Integer)
        Assert.Equal(ano, Servico.DevIdAnoPeloCodigo(codigo))
    End Sub

    <Fact>
    Public Sub EstadoNovoAnosEEscolas()
        ' With no states, 0 is returned. Among active states, the one described "Novo" is picked
        ' even though "Usado" comes first.
        Assert.Equal(0, Servico.TentaEncontrarEstadoNovo())
        Bd.Exec("INSERT INTO dalsase.EstadoManual (Descricao, Activo) VALUES ('Usado', true)")
        Dim novo = Bd.Exec("INSERT INTO dalsase.EstadoManual (Descricao, Activo) VALUES ('Novo', true) RETURNING Pk_EstadoManual")
        Assert.Equal(novo, Servico.TentaEncontrarEstadoNovo())

        ' Grade key 14 is described "10º Ano". The reverse dictionary is keyed by the grade number
        ' as text: "4" gives 8 and "10" gives 14.
        Assert.Equal("10º Ano", New AnosEscolares().DaDicionarioAnosEscolares()(14))
        Dim ids = New AnosEscolares().DaDicionarioAnosEscolaresIds()
        Assert.Equal({8, 14}, {ids("4"), ids("10")})

        ' B is inserted before A, yet A's key comes first, so the list follows the names.
        ' Active-only leaves out the inactive A.
        Dim b = Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome) VALUES ('Escola B') RETURNING Pk_EscolaAgrupamento")
        Dim a = Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome, Ativa) VALUES ('Escola A', false) RETURNING Pk_EscolaAgrupamento")
        Assert.Equal({a, b}, New Escolas().DaDicIdNomeEscolaAgrupamento(False).Keys.Cast(Of Object))
        Assert.Equal({"Escola B"}, New Escolas().DaDicIdNomeEscolaAgrupamento(True).Values)
    End Sub
End Class
