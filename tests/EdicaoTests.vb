Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares
Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services

''' <summary>
''' Seeding and reading helpers of the editing and screen tests.
''' </summary>
Public MustInherit Class BaseEdicao
    Inherits Base

    ''' <summary>A catalogue textbook with one year record; returns the record's key.</summary>
    Protected Shared Function NovoManual(titulo As String, isbn As String, disciplina As String, ano As Integer, escola As Integer,
                                         Optional anoLetivo As Integer = 2025, Optional preco As Double = 20) As Integer
        ' One statement inserts the catalogue row and its year record. @p3 fills both the
        ' reference grade and the year's grade, and @p5 both prices, so the two prices start
        ' equal. The scalar returned is the year record's key.
        Return Bd.Exec("WITH m AS (INSERT INTO dalident.ManualEscolar (Titulo, Editora, Isbn, Autores, Codigo, PrecoReferencia, Disciplina, Fk_AnoEscolarRefer, EstaDisponivel) " &
                       "VALUES (@p0, 'Areal', @p1, 'Autor', 'C1', @p5, @p2, @p3, true) RETURNING Pk_ManualEscolar) " &
                       "INSERT INTO dalident.ManualEscolarAnoLetivo (Fk_ManualEscolar, Fk_EscolaAgrupamento, AnoLectivo, Fk_AnoEscolar, Profissional, Recorrente, UnidadesIniciais, Preco, Ativo) " &
                       "SELECT Pk_ManualEscolar, @p4, @p6, @p3, false, false, 0, @p5, true FROM m RETURNING Pk_ManualEscolarAnoLetivo",
                       titulo, isbn, disciplina, ano, escola, preco, anoLetivo)
    End Function

    Protected Shared Function NovaEscola(nome As String) As Integer
        Return Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome) VALUES (@p0) RETURNING Pk_EscolaAgrupamento", nome)
    End Function

    ''' <summary>Each row of the query as its values joined by "|".</summary>
    Protected Shared Function LinhasBd(sql As String, ParamArray valores() As Object) As String()
        ' Values turn into text under the pt-PT culture set by Base, so numeric columns read as
        ' "12,30" and booleans as "True" or "False".
        Return Bd.Tabela(sql, valores).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    Protected Shared Function Mensagem() As String
        ' Returns the text of the most recently opened message box still open, or Nothing when
        ' none is.
        Return Aberto(Of MyOwnMessageBox)()?.LblMessageText.Text
    End Function
End Class

''' <summary>
''' Listing and editing textbooks; the year-code pair of Manual.
''' </summary>
Public Class EdicaoTests
    Inherits BaseEdicao

    ''' <summary>
    ''' VB runs these initializers after Base's constructor has rebuilt the database, so both
    ''' schools exist for each test instance.
    ''' </summary>
    Private ReadOnly escolaA As Integer = NovaEscola("Escola A")
    Private ReadOnly escolaB As Integer = NovaEscola("Escola B")
    Private gravou As Integer

    Private Function AbreEdicao(dto As Manual) As JEditarManualGeral
        Dim ecra As New JEditarManualGeral
        AddHandler ecra.GravouDados, Sub() gravou += 1
        ' Year codes follow Manual: 14 is the plain grade, 99014 the same grade with Profissional
        ' and 99914 with Recorrente (99914 \ 100 = 999, 99914 Mod 100 = 14). The 0 entries hold
        ' the "Escolher" texts.
        ecra.PopulateForm(TipoPrograma.SASE, dto, IdValor(0, "Escolher ano", 14, "10º Ano", 99014, "PROF-10", 99914, "REC-10"),
                          IdValor(0, "Escolher escola", escolaA, "Escola A", escolaB, "Escola B"), 2025, 2025, "2025/2026", "10.0.0.1", "ana", True)
        ecra.ShowDialog()
        Return ecra
    End Function

    Private Shared Function IdValor(ParamArray pares() As Object) As DataTable
        Dim t As New DataTable
        t.Columns.Add("ID", GetType(Integer))
        t.Columns.Add("Valor", GetType(String))
        ' Reads pares two at a time, as ID then Valor; an odd count would index past the end.
        For i = 0 To pares.Length - 1 Step 2
            t.Rows.Add(pares(i), pares(i + 1))
        Next
        Return t
    End Function

    Private Shared Function Registado(id As Integer) As Manual
        ' Single fails unless the service returns exactly one record for the key.
        Return New ManuaisGeral().GetManuaisEscolares(New List(Of Integer) From {id}).Single()
    End Function

    Private Function Clica(ecra As JEditarManualGeral) As String
        ecra.btGravar.PerformClick()
        Return Mensagem()
    End Function

    <Fact>
    Public Sub ListarManuais_ProcuraEditaGravaEFechaAmbos()
        Dim mat = NovoManual("Matemática A", "111", "Matemática", 14, escolaA)
        NovoManual("Português 10", "222", "Português", 14, escolaA)
        NovoManual("História 3", "333", "História", 7, escolaA)
        ' Only the two 2025 grade-14 records are listed; the 2024 copy of Matemática A and
        ' História of grade 7 stay out.
        NovoManual("Matemática A", "111", "Matemática", 14, escolaA, anoLetivo:=2024)
        Dim lista As New JListarManuais
        AddHandler lista.GravouDados, Sub() gravou += 1
        lista.PopulateForm(New DadosInformativosJanela With {.AnoLetivo = 2025, .AnoEconomico = 2025, .IP = "10.0.0.1", .Username = "ana",
                           .TipoUtilizadorProgramaInovar = True}, New List(Of Integer) From {14})
        lista.ShowDialog()
        Dim grelha = lista.Controls.OfType(Of DataGridView)().Single()
        ' Re-reads the grid on each call, taking title, subject, ISBN and grade name from the
        ' first four cells.
        Dim celulas = Function() grelha.Rows.Select(Function(r) String.Join("|", r.Cells.Take(4).Select(Function(c) c.Value))).ToArray()
        Assert.Equal({"Matemática A|Matemática|111|10º Ano", "Português 10|Português|222|10º Ano"}, celulas())

        lista.txtProcurar.Text = "matem"
        lista.txtProcurar.PerformEnterKeyDown()
        Assert.Equal({"Matemática A|Matemática|111|10º Ano"}, celulas())

        grelha.PerformCellContentDoubleClick(0)
        Dim editor = Aberto(Of JEditarManual)()
        editor.txtPreco.Text = "vinte"
        editor.btGravar.PerformClick()
        ' A non-numeric price is refused and the editor stays open; "15,5" below parses with the
        ' pt-PT decimal comma.
        Assert.Equal("Não introduziu um valor válido", Mensagem())
        editor.txtPreco.Text = "15,5"
        editor.txtEditora.Text = "Areal Editores"
        editor.btGravar.PerformClick()

        Assert.Null(Aberto(Of JEditarManual)())
        Assert.Null(Aberto(Of JListarManuais)())
        ' Saving closes both the editor and the list, and the list raises GravouDados once. The
        ' price lands on the year record and the publisher on the catalogue row.
        Assert.Equal(1, gravou)
        Assert.Equal(15.5D, CDec(Bd.Exec("SELECT Preco FROM dalident.ManualEscolarAnoLetivo WHERE Pk_ManualEscolarAnoLetivo = @p0", mat)))
        Assert.Equal({"Areal Editores"}, LinhasBd("SELECT DISTINCT m.Editora FROM dalident.ManualEscolar m JOIN dalident.ManualEscolarAnoLetivo a ON a.Fk_ManualEscolar = m.Pk_ManualEscolar " &
                                                  "WHERE a.Pk_ManualEscolarAnoLetivo = @p0", mat))
        Assert.Equal({"EDITAR MANUAL ESCOLAR POR UTILIZADOR INOVAR|Manual escolar modificado|" & mat},
                     LinhasBd("SELECT Titulo, Cabecalho, TargetId FROM dalsase.LogManuaisEscolares"))
    End Sub

    <Fact>
    Public Sub NovoManual_GravaERecusaOJaExistente()
        ' The second pass repeats ISBN, school, grade and year, so it is refused and its dialog
        ' stays open, leaving one save and one log line.
        For vez = 1 To 2
            Dim ecra = AbreEdicao(New Manual With {.AnoLetivo = 2025})
            ecra.txtTitulo.Text = "Física 10"
            ecra.txtISBN.Text = "444"
            ecra.txtPreco.Text = "12,30"
            ecra.cmbAno.SelectedValue = 99014
            ecra.cmbEscola.SelectedValue = escolaA
            ecra.btGravar.PerformClick()
        Next

        Assert.Equal("Já existe um manual com o ISBN 444 nesta escola, para este ano escolar e ano letivo.", Mensagem())
        Assert.NotNull(Aberto(Of JEditarManualGeral)())
        Assert.Equal(1, gravou)
        ' Code 99014 stores grade 14 with Profissional set, and the one price typed fills both the
        ' reference price and the year price.
        Assert.Equal({"Física 10|444|12,30|14|True|False|12,30|" & escolaA & "|2025"},
                     LinhasBd("SELECT m.Titulo, m.Isbn, m.PrecoReferencia, a.Fk_AnoEscolar, a.Profissional, a.Recorrente, a.Preco, a.Fk_EscolaAgrupamento, a.AnoLectivo " &
                              "FROM dalident.ManualEscolar m JOIN dalident.ManualEscolarAnoLetivo a ON a.Fk_ManualEscolar = m.Pk_ManualEscolar"))
        Assert.Equal({"Inserido um Novo Manual"}, LinhasBd("SELECT Cabecalho FROM dalsase.LogManuaisEscolares"))
    End Sub

    <Fact>
    Public Sub NovoManual_AvisaDoQueFalta()
        ' Checks run in the order title, price, ISBN, grade, school, and each Clica fills one more
        ' field. The price is checked before the empty ISBN, and nothing is written.
        Dim ecra = AbreEdicao(New Manual With {.AnoLetivo = 2025})
        Assert.Equal("Não pode gravar manuais sem título.", Clica(ecra))
        ecra.txtTitulo.Text = "Física 10"
        ecra.txtPreco.Text = "doze"
        Assert.Equal("Não introduziu um valor válido", Clica(ecra))
        ecra.txtPreco.Text = "12"
        Assert.Equal("Indique o ISBN", Clica(ecra))
        ecra.txtISBN.Text = "444"
        Assert.Equal("Indique o Ano Escolar", Clica(ecra))
        ecra.cmbAno.SelectedValue = 14
        Assert.Equal("Indique A Escola", Clica(ecra))
        ' count(*) is bigint in PostgreSQL, so the scalar is a Long, hence 0L.
        Assert.Equal(0L, Bd.Exec("SELECT count(*) FROM dalident.ManualEscolarAnoLetivo"))
    End Sub

    <Fact>
    Public Sub EditarManual_GravaTituloEAnoRecorrente()
        Dim id = NovoManual("Matemática A", "111", "Matemática", 14, escolaA, preco:=24.9)
        ' Makes the reference price differ from the year price, so the result shows the edit
        ' leaves 26,50 and 24,90 where they were.
        Bd.Exec("UPDATE dalident.ManualEscolar SET PrecoReferencia = 26.5")
        Dim ecra = AbreEdicao(Registado(id))
        ' Plain editing hides the upper panel, and a record with neither flag shows its grade as
        ' code 14.
        Assert.False(ecra.PnlSuperior.Visible)
        Assert.Equal(14, ecra.cmbAno.SelectedValue)
        ecra.txtTitulo.Text = "Matemática A - 2ª ed."
        ecra.cmbAno.SelectedValue = 99914
        ecra.btGravar.PerformClick()

        Assert.Null(Aberto(Of JEditarManualGeral)())
        Assert.Equal(1, gravou)
        Assert.Equal({"Matemática A - 2ª ed.|111|26,50|24,90|14|False|True|" & escolaA},
                     LinhasBd("SELECT m.Titulo, m.Isbn, m.PrecoReferencia, a.Preco, a.Fk_AnoEscolar, a.Profissional, a.Recorrente, a.Fk_EscolaAgrupamento " &
                              "FROM dalident.ManualEscolar m JOIN dalident.ManualEscolarAnoLetivo a ON a.Fk_ManualEscolar = m.Pk_ManualEscolar"))
    End Sub

    <Fact>
    Public Sub EditarManual_IsbnDeOutroManualDoAnoSoComSim()
        Dim id = NovoManual("Matemática A", "111", "Matemática", 14, escolaA)
        NovoManual("Matemática B", "222", "Matemática", 14, escolaB)
        Dim ecra = AbreEdicao(Registado(id))
        ecra.txtISBN.Text = "222"
        Dim isbnDoRegisto = Function() Bd.Exec("SELECT m.Isbn FROM dalident.ManualEscolar m JOIN dalident.ManualEscolarAnoLetivo a ON a.Fk_ManualEscolar = m.Pk_ManualEscolar " &
                                               "WHERE a.Pk_ManualEscolarAnoLetivo = @p0", id)
        ecra.btGravar.PerformClick()
        ' Another textbook of grade 14 and year 2025 already has ISBN 222 at the other school, so
        ' saving asks first, and Não leaves the record on 111.
        Assert.StartsWith("Já existe um manual com o mesmo ISBN e ano.", Aberto(Of MyYesOrNoMessageBox)().LblMessageText.Text)
        Aberto(Of MyYesOrNoMessageBox)().BtNao.PerformClick()
        Assert.Equal("111", isbnDoRegisto())

        ecra.btGravar.PerformClick()
        Aberto(Of MyYesOrNoMessageBox)().BtSim.PerformClick()
        Assert.Equal("222", isbnDoRegisto())
        ' After Sim the only catalogue row with ISBN 222 carries the title Matemática A, and the
        ' log names both ISBNs.
        Assert.Equal({"Matemática A"}, LinhasBd("SELECT Titulo FROM dalident.ManualEscolar WHERE Isbn = '222'"))
        Assert.Null(Aberto(Of JEditarManualGeral)())
        Assert.Equal(1, gravou)
        Assert.Equal({"Manual escolar modificado - ISBN 222 com os dados do manual com ISBN 111"}, LinhasBd("SELECT Cabecalho FROM dalsase.LogManuaisEscolares"))
    End Sub

    ''' <summary>
    ''' A new ISBN that no other textbook has is saved with the chosen year, on a record with or without a year.
    ''' </summary>
    <Fact>
    Public Sub EditarManual_IsbnNovoGravaComOAnoEscolhido()
        ' Grade 0 gives a record without a grade. Both records end with grade 14 and Recorrente
        ' from code 99914, under ISBNs 90 and 914.
        For Each ano In {0, 14}
            Dim id = NovoManual("Matemática A", "1" & ano, "Matemática", ano, escolaA)
            Dim ecra = AbreEdicao(Registado(id))
            ecra.txtISBN.Text = "9" & ano
            ecra.cmbAno.SelectedValue = 99914
            ecra.btGravar.PerformClick()
            Assert.Equal({"9" & ano & "|14|False|True"}, LinhasBd("SELECT m.Isbn, a.Fk_AnoEscolar, a.Profissional, a.Recorrente FROM dalident.ManualEscolar m " &
                                                            "JOIN dalident.ManualEscolarAnoLetivo a ON a.Fk_ManualEscolar = m.Pk_ManualEscolar WHERE a.Pk_ManualEscolarAnoLetivo = @p0", id))
        Next
    End Sub

    <Fact>
    Public Sub AssociarEscola_CopiaOManualParaOutraEscola()
        Dim id = NovoManual("Matemática A", "111", "Matemática", 14, escolaA)
        Dim ecra = AbreEdicao(Registado(id))
        ecra.btAssociarEscola.PerformClick()
        ' Associating shows the upper panel, locks the title and resets the school to the 0 entry.
        ' Saving then adds a second year record, with the same grade and price, for the one
        ' catalogue row.
        Assert.True(ecra.PnlSuperior.Visible)
        Assert.True(ecra.txtTitulo.ReadOnly)
        Assert.Equal(0, ecra.cmbEscola.SelectedValue)
        ecra.cmbEscola.SelectedValue = escolaB
        ecra.btGravar.PerformClick()

        Assert.Null(Aberto(Of JEditarManualGeral)())
        Assert.Equal(1L, Bd.Exec("SELECT count(*) FROM dalident.ManualEscolar"))
        Assert.Equal({escolaA & "|14|20,00", escolaB & "|14|20,00"},
                     LinhasBd("SELECT Fk_EscolaAgrupamento, Fk_AnoEscolar, Preco FROM dalident.ManualEscolarAnoLetivo ORDER BY Pk_ManualEscolarAnoLetivo"))
    End Sub

    <Fact>
    Public Sub Manual_CodigoDoAnoIdaEVoltaEmCadaCodigoDoCombo()
        ' Range(5, 12) gives codes 5 to 16, then the professional and recurrent codes of grades 14
        ' to 16.
        For Each codigo In Enumerable.Range(5, 12).Concat({99014, 99015, 99016, 99914, 99915, 99916})
            ' Both flags start set, so the plain codes show that they get cleared.
            Dim m As New Manual With {.Profissional = True, .Recorrente = True}
            m.AtualizaAnoTipoEnsinoPeloCodigoAno(codigo)
            Assert.Equal(If(codigo > 99000, codigo Mod 100, codigo), m.Fk_AnoEscolar)
            Assert.Equal(codigo \ 100 = 990, m.Profissional)
            Assert.Equal(codigo \ 100 = 999, m.Recorrente)
            ' For example, 99015 gives grade 15, Profissional True and Recorrente False, and maps
            ' back to 99015; 10 gives grade 10 with both flags False.
            Assert.Equal(codigo, m.DevCodigoIdAno())
        Next
    End Sub
End Class
