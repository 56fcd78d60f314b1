Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services

''' <summary>
''' The rules under jobs 1-3: ManuaisAgrupados (grouping and filters) and the movements and stock
''' of MovimentosManuais, through ManuaisGeral.
''' </summary>
Public Class AgrupadosTests
    Inherits Base

    ''' <summary>
    ''' Only key, ISBN, both grades, school, school year, title, subject, price and active flag
    ''' vary, and the key fills two of the constructor's arguments.
    ''' </summary>
    Private Shared Function Man(id As Integer, isbn As String, anoRef As Integer, ano As Integer, escola As Integer, anoLetivo As Integer,
                                Optional titulo As String = "Matemática A", Optional disciplina As String = "Matemática",
                                Optional preco As Double = 10, Optional ativo As Boolean = True) As Manual
        Return New Manual(id, titulo, "", isbn, "", "", 0, disciplina, anoRef, escola, anoLetivo, 0, True, id, False, False, ano, preco, ativo)
    End Function

    ''' <summary>Each group as "main id:ids of its current list".</summary>
    Private Shared Function Grupos(l As List(Of ManuaisAgrupados.InfoGrupo)) As String
        ' "2:3,2,1" reads as a group led by record 2 whose current list holds 3, 2 and 1, with the
        ' groups in ListaAgrupada order.
        Return String.Join(" ", l.Select(Function(g) g.LinhaPrincipal.ID_ManualEscolarAnoLetivo & ":" & String.Join(",", g.ListaManuais.Select(Function(m) m.ID_ManualEscolarAnoLetivo))))
    End Function

    <Fact>
    Public Sub Agrupa_PorIsbnEAnoDeReferencia_AnoPedidoPrimeiro()
        Dim lista As New List(Of Manual) From {
            Man(1, "111", 14, 14, 1, 2023), Man(2, "111", 14, 14, 2, 2024), Man(3, "111", 14, 14, 1, 2025),
            Man(4, "111", 15, 15, 1, 2023), Man(5, "222", 14, 14, 1, 2025), Man(6, "222", 14, 14, 1, 2025), Man(7, "222", 14, 14, 1, 2025, preco:=30)}
        Dim g As New ManuaisAgrupados(lista)
        g.AgrupaManuaisISBN_Ano(2024)
        ' ISBN 111 splits by reference grade into records 1 to 3 and record 4. Record 2, of 2024,
        ' leads its group, while the list stays newest school year first: 3, then 2, then 1.
        Assert.Equal("2:3,2,1 5:5,6,7 4:4", Grupos(g.ListaAgrupada))
        ' Records equal but for the school year collapse, the requested year's first, then the newest.
        Assert.Equal({2, 3}, g.ListaAgrupada(0).ListaManuaisAgrupada.Select(Function(m) m.ID_ManualEscolarAnoLetivo))
        ' Records 5 and 6 are identical, so only 5 is kept, and 7 stays apart because its price is
        ' 30. In the first group, record 2 stays because its school differs, while 1 and 3 merge
        ' into 3.
        Assert.Equal({5, 7}, g.ListaAgrupada(1).ListaManuaisAgrupada.Select(Function(m) m.ID_ManualEscolarAnoLetivo))

        ' Without the requested year the newest record leads.
        g = New ManuaisAgrupados(lista)
        ' 2022 matches no record, so record 3, of 2025, leads. Record 5 stays in front of its 2025
        ' ties in both calls.
        g.AgrupaManuaisISBN_Ano(2022)
        Assert.Equal("3:3,2,1 5:5,6,7 4:4", Grupos(g.ListaAgrupada))
    End Sub

    ''' <summary>Groups 1 (1 active at school 1, 2 inactive at 2), 3 (inactive, no reference grade) and 4.</summary>
    Private Shared Function Agrupados() As ManuaisAgrupados
        Dim g As New ManuaisAgrupados(New List(Of Manual) From {
            Man(1, "111", 14, 14, 1, 2024), Man(2, "111", 14, 14, 2, 2024, ativo:=False),
            Man(3, "222", 0, 15, 1, 2024, "Português 11", "Português", ativo:=False),
            Man(4, "333", 16, 16, 2, 2024, "Matemática B", "Matemática Aplicada")})
        g.AgrupaManuaisISBN_Ano(2024)
        Return g
    End Function

    ''' <summary>
    ''' The subject match is whole and ignores case, so "matemática" leaves out Matemática Aplicada,
    ''' while "mática b" finds a title by part. School 2 trims group 1 to record 2, and grade 15
    ''' reaches record 3 even though its reference grade is 0.
    ''' </summary>
    <Theory>
    <InlineData("<Disciplina>", 0, -1, "", "1:1,2 3:3 4:4")>
    <InlineData("matemática", 0, -1, "", "1:1,2")>
    <InlineData("", 15, -1, "", "3:3")>
    <InlineData("", 0, 2, "", "1:2 4:4")>
    <InlineData("", 14, 1, "", "1:1")>
    <InlineData("", 0, -1, "mática b", "4:4")>
    Public Sub Filtrar_DisciplinaAnoEscolaTitulo(disc As String, ano As Integer, escola As Integer, titulo As String, esperado As String)
        Assert.Equal(esperado, Grupos(Agrupados().Filtrar(disc, ano, escola, titulo)))
    End Sub

    ''' <summary>
    ''' In this overload "aplicada" matches the subject by part. Group 1 counts as active while
    ''' keeping inactive record 2, and group 3 appears only with ativos False.
    ''' </summary>
    <Theory>
    <InlineData("", "", True, "1:1,2 4:4")>
    <InlineData("", "", False, "3:3")>
    <InlineData("", "aplicada", True, "4:4")>
    <InlineData("português", "", False, "3:3")>
    Public Sub Filtrar_TituloDisciplinaAtivos(titulo As String, disc As String, ativos As Boolean, esperado As String)
        Assert.Equal(esperado, Grupos(Agrupados().Filtrar(titulo, disc, ativos)))
    End Sub

    <Fact>
    Public Sub ExcluirAnoEscolarEStock_NaoSeAcumulam()
        Dim g = Agrupados()
        ' Each filter starts again from the full grouping, so the exclusion of 2 and 3 does not
        ' carry over to the next two calls.
        Assert.Equal("1:1 4:4", Grupos(g.ExcluirIds(New List(Of Integer) From {2, 3})))
        Assert.Equal("3:3", Grupos(g.FiltarAnoEscolar(15)))
        Assert.Equal("1:1,2 3:3 4:4", Grupos(g.Filtrar("", 0, -1, "")))

        g.ListaAgrupada(2).ListaManuais(0).Stock = 9
        g.CalculaStock(New Dictionary(Of Integer, Integer) From {{1, 5}, {2, 3}})
        g.CalculaStock(Nothing)
        Dim grupo = g.Filtrar("", 0, 2, "")(0)
        ' The 9 set by hand on record 3 ends at 0, while 5 and 3 survive the call with Nothing.
        ' Filtered to school 2, group 1 totals 3, but 5 + 3 = 8 unfiltered.
        Assert.Equal({3, 8, 0}, {grupo.GetTotalStock, grupo.GetTotalStockSemFiltragem, g.ListaAgrupada(2).GetTotalStock})
    End Sub

    <Fact>
    Public Sub Movimentos_EmprestimosSaidasDevolucoesEntradasPorData_EStockIgual()
        Dim esc = Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome) VALUES ('Escola A') RETURNING Pk_EscolaAgrupamento")
        Dim cat = StockTests.Catalogo("Matemática A", "111", "Matemática", 14)
        Dim r1 = StockTests.Registo(cat, esc, 14, 2024), r2 = StockTests.Registo(cat, esc, 15, 2024)
        StockTests.Regista(r1, #9/1/2024#, "Entrada", 10)
        StockTests.Regista(r1, #9/10/2024#, "Saida", 2)
        ' This entry is dated before the ones inserted earlier, so the keys below show movements
        ' come back ordered by date, not by insert order.
        StockTests.Regista(r1, #8/15/2024#, "Entrada", 4)
        StockTests.Regista(r2, #9/1/2024#, "Entrada", 7)
        StockTests.Empresta("Ana", 2024, r1, #9/3/2024#)
        StockTests.Empresta("Rui", 2023, r1, #9/3/2024#, #9/10/2024#)

        Dim s As New ManuaisGeral
        Dim d = s.DevMovimentos(New Manual With {.ID_ManualEscolarAnoLetivo = r1})
        ' A loan counts as one unit out on its date and a return as one unit in on its own date.
        ' Texts are sorted within a day so the order inside a day does not matter.
        Assert.Equal({#8/15/2024#, #9/1/2024#, #9/3/2024#, #9/10/2024#}, d.Keys)
        Assert.Equal({"Entrada Manual 4/0", "Entrada Manual 10/0", "Ana 0/1 Rui 0/1", "Rui 1/0 Saida Manual 0/2"},
                     d.Values.Select(Function(l) String.Join(" ", l.Select(Function(x) x.NomeAlunoOuDescricao & " " & x.QtEntrada & "/" & x.QtSaida).OrderBy(Function(t) t))))

        Dim stock = s.GetQtStockManuais
        ' For r1, 10 + 4 − 2 − 1 = 11: Ana's open loan takes one unit, and Rui's loan and return
        ' cancel out. r2 keeps its 7.
        Assert.Equal(11, stock(r1))
        Assert.Equal(7, stock(r2))
    End Sub
End Class
