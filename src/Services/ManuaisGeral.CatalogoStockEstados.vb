Imports ManuaisEscolares.Models
Imports InovarDal
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Collections
Imports InovarMais.Core
Imports InovarMais.Core.Shared

Namespace Services
Partial Public Class ManuaisGeral

#Region "Manuais"
    ''' <summary>
    ''' The year-textbook records of the given keys, read year by year through GetManuaisAnoLetivo. An
    ''' empty list gives every record of every school year.
    ''' </summary>
    Public Function GetManuaisEscolares(ByVal LidsManualEscolarAnoLetivo As List(Of Integer)) As List(Of Manual)
        Dim query As String = DALIDENT.DB.Select("DISTINCT " & DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo).From(DALIDENT.ManualEscolarAnoLetivo.Schema).BuildSqlStatement
        If LidsManualEscolarAnoLetivo.Count > 0 Then
            query &= "WHERE " & DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo & " = ANY(@ids) "
        End If
        Dim anos As List(Of Integer) = SQL.Q(BdItem.Ident, query, SQL.Parameter("ids", LidsManualEscolarAnoLetivo.ToArray)).Distinct(DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo)

        Dim result As New List(Of Manual)
        For Each ano In anos
            result.AddRange(GetManuaisAnoLetivo(ano).FindAll(Function(m) LidsManualEscolarAnoLetivo.Count = 0 OrElse LidsManualEscolarAnoLetivo.Contains(m.ID_ManualEscolarAnoLetivo)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The records of the same catalogue textbook as the given year-textbook record, that one
    ''' included. An unknown key gives an empty list.
    ''' </summary>
    Public Function ProcuraManuaisIguais(ByVal IdManualEscolarAnoLetivo As Integer) As List(Of Manual)
        Dim registo As New DALIDENT.ManualEscolarAnoLetivo(IdManualEscolarAnoLetivo)
        If registo.IsNew Then Return New List(Of Manual)
        Dim ids As List(Of Integer) = DALIDENT.DB.Select(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo).From(DALIDENT.ManualEscolarAnoLetivo.Schema).
            Where(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_ManualEscolar).IsEqualTo(registo.Fk_ManualEscolar).ExecuteDataSet.Tables(0).Distinct(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo)
        Return GetManuaisEscolares(ids)
    End Function

    ''' <summary>
    ''' True when some school offers a textbook with this ISBN for this grade, in any school year.
    ''' </summary>
    Public Function VerificaLivroExiste(ByVal ISBN As String, ByVal FkAnoEscolar As Integer) As Boolean
        Return DALIDENT.DB.Select(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo).From(DALIDENT.ManualEscolar.Schema).
            InnerJoin(DALIDENT.ManualEscolarAnoLetivo.Fk_ManualEscolarColumn, DALIDENT.ManualEscolar.Pk_ManualEscolarColumn).
            Where(DALIDENT.ManualEscolar.Columns.Isbn).IsEqualTo(ISBN).And(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar).IsEqualTo(FkAnoEscolar).
            ExecuteDataSet.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Saves the catalogue textbook and its year-textbook record, inserting each whose key is 0, and
    ''' writes the keys back to dto. The catalogue entry saved is the one of dto's ISBN when there is
    ''' one, else the one of dto's own key.
    ''' </summary>
    Public Sub SaveManual(ByVal dto As Manual, ByVal Utilizador As String)
        Dim idPeloIsbn As Integer = DevIdManualPeloIsbn(dto.ISBN)
        If idPeloIsbn > 0 Then dto.IDManual = idPeloIsbn
        Dim manual As New DALIDENT.ManualEscolar(dto.IDManual)
        With manual
            .Titulo = dto.Titulo
            .Editora = dto.Editora
            .Isbn = dto.ISBN
            .Autores = dto.Autores
            .Codigo = dto.Codigo
            .PrecoReferencia = dto.PrecoReferencia
            .Disciplina = dto.Disciplina
            .Fk_AnoEscolarRefer = dto.Fk_AnoEscolarRef
            .EstaDisponivel = dto.Disponivel
            .Save(Utilizador)
        End With
        dto.IDManual = manual.Pk_ManualEscolar

        Dim registo As New DALIDENT.ManualEscolarAnoLetivo(dto.ID_ManualEscolarAnoLetivo)
        With registo
            .Fk_ManualEscolar = dto.IDManual
            .Fk_EscolaAgrupamento = dto.IDEscola
            .AnoLectivo = dto.AnoLetivo
            .Fk_AnoEscolar = dto.Fk_AnoEscolar
            .Profissional = dto.Profissional
            .Recorrente = dto.Recorrente
            .UnidadesIniciais = dto.UnidadesIniciais
            .Preco = dto.Preco
            .Ativo = dto.Ativo
            .Save(Utilizador)
        End With
        dto.ID_ManualEscolarAnoLetivo = registo.Pk_ManualEscolarAnoLetivo
    End Sub

    ''' <summary>
    ''' Saves a new year-textbook record and returns "", or returns why not: the school already offers
    ''' that ISBN for that grade, teaching type and school year. dto keeps its year-record key (0 for a
    ''' new record), by which the screen logs an insertion.
    ''' </summary>
    Public Function VerificaGravaManual(ByVal dto As Manual, ByVal Utilizador As String) As String
        If DevIdManualEscolarAnoLetivo(dto) > 0 Then
            Return "Já existe um manual com o ISBN " & dto.ISBN & " nesta escola, para este ano escolar e ano letivo."
        End If
        Dim idRegisto As Integer = dto.ID_ManualEscolarAnoLetivo
        SaveManual(dto, Utilizador)
        dto.ID_ManualEscolarAnoLetivo = idRegisto
        Return ""
    End Function

    ''' <summary>
    ''' Saves one year-textbook record per imported textbook and chosen school, with the teaching type
    ''' of the import, on the catalogue entry of the same ISBN (a new one when there is none). Records
    ''' that already exist are updated only when IncluirJaGuardados is set, else reported. Returns ""
    ''' or the errors, one per line.
    ''' </summary>
    Public Function SaveManuaisImportados(ByVal Manuais As List(Of Manual), ByVal Escolas As List(Of Integer), ByVal Profissional As Boolean,
                                          ByVal IncluirJaGuardados As Boolean, ByVal Utilizador As String) As String
        Dim erros As String = ""
        Dim nomesEscolas As Dictionary(Of Integer, String) = New Escolas().DaDicIdNomeEscolaAgrupamento(False)
        For Each m In Manuais
            For Each escola In Escolas
                Dim registo As New Manual(0, m.Titulo, m.Editora, m.ISBN, m.Autores, m.Codigo, m.PrecoReferencia, m.Disciplina,
                                          m.Fk_AnoEscolarRef, escola, m.AnoLetivo, m.UnidadesIniciais, m.Disponivel, 0, Profissional, m.Recorrente,
                                          m.Fk_AnoEscolar, m.Preco, m.Ativo)
                registo.ID_ManualEscolarAnoLetivo = DevIdManualEscolarAnoLetivo(registo)
                If registo.ID_ManualEscolarAnoLetivo > 0 And Not IncluirJaGuardados Then
                    erros &= "O Manual '" & m.Titulo & "' já existe na escola " & nomesEscolas.Try(escola, escola.ToString) & " para o ano " & m.DescAno & vbCrLf
                    Continue For
                End If
                Try
                    SaveManual(registo, Utilizador)
                Catch ex As Exception
                    erros &= "O Manual '" & m.Titulo & "' não foi guardado: " & ex.Message & vbCrLf
                End Try
            Next
        Next
        Return erros
    End Function

    ''' <summary>
    ''' The catalogue key of the ISBN (the lowest, if several), or 0.
    ''' </summary>
    Private Function DevIdManualPeloIsbn(ByVal ISBN As String) As Integer
        Dim t As DataTable = DALIDENT.DB.Select("MIN(" & DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar & ") AS " & DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar).
            From(DALIDENT.ManualEscolar.Schema).Where(DALIDENT.ManualEscolar.Columns.Isbn).IsEqualTo(ISBN).ExecuteDataSet.Tables(0)
        Return t.Rows(0).Try(DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar, 0)
    End Function

    ''' <summary>
    ''' The key of the record of dto's ISBN for its school, grade, teaching type and school year, or 0.
    ''' </summary>
    Private Function DevIdManualEscolarAnoLetivo(ByVal dto As Manual) As Integer
        Dim t As DataTable = DALIDENT.DB.Select("MIN(" & DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo & ") AS " & DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo).
            From(DALIDENT.ManualEscolar.Schema).InnerJoin(DALIDENT.ManualEscolarAnoLetivo.Fk_ManualEscolarColumn, DALIDENT.ManualEscolar.Pk_ManualEscolarColumn).
            Where(DALIDENT.ManualEscolar.Columns.Isbn).IsEqualTo(dto.ISBN).
            And(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento).IsEqualTo(dto.IDEscola).
            And(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar).IsEqualTo(dto.Fk_AnoEscolar).
            And(DALIDENT.ManualEscolarAnoLetivo.Columns.Profissional).IsEqualTo(dto.Profissional).
            And(DALIDENT.ManualEscolarAnoLetivo.Columns.Recorrente).IsEqualTo(dto.Recorrente).
            And(DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo).IsEqualTo(dto.AnoLetivo).ExecuteDataSet.Tables(0)
        Return t.Rows(0).Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo, 0)
    End Function
#End Region

#Region "Alunos"
    ''' <summary>
    ''' Every pupil's textbook record, read year by year through GetManuaisAlunos(AnoLetivo).
    ''' </summary>
    Public Function GetManuaisAlunos() As List(Of ManuaisAlunos)
        Dim anos As List(Of Integer) = DALSASE.DB.Select("DISTINCT " & DALSASE.Candidatura.Columns.AnoLectivo).From(DALSASE.Candidatura.Schema).
            ExecuteDataSet.Tables(0).Distinct(DALSASE.Candidatura.Columns.AnoLectivo)
        Return anos.SelectMany(Function(ano) GetManuaisAlunos(ano)).ToList
    End Function

    ''' <summary>
    ''' Pupils' names by pupil key, from GetDicDadosAlunosPorCandidaturas.
    ''' </summary>
    Public Function GetDicNomeAlunosPorCandidaturas(ByVal lids As List(Of Integer)) As Dictionary(Of Integer, String)
        Return GetDicDadosAlunosPorCandidaturas(lids).ToDictionary(Function(x) x.Key, Function(x) x.Value.Nome)
    End Function
#End Region

#Region "Movimentos e stock"
    ''' <summary>
    ''' The stock registers of the given year-textbook records (Nothing: of all), by date.
    ''' </summary>
    Public Function ListarRegEntradasSaidasMan(Optional ByVal LidsManualEscolarAnoLetivo As List(Of Integer) = Nothing) As List(Of RegEntradaSaidaMan)
        Dim query As String = DALSASE.DB.Select(DALSASE.RegistoManualEntradaSaida.Columns.Pk_RegistoManualEntradaSaida,
                                                DALSASE.RegistoManualEntradaSaida.Columns.Fk_ManualEscolarAnoLetivo,
                                                DALSASE.RegistoManualEntradaSaida.Columns.DataMovimento,
                                                DALSASE.RegistoManualEntradaSaida.Columns.TipoMovimento,
                                                DALSASE.RegistoManualEntradaSaida.Columns.Quantidade).From(DALSASE.RegistoManualEntradaSaida.Schema).BuildSqlStatement
        If LidsManualEscolarAnoLetivo IsNot Nothing Then
            query &= "WHERE " & DALSASE.RegistoManualEntradaSaida.Columns.Fk_ManualEscolarAnoLetivo & " = ANY(@ids) "
        End If
        query &= "ORDER BY " & DALSASE.RegistoManualEntradaSaida.Columns.DataMovimento & ", " & DALSASE.RegistoManualEntradaSaida.Columns.Pk_RegistoManualEntradaSaida
        Dim t As DataTable = SQL.Q(BdItem.Sase, query, SQL.Parameter("ids", If(LidsManualEscolarAnoLetivo, New List(Of Integer)).ToArray))

        Dim result As New List(Of RegEntradaSaidaMan)
        For Each r As DataRow In t.Rows
            result.Add(New RegEntradaSaidaMan(r.Try(DALSASE.RegistoManualEntradaSaida.Columns.DataMovimento, #1900-01-01#),
                                              r.Try(DALSASE.RegistoManualEntradaSaida.Columns.Quantidade, 0),
                                              r.Try(DALSASE.RegistoManualEntradaSaida.Columns.TipoMovimento, ""),
                                              r.Try(DALSASE.RegistoManualEntradaSaida.Columns.Fk_ManualEscolarAnoLetivo, 0)) With {
                                              .PK_RegistoManual = r.Try(DALSASE.RegistoManualEntradaSaida.Columns.Pk_RegistoManualEntradaSaida, 0)})
        Next
        Return result
    End Function

    ''' <summary>
    ''' The dated movements of one year-textbook record, as MovimentosManuais computes them.
    ''' </summary>
    Public Function DevMovimentos(ByVal Man As Manual) As Dictionary(Of Date, List(Of InfoManuaisStock))
        Return New MovimentosManuais().DevMovimentos(Man)
    End Function

    ''' <summary>
    ''' The movements of every record of a group, merged by date, in date order.
    ''' </summary>
    Public Function DevMovimentosGlobal(ByVal Manuais As List(Of Manual)) As Dictionary(Of Date, List(Of InfoManuaisStock))
        Dim movimentos As New MovimentosManuais
        Dim result As New SortedDictionary(Of Date, List(Of InfoManuaisStock))
        For Each m In Manuais
            For Each dia In movimentos.DevMovimentos(m)
                If Not result.ContainsKey(dia.Key) Then result.Add(dia.Key, New List(Of InfoManuaisStock))
                result(dia.Key).AddRange(dia.Value)
            Next
        Next
        Return result.ToDictionary(Function(x) x.Key, Function(x) x.Value)
    End Function

    ''' <summary>
    ''' Stock by year-textbook key: the entries less the exits of its movements (DevMovimentos).
    ''' </summary>
    Public Function GetQtStockManuais() As Dictionary(Of Integer, Integer)
        Dim movimentos As New MovimentosManuais
        Dim ids As List(Of Integer) = DALIDENT.DB.Select(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo).From(DALIDENT.ManualEscolarAnoLetivo.Schema).
            ExecuteDataSet.Tables(0).Distinct(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo)
        Return ids.ToDictionary(Function(id) id, Function(id) movimentos.DevMovimentos(New Manual With {.ID_ManualEscolarAnoLetivo = id}).
                                    Values.Sum(Function(dia) dia.Sum(Function(x) x.QtEntrada - x.QtSaida)))
    End Function
#End Region

#Region "Estados"
    Public Function GetEstados() As List(Of EstadoManuais)
        Dim query As String = DALSASE.DB.Select(DALSASE.EstadoManual.Columns.Pk_EstadoManual, DALSASE.EstadoManual.Columns.Descricao, DALSASE.EstadoManual.Columns.Activo).
            From(DALSASE.EstadoManual.Schema).BuildSqlStatement & "ORDER BY " & DALSASE.EstadoManual.Columns.Pk_EstadoManual
        Return (From r As DataRow In SQL.Q(BdItem.Sase, query).Rows
                Select New EstadoManuais(r.Try(DALSASE.EstadoManual.Columns.Pk_EstadoManual, 0), r.Try(DALSASE.EstadoManual.Columns.Descricao, ""),
                                         r.Try(DALSASE.EstadoManual.Columns.Activo, False))).ToList
    End Function

    ''' <summary>
    ''' Saves every state (inserting those with key 0) and writes the keys back.
    ''' </summary>
    Public Sub SaveEstados(ByVal Estados As List(Of EstadoManuais))
        For Each e In Estados
            Dim estado As New DALSASE.EstadoManual(e.IdEstado)
            estado.Descricao = e.Descricao
            estado.Activo = e.Activo
            estado.Save()
            e.IdEstado = estado.Pk_EstadoManual
        Next
    End Sub

    Public Sub ApagaEstado(ByVal IdEstado As Integer)
        DALSASE.EstadoManual.Delete(IdEstado)
    End Sub

    ''' <summary>
    ''' False while some pupil's textbook record has the state.
    ''' </summary>
    Public Function CheckPodeApagarEstadoManual(ByVal IdEstado As Integer) As Boolean
        Return DALSASE.DB.Select(DALSASE.ManualEscolarAluno.Columns.Pk_ManualEscolarAluno).From(DALSASE.ManualEscolarAluno.Schema).
            Where(DALSASE.ManualEscolarAluno.Columns.Fk_Estado).IsEqualTo(IdEstado).ExecuteDataSet.Tables(0).Rows.Count = 0
    End Function
#End Region

End Class
End Namespace
