' Reads school textbook data from the Ident database and per-year SASE data, and writes and
' deletes textbook entry/exit movement records. The student lookups run as a chain.
' DevAlunosComEsteManual and DevDadosAlunosComEsteManual expand one ManualEscolarAnoLetivo id into
' the distinct ids returned by ProcuraManuaisIguais. The GetAlunos/GetDadosAlunos methods then
' join ManualEscolarAluno to Candidatura to collect distinct Fk_Aluno values, and a final lookup
' turns those into a dictionary keyed by student. Empty id lists end the chain early with an empty
' dictionary and no query. The movement write and delete methods swallow every exception and
' report failure as Nothing or False.
Imports ManuaisEscolares.Models
Imports InovarMais.Core
Imports InovarDal
Imports ManuaisEscolares.Models.Enums
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core.Extensions.Linq
Imports InovarMais.Core.Extensions.Text
Imports InovarMais.Core.Shared
Imports InovarMais.Core.Web

Namespace Services
Partial Public Class ManuaisGeral

#Region "Public Functions"

#Region "Dic Nome Alunos por Candidaturas"
    ''' <summary>
    ''' Returns one DadosAluno per IdentAluno row whose Pk_IdentAluno is in lids, keyed by that
    ''' primary key. Ids with no matching row are simply absent from the dictionary.
    ''' </summary>
    Public Function GetDicDadosAlunosPorCandidaturas(ByVal lids As List(Of Integer)) As Dictionary(Of Integer, DadosAluno)
        Dim Result As New Dictionary(Of Integer, DadosAluno)
        ' An empty list returns at once, so the IN clause below is never built from zero ids.
        If lids.Count = 0 Then
            Return Result
        End If
        ' The base SELECT is built by the DAL query builder and turned into SQL text so that the
        ' IN filter can be appended as a string.
        Dim query As String = DALIDENT.DB.Select(
               DALIDENT.IdentAluno.Columns.Pk_IdentAluno,
               DALIDENT.IdentAluno.Columns.Nome,
               DALIDENT.IdentAluno.Columns.NumeroProcesso
               ).From(
               DALIDENT.IdentAluno.Schema).BuildSqlStatement
        If lids.Count > 0 Then
            ' The ids are turned into the IN list by BuildIN and concatenated into the text rather
            ' than bound as parameters.
            query &= "WHERE " & DALIDENT.IdentAluno.Columns.Pk_IdentAluno & " IN " & lids.BuildIN()
        End If
        ' Runs against the Ident database, unlike the candidature queries below, which use
        ' BdItem.SASE_ANO_LETIVO.
        Dim t As DataTable = SQL.Q(BdItem.Ident, query)
        For Each r As DataRow In t.Rows
            Dim novo As New DadosAluno
            ' Each Try call supplies a default matching the field type, "" or 0.
            novo.Nome = r.Try(DALIDENT.IdentAluno.Columns.Nome, "")
            novo.Pk_Aluno = r.Try(DALIDENT.IdentAluno.Columns.Pk_IdentAluno, 0)
            novo.NumeroProcessoInt = r.Try(DALIDENT.IdentAluno.Columns.NumeroProcesso, 0)
            ' Dictionary.Add throws ArgumentException if the same key appears twice, so this
            ' relies on Pk_IdentAluno being unique in the result.
            Result.Add(novo.Pk_Aluno, novo)
        Next
        Return Result
    End Function
#End Region

#Region "Get Alunos List Com Estes Manuais"
    ''' <summary>
    ''' Finds students linked through ManualEscolarAluno to any of the given year textbook ids. It
    ''' then delegates the name lookup to GetDicNomeAlunosPorCandidaturas, so the local Result is
    ''' returned only on empty input.
    ''' </summary>
    Public Function GetAlunosComEstesManuais(ByVal LidsManualEscolarAnoLetivo As List(Of Integer)) As Dictionary(Of Integer, String)
        Dim Result As New Dictionary(Of Integer, String)
        Dim query As String = DALSASE.DB.Select(
           DALSASE.Candidatura.Columns.Fk_Aluno,
           DALSASE.Candidatura.Columns.Fk_Turma,
           DALSASE.Candidatura.Columns.MatriculaInovarAlunos,
           DALSASE.Candidatura.Columns.MatriculaInovarProfissional
           ).From(DALSASE.ManualEscolarAluno.Schema).InnerJoin(DALSASE.Candidatura.Pk_CandidaturaColumn, DALSASE.ManualEscolarAluno.Fk_CandidaturaColumn).BuildSqlStatement
        ' Empty input returns an empty dictionary without touching the database.
        If LidsManualEscolarAnoLetivo.Count = 0 Then : Return Result
        Else
            query &= " Where " & DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo & " in " & LidsManualEscolarAnoLetivo.BuildIN
            Dim t As DataTable = SQL.Q(BdItem.SASE_ANO_LETIVO, query)
            Dim lidsCtVal As New List(Of Integer)
            If t.Rows.Count > 0 Then

                For Each row As DataRow In t.Rows
                    ' Collects student ids (Fk_Aluno), not candidature keys, despite the lidsCtVal
                    ' name.
                    Dim ct As Integer = row.Try(DALSASE.Candidatura.Columns.Fk_Aluno, 0)
                    ' List.Contains keeps the ids distinct, e.g. rows with Fk_Aluno 5, 8, 5 give
                    ' [5, 8], at a linear scan per row.
                    If Not lidsCtVal.Contains(ct) Then
                        lidsCtVal.Add(ct)
                    End If
                Next
            End If
            ' If no rows matched, an empty list is passed on, and the result then depends on how
            ' GetDicNomeAlunosPorCandidaturas treats an empty list.
            Return GetDicNomeAlunosPorCandidaturas(lidsCtVal)
        End If
    End Function
#End Region

#Region "Get Dados Alunos List Com Estes Manuais"
    ''' <summary>
    ''' Same query and de-duplication as GetAlunosComEstesManuais, but it passes the ids to
    ''' GetDicDadosAlunosPorCandidaturas, which returns DadosAluno with name and process number.
    ''' </summary>
    Public Function GetDadosAlunosComEstesManuais(ByVal LidsManualEscolarAnoLetivo As List(Of Integer)) As Dictionary(Of Integer, DadosAluno)
        Dim Result As New Dictionary(Of Integer, DadosAluno)
        Dim query As String = DALSASE.DB.Select(
           DALSASE.Candidatura.Columns.Fk_Aluno,
           DALSASE.Candidatura.Columns.Fk_Turma,
           DALSASE.Candidatura.Columns.MatriculaInovarAlunos,
           DALSASE.Candidatura.Columns.MatriculaInovarProfissional
           ).From(DALSASE.ManualEscolarAluno.Schema).InnerJoin(DALSASE.Candidatura.Pk_CandidaturaColumn, DALSASE.ManualEscolarAluno.Fk_CandidaturaColumn).BuildSqlStatement
        If LidsManualEscolarAnoLetivo.Count = 0 Then : Return Result
        Else
            query &= " Where " & DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo & " in " & LidsManualEscolarAnoLetivo.BuildIN
            Dim t As DataTable = SQL.Q(BdItem.SASE_ANO_LETIVO, query)
            Dim lidsCtVal As New List(Of Integer)
            If t.Rows.Count > 0 Then

                For Each row As DataRow In t.Rows
                    Dim ct As Integer = row.Try(DALSASE.Candidatura.Columns.Fk_Aluno, 0)
                    If Not lidsCtVal.Contains(ct) Then
                        lidsCtVal.Add(ct)
                    End If
                Next
            End If

            ' An empty lidsCtVal returns an empty dictionary there without querying Ident.
            Return GetDicDadosAlunosPorCandidaturas(lidsCtVal)
        End If
    End Function
#End Region

#Region "Get Alunos Com Estes Manuais"
    ''' <summary>
    ''' Treats every textbook that ProcuraManuaisIguais reports as equal to the given one as the
    ''' same book, so students assigned any of those year records are returned.
    ''' </summary>
    Public Function DevAlunosComEsteManual(ByVal IdManualEscolarAnoLetivo As Integer) As Dictionary(Of Integer, String)
        Dim ListaManuaisRead As List(Of Manual) = ProcuraManuaisIguais(IdManualEscolarAnoLetivo)
        ' Distinct removes repeated year ids before they are put into the IN clause.
        Dim LidsManualEscolarAnoLetivo As List(Of Integer) = ListaManuaisRead.Select(Function(x) x.ID_ManualEscolarAnoLetivo).Distinct().ToList
        Return GetAlunosComEstesManuais(LidsManualEscolarAnoLetivo)
    End Function
#End Region

#Region "Get Dados Alunos Com Estes Manuais"
    ''' <summary>
    ''' DadosAluno counterpart of DevAlunosComEsteManual, built on the same set of equal textbooks.
    ''' </summary>
    Public Function DevDadosAlunosComEsteManual(ByVal IdManualEscolarAnoLetivo As Integer) As Dictionary(Of Integer, DadosAluno)
        Dim ListaManuaisRead As List(Of Manual) = ProcuraManuaisIguais(IdManualEscolarAnoLetivo)
        Dim LidsManualEscolarAnoLetivo As List(Of Integer) = ListaManuaisRead.Select(Function(x) x.ID_ManualEscolarAnoLetivo).Distinct().ToList
        Return GetDadosAlunosComEstesManuais(LidsManualEscolarAnoLetivo)
    End Function
#End Region

    ''' <summary>
    ''' Maps specific codes to a short year value and passes every other value through unchanged.
    ''' For example, 99915 gives 15 and 7 gives 7.
    ''' </summary>
    Public Function DevIdAnoPeloCodigo(ByVal CodigoId As Integer) As Integer
        ' Select Case True takes the first Case whose condition is True, so the conditions are
        ' checked top to bottom.
        Select Case True
            Case CodigoId = 99014 Or CodigoId = 99914
                Return 14
            Case CodigoId = 99015 Or CodigoId = 99915
                Return 15
            Case CodigoId = 99016 Or CodigoId = 99916
                Return 16
            Case Else
                Return CodigoId
        End Select
    End Function

    ''' <summary>
    ''' True when at least one movement row has this year textbook id, this exact DataMovimento and
    ''' this TipoMovimento.
    ''' </summary>
    Public Function ExisteRegistoManualDataN(ByVal Data As Date, ByVal tipoMov As String, ByVal ID_ManualEscolarAnoLetivo As Integer) As Boolean
        ' Data is compared as passed. GravaRegistoEntradaSaidaManual stores Data.Date, so a value
        ' carrying a time of day will not match those rows.
        Dim dt = DALSASE.DB.Select(DALSASE.RegistoManualEntradaSaida.Columns.Fk_ManualEscolarAnoLetivo).From(DALSASE.RegistoManualEntradaSaida.Schema).Where(DALSASE.RegistoManualEntradaSaida.Columns.Fk_ManualEscolarAnoLetivo).IsEqualTo(ID_ManualEscolarAnoLetivo).And(DALSASE.RegistoManualEntradaSaida.Columns.DataMovimento).IsEqualTo(Data).And(DALSASE.RegistoManualEntradaSaida.Columns.TipoMovimento).IsEqualTo(tipoMov).ExecuteDataSet.Tables(0)
        Return dt.Rows.Count > 0
    End Function

#Region "Gravação dos movimentos manuais entrada ou saída"
    ''' <summary>
    ''' Creates and saves one movement row and returns the saved entity. Any exception from
    ''' construction or Save yields Nothing, so callers must check for Nothing rather than catch.
    ''' </summary>
    Public Function GravaRegistoEntradaSaidaManual(ByVal Data As Date, ByVal tipo As String, ByVal qt As Double, ByVal ID_ManualEscolarAnoLetivo As Integer) As DALSASE.RegistoManualEntradaSaida
        Try
            Dim RE As New DALSASE.RegistoManualEntradaSaida
            RE.Fk_ManualEscolarAnoLetivo = ID_ManualEscolarAnoLetivo
            RE.TipoMovimento = tipo
            RE.Quantidade = qt
            ' Only the date part is stored, e.g. 10:30 on a given day is saved as midnight of that
            ' day.
            RE.DataMovimento = Data.Date
            RE.Save()
            Return RE
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "Remover registo entrada ou saída manual"
    ''' <summary>
    ''' Deletes by primary key and returns True unless Delete throws. The exception itself is
    ''' discarded.
    ''' </summary>
    Public Function RemoveRegEntradaSaidasMan(ByVal PK_RegistoManual As Integer) As Boolean
        Try
            DALSASE.RegistoManualEntradaSaida.Delete(PK_RegistoManual)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Lists every textbook/year pairing whose AnoLectivo equals AnoLetivo, across all schools,
    ''' sorted by Titulo then Disciplina.
    ''' </summary>
    Public Function GetManuaisAnoLetivo(ByVal AnoLetivo As Integer) As List(Of Manual)
        Dim result As New List(Of Manual)

        Dim query As String = DALIDENT.DB.Select(
           DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar,
           DALIDENT.ManualEscolar.Columns.Titulo,
           DALIDENT.ManualEscolar.Columns.Editora,
           DALIDENT.ManualEscolar.Columns.Isbn,
           DALIDENT.ManualEscolar.Columns.Autores,
           DALIDENT.ManualEscolar.Columns.Codigo,
           DALIDENT.ManualEscolar.Columns.PrecoReferencia,
           DALIDENT.ManualEscolar.Columns.Disciplina,
           DALIDENT.ManualEscolar.Columns.Fk_AnoEscolarRefer,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento,
           DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo,
           DALIDENT.ManualEscolarAnoLetivo.Columns.UnidadesIniciais,
           DALIDENT.ManualEscolar.Columns.EstaDisponivel,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Profissional,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Recorrente,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Preco,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo
           ).From(DALIDENT.ManualEscolar.Schema).
               InnerJoin(DALIDENT.ManualEscolarAnoLetivo.Fk_ManualEscolarColumn, DALIDENT.ManualEscolar.Pk_ManualEscolarColumn).BuildSqlStatement

        query &= " WHERE " & (DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo) & " = @AnoLetivo "

        query &= " ORDER BY " & (DALIDENT.ManualEscolar.Columns.Titulo) & " asc, " & (DALIDENT.ManualEscolar.Columns.Disciplina) & " asc"
        ' AnoLetivo is bound as the @AnoLetivo parameter rather than concatenated.
        Dim t As DataTable = SQL.Q(BdItem.Ident, query,
                                   SQL.Parameter(Of Integer)("AnoLetivo", AnoLetivo))
        ' UnNullify is applied to the table before any row is read.
        DataTables.UnNullify(t)

        For Each r As DataRow In t.Rows

            ' Manual's constructor takes its arguments by position. Here Pk_ManualEscolarAnoLetivo
            ' comes before Profissional and Recorrente, unlike the SELECT order, and columns are
            ' read by name, so this argument order must follow the constructor rather than the
            ' query.
            Dim manual = New Manual(
        r.Try(DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar, 0),
        r.Try(DALIDENT.ManualEscolar.Columns.Titulo, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Editora, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Isbn, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Autores, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Codigo, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.PrecoReferencia, 0.0),
        r.Try(DALIDENT.ManualEscolar.Columns.Disciplina, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Fk_AnoEscolarRefer, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.UnidadesIniciais, 0),
        r.Try(DALIDENT.ManualEscolar.Columns.EstaDisponivel, False),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Profissional, False),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Recorrente, False),
         r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Preco, 0.0),
         r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo, False)
        )

            result.Add(manual)
        Next

        Return result
    End Function


    ''' <summary>
    ''' Devolve uma lista com todos os manuais de uma escola
    ''' </summary>
    Public Function GetManuaisEscolares(ByVal FKAno As Integer, ByVal FKEscolaAgrupamento As Integer, ByVal Ativos As Boolean) As List(Of Manual)
        Dim result As New List(Of Models.Manual)

        Dim QueryAtivos As String
        ' The Ativo condition is written as a literal 'true' or 'false' string comparison. It
        ' starts with AND, so it must be appended after the WHERE clause.
        QueryAtivos = "AND " & DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo & "='true' "
        If Ativos = False Then
            QueryAtivos = "and " & DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo & "='false' "
        End If


        Dim query As String = DALIDENT.DB.Select(
           DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar,
           DALIDENT.ManualEscolar.Columns.Titulo,
           DALIDENT.ManualEscolar.Columns.Editora,
           DALIDENT.ManualEscolar.Columns.Isbn,
           DALIDENT.ManualEscolar.Columns.Autores,
           DALIDENT.ManualEscolar.Columns.Codigo,
           DALIDENT.ManualEscolar.Columns.PrecoReferencia,
           DALIDENT.ManualEscolar.Columns.Disciplina,
           DALIDENT.ManualEscolar.Columns.Fk_AnoEscolarRefer,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento,
           DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo,
           DALIDENT.ManualEscolarAnoLetivo.Columns.UnidadesIniciais,
           DALIDENT.ManualEscolar.Columns.EstaDisponivel,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Profissional,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Recorrente,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Preco,
           DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo
           ).From(DALIDENT.ManualEscolar.Schema).
               InnerJoin(DALIDENT.ManualEscolarAnoLetivo.Fk_ManualEscolarColumn, DALIDENT.ManualEscolar.Pk_ManualEscolarColumn).BuildSqlStatement


        ' Both keys are bound as parameters, which SQL.Q receives below under the same names.
        query &= "WHERE (" & DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar & " = @FKAno ) AND (" & DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento & " = @FKEscolaAgrupamento ) "


        query &= QueryAtivos


        ' Sorting matches GetManuaisAnoLetivo: Titulo ascending, then Disciplina.
        query &= "ORDER BY " & (DALIDENT.ManualEscolar.Columns.Titulo) & " asc , " & (DALIDENT.ManualEscolar.Columns.Disciplina) & " asc"


        Dim t As DataTable = SQL.Q(BdItem.Ident, query,
                                   SQL.Parameter(Of Integer)("FKAno", FKAno),
                                   SQL.Parameter(Of Integer)("FKEscolaAgrupamento", FKEscolaAgrupamento))
        DataTables.UnNullify(t)
        For Each r As DataRow In t.Rows

            ' Same positional argument order as in GetManuaisAnoLetivo, so a change to Manual's
            ' constructor must be made in both places.
            result.Add(New Manual(
        r.Try(DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar, 0),
        r.Try(DALIDENT.ManualEscolar.Columns.Titulo, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Editora, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Isbn, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Autores, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Codigo, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.PrecoReferencia, 0.0),
        r.Try(DALIDENT.ManualEscolar.Columns.Disciplina, ""),
        r.Try(DALIDENT.ManualEscolar.Columns.Fk_AnoEscolarRefer, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.UnidadesIniciais, 0),
        r.Try(DALIDENT.ManualEscolar.Columns.EstaDisponivel, False),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Profissional, False),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Recorrente, False),
         r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar, 0),
        r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Preco, 0.0),
         r.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo, False)
        ))
        Next


        Return result
    End Function


#End Region

End Class
End Namespace
