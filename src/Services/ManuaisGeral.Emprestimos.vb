' Reads and writes the links between a student's candidatura and school textbooks for lending, and
' the per-year table saying which escalões receive each textbook. The read methods query the SASE
' database for link or distribution rows, collect the distinct textbook ids, and fetch the
' textbook details in one further call (GetManuaisEscolares or GetManuaisIdManuais) before
' matching each row to its textbook by id. The write methods save each link and keep
' Candidatura.EmprestimoLivros in step: saving links sets it, and removing a link can clear it
' once no links remain. Record numbers come from DevMaxNRegistoManualAluno, read before saving so
' new numbers follow the highest stored one.
#Region "Imports"

Imports InovarMais.Core.Extensions.Functions
Imports InovarMais.Core
Imports InovarMais.Core.[Shared]
Imports InovarMais.Core.Extensions
Imports InovarDal.DALSASE
Imports InovarDal.DALIDENT
Imports InovarDal.DALCOMPLEMENTOS
Imports InovarDal.DALENSINOBASICO
Imports SubSonic
Imports InovarProfissionalDAL
Imports InovarMais.Core.Extensions.Data

#End Region

Namespace Services
Partial Public Class ManuaisGeral

#Region "GET"

    ''' <summary>
    ''' Joins each link row to its Candidatura and filters on the candidatura's Fk_Aluno, so the
    ''' result covers every candidatura of the student, not only one year's. It is the only list
    ''' method here that also reads and sets FK_Aluno.
    ''' </summary>
    Public Function GetManuaisAlunoPeloAluno(idAluno As Integer) As List(Of Models.ManuaisAlunos)
        Dim Lista As New List(Of Models.ManuaisAlunos)
        Dim tb As DataTable = InovarDal.DALSASE.DB.Select(ManualEscolarAluno.Columns.Pk_ManualEscolarAluno,
                                        ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo,
                                        ManualEscolarAluno.Columns.Data,
                                        ManualEscolarAluno.Columns.Turma,
                                        ManualEscolarAluno.Columns.Fk_Estado,
                                        ManualEscolarAluno.Columns.Valor,
                                        ManualEscolarAluno.Columns.Subsidio,
                                        ManualEscolarAluno.Columns.Devolucao,
                                        ManualEscolarAluno.Columns.NRegisto,
                                        ManualEscolarAluno.Columns.Fk_Candidatura,
                                        Candidatura.Columns.Fk_Aluno,
                                        ManualEscolarAluno.Columns.Bolsa).From(ManualEscolarAluno.Schema).InnerJoin(Candidatura.Pk_CandidaturaColumn, ManualEscolarAluno.Fk_CandidaturaColumn).Where(Candidatura.Columns.Fk_Aluno).IsEqualTo(idAluno).ExecuteDataSet().Tables(0)

        tb.UnNullify()
        If tb.Rows.Count > 0 Then
            ' The distinct textbook ids are gathered first so the textbook details are fetched in
            ' one call for the whole table rather than once per row.
            Dim l As List(Of Integer) = tb.Select.Distinct(ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo).ToList
            Dim lmanuais As List(Of Models.Manual) = GetManuaisEscolares(l)
            For Each r As DataRow In tb.Rows
                Dim IdManual = r.Try(ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo, 0)
                Dim Manual As Models.Manual = lmanuais.Find(Function(x) x.ID_ManualEscolarAnoLetivo = IdManual)
                ' A row whose textbook is not returned is still kept, with a placeholder Manual
                ' whose id is 0. Because IdManualAnoEscolar is then taken from that placeholder, a
                ' row stored with Fk_ManualEscolarAnoLetivo 12 but no textbook found comes back
                ' with IdManualAnoEscolar 0.
                If Manual Is Nothing Then
                    Manual = New Models.Manual(0, "", "", "", "", "", 0, "", 0, 0, 0, 0, True, 0, False, False, 0, 0, True)
                End If
                Dim idalunomanual As Integer = r.Try(ManualEscolarAluno.Columns.Pk_ManualEscolarAluno, 0)
                Dim NRegisto As Integer = r.Try(ManualEscolarAluno.Columns.NRegisto, 0)
                ' The fixed default date stands in for a missing Data or Devolucao value, so
                ' callers must compare against it rather than test for Nothing.
                Dim datamanual As Date = r.Try(ManualEscolarAluno.Columns.Data, New Date(1900, 1, 1))
                Dim Turma As String = r.Try(ManualEscolarAluno.Columns.Turma, "")
                Dim IdEstado As Integer = r.Try(ManualEscolarAluno.Columns.Fk_Estado, 0)
                Dim ValorManual As Double = r.Try(ManualEscolarAluno.Columns.Valor, 0.0)
                Dim Subsidio As Boolean = r.Try(ManualEscolarAluno.Columns.Subsidio, False)

                Dim Devolucao As Date = r.Try(ManualEscolarAluno.Columns.Devolucao, New Date(1900, 1, 1))
                Dim IdCandidatura As Integer = r.Try(ManualEscolarAluno.Columns.Fk_Candidatura, 0)
                Dim IdManualAnoEscolar As Integer = Manual.ID_ManualEscolarAnoLetivo


                Dim ManualAluno As Models.ManuaisAlunos
                Dim Bolsa As Boolean = r.Try(ManualEscolarAluno.Columns.Bolsa, False)
                ManualAluno = New Models.ManuaisAlunos(idalunomanual, NRegisto, datamanual, Manual, Turma, IdEstado, ValorManual, Subsidio, Devolucao, IdCandidatura, IdManualAnoEscolar, Bolsa)
                ' FK_Aluno is not a constructor argument, so it is set afterwards from the joined
                ' Candidatura column.
                ManualAluno.FK_Aluno = r.Try(Candidatura.Columns.Fk_Aluno, 0)
                Lista.Add(ManualAluno)
            Next
        End If

        Return Lista
    End Function

    ''' <summary>
    ''' Lists every link whose candidatura belongs to the given school year. An idanoescolarfiltro
    ''' of 0 means no filter on the school-year grade, so all grades are returned.
    ''' </summary>
    Public Function GetManuaisTotaisEmAnoLectivo(anolectivo As Integer, idanoescolarfiltro As Integer) As List(Of Models.ManuaisAlunos)
        Dim Lista As New List(Of Models.ManuaisAlunos)
        Dim sqlText As String = InovarDal.DALSASE.DB.Select(ManualEscolarAluno.Columns.Pk_ManualEscolarAluno,
                                        ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo,
                                        ManualEscolarAluno.Columns.Data,
                                        ManualEscolarAluno.Columns.Turma,
                                        ManualEscolarAluno.Columns.Fk_Estado,
                                        ManualEscolarAluno.Columns.Valor,
                                        ManualEscolarAluno.Columns.Subsidio,
                                        ManualEscolarAluno.Columns.Devolucao,
                                        ManualEscolarAluno.Columns.NRegisto,
                                        ManualEscolarAluno.Columns.Fk_Candidatura,
                                        ManualEscolarAluno.Columns.Bolsa).From(ManualEscolarAluno.Schema).InnerJoin(Candidatura.Pk_CandidaturaColumn, ManualEscolarAluno.Fk_CandidaturaColumn).BuildSqlStatement()
        ' The built statement has no WHERE clause, so the filter is appended as text with named
        ' parameters for the values.
        sqlText = sqlText + " WHERE " + Candidatura.Columns.AnoLectivo + " = @anolectivo "
        If idanoescolarfiltro <> 0 Then
            sqlText = sqlText + " AND " + Candidatura.Columns.Fk_Ano + " = @idanoescolarfiltro "
        End If

        ' Both parameters are always passed; when the grade filter is 0 the second one is simply
        ' not referenced by the SQL text.
        Dim tb As DataTable = SQL.Q(BdItem.Sase, sqlText, SQL.Parameter(Of Integer)("anolectivo", anolectivo), SQL.Parameter(Of Integer)("idanoescolarfiltro", idanoescolarfiltro))
        tb.UnNullify()
        If tb.Rows.Count > 0 Then
            Dim l As List(Of Integer) = tb.Select.Distinct(ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo).ToList
            Dim lmanuais As List(Of Models.Manual) = GetManuaisEscolares(l)
            For Each r As DataRow In tb.Rows
                Dim IdManual = r.Try(ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo, 0)
                Dim Manual As Models.Manual = lmanuais.Find(Function(x) x.ID_ManualEscolarAnoLetivo = IdManual)
                ' Unlike GetManuaisAlunoPeloAluno, rows whose textbook is not found are dropped
                ' here rather than given a placeholder.
                If Manual Is Nothing Then
                    Continue For
                End If
                Dim idalunomanual As Integer = r.Try(ManualEscolarAluno.Columns.Pk_ManualEscolarAluno, 0)
                Dim NRegisto As Integer = r.Try(ManualEscolarAluno.Columns.NRegisto, 0)
                Dim datamanual As Date = r.Try(ManualEscolarAluno.Columns.Data, New Date(1900, 1, 1))
                Dim Turma As String = r.Try(ManualEscolarAluno.Columns.Turma, "")
                Dim IdEstado As Integer = r.Try(ManualEscolarAluno.Columns.Fk_Estado, 0)
                Dim ValorManual As Double = r.Try(ManualEscolarAluno.Columns.Valor, 0.0)
                Dim Subsidio As Boolean = r.Try(ManualEscolarAluno.Columns.Subsidio, False)

                Dim Devolucao As Date = r.Try(ManualEscolarAluno.Columns.Devolucao, New Date(1900, 1, 1))
                Dim IdCandidatura As Integer = r.Try(ManualEscolarAluno.Columns.Fk_Candidatura, 0)
                Dim IdManualAnoEscolar As Integer = Manual.ID_ManualEscolarAnoLetivo

                Dim ManualAluno As Models.ManuaisAlunos
                Dim Bolsa As Boolean = r.Try(ManualEscolarAluno.Columns.Bolsa, False)
                ManualAluno = New Models.ManuaisAlunos(idalunomanual, NRegisto, datamanual, Manual, Turma, IdEstado, ValorManual, Subsidio, Devolucao, IdCandidatura, IdManualAnoEscolar, Bolsa)
                Lista.Add(ManualAluno)
            Next
        End If

        Return Lista
    End Function

    ''' <summary>
    ''' Reads textbook catalogue rows from the Ident database. An empty id list adds no filter, so
    ''' every textbook is returned.
    ''' </summary>
    Public Function GetManuaisIdManuais(lidsManualEscolar As List(Of Integer)) As List(Of Models.Manual)
        Dim outLista As New List(Of Models.Manual)
        Dim sqlText As String = InovarDal.DALIDENT.DB.Select(ManualEscolar.Columns.Pk_ManualEscolar, ManualEscolar.Columns.Titulo,
                                          ManualEscolar.Columns.Editora, ManualEscolar.Columns.Isbn, ManualEscolar.Columns.Autores,
                                      ManualEscolar.Columns.Codigo, ManualEscolar.Columns.PrecoReferencia, ManualEscolar.Columns.Disciplina, ManualEscolar.Columns.Fk_AnoEscolarRefer
                                      ).From(ManualEscolar.Schema).BuildSqlStatement

        If lidsManualEscolar.Count > 0 Then
            sqlText = sqlText & "WHERE " & ManualEscolar.Columns.Pk_ManualEscolar & " IN " & Utils.BuildIN(lidsManualEscolar, "")
        End If

        Dim tb As DataTable = SQL.Q(BdItem.Ident, sqlText, SQL.EmptyParam)
        tb.UnNullify()
        For Each r As DataRow In tb.Rows
            Dim id As Integer = r.Try(ManualEscolar.Columns.Pk_ManualEscolar, 0)
            ' Rows are checked against the requested ids again in memory, so only requested
            ' textbooks are returned when a list was given.
            If lidsManualEscolar.Count > 0 AndAlso
                Not lidsManualEscolar.Contains(id) Then
                Continue For
            End If

            ' Only the catalogue fields come from the row; the remaining constructor arguments are
            ' fixed zero and False values.
            Dim manual As New Models.Manual(r.Try(ManualEscolar.Columns.Pk_ManualEscolar, 0),
                                            r.Try(ManualEscolar.Columns.Titulo, ""),
                                            r.Try(ManualEscolar.Columns.Editora, ""),
                                            r.Try(ManualEscolar.Columns.Isbn, ""),
                                            r.Try(ManualEscolar.Columns.Autores, ""),
                                            r.Try(ManualEscolar.Columns.Codigo, ""),
                                            r.Try(ManualEscolar.Columns.PrecoReferencia, 0.0),
                                            r.Try(ManualEscolar.Columns.Disciplina, ""),
                                            r.Try(ManualEscolar.Columns.Fk_AnoEscolarRefer, 0),
                                            0, 0, 0, False, 0, False, False, 0, 0, False)
            outLista.Add(manual)
        Next

        Return outLista
    End Function

    ''' <summary>
    ''' Builds the distribution list for one school year, pairing each stored distribution row with
    ''' its textbook and its four escalão flags.
    ''' </summary>
    Public Function GetDistribuicaoManuaisEscolaresPorAnoLectivo(anolectivo As Integer) As List(Of Models.DistribuicaoManualEscaloes)
        Dim distribuicao As New List(Of Models.DistribuicaoManualEscaloes)
        Dim tbdistribuicao As DataTable = InovarDal.DALSASE.DB.Select(DistribuicaoManuaisPorEscalo.Columns.Pk_DistribuicaoManuaisPorEscaloes,
                                                    DistribuicaoManuaisPorEscalo.Columns.Fk_Manual,
                                                    DistribuicaoManuaisPorEscalo.Columns.EscalaoA,
                                                    DistribuicaoManuaisPorEscalo.Columns.EscalaoB,
                                                    DistribuicaoManuaisPorEscalo.Columns.EscalaoPOPHA,
                                                    DistribuicaoManuaisPorEscalo.Columns.EscalaoPOPHB).From(DistribuicaoManuaisPorEscalo.Schema).
            Where(DistribuicaoManuaisPorEscalo.Columns.AnoLectivo).IsEqualTo(anolectivo).ExecuteDataSet().Tables(0)
        tbdistribuicao.UnNullify()
        ' Returning here matters: with no rows the id list would be empty, and GetManuaisIdManuais
        ' would then return the whole catalogue.
        If tbdistribuicao.Rows.Count = 0 Then
            Return distribuicao
        End If
        Dim lmanuaispk As List(Of Integer) = tbdistribuicao.Select.Distinct(DistribuicaoManuaisPorEscalo.Columns.Fk_Manual).ToList
        Dim lmanuais As List(Of Models.Manual) = GetManuaisIdManuais(lmanuaispk)
        For Each r As DataRow In tbdistribuicao.Rows
            Dim idmanual As Integer = r.Try(DistribuicaoManuaisPorEscalo.Columns.Fk_Manual, 0)
            Dim objManual As Models.Manual = lmanuais.Find(Function(x) x.IDManual = idmanual)
            ' Distribution rows that point to a textbook missing from the catalogue are left out
            ' of the result.
            If objManual Is Nothing Then
                Continue For
            End If
            distribuicao.Add(New Models.DistribuicaoManualEscaloes(r.Try(DistribuicaoManuaisPorEscalo.Columns.Pk_DistribuicaoManuaisPorEscaloes, 0),
                                                                   objManual, objManual.IDManual,
                                                                   r.Try(Of Boolean)(DistribuicaoManuaisPorEscalo.Columns.EscalaoA, False),
                                                                   r.Try(Of Boolean)(DistribuicaoManuaisPorEscalo.Columns.EscalaoB, False),
                                                                   r.Try(Of Boolean)(DistribuicaoManuaisPorEscalo.Columns.EscalaoPOPHA, False),
                                                                   r.Try(Of Boolean)(DistribuicaoManuaisPorEscalo.Columns.EscalaoPOPHB, False)))
        Next
        Return distribuicao
    End Function

    ''' <summary>
    ''' Returns the distinct candidatura ids that hold the given textbook, with the school year
    ''' taken from the joined Candidatura row.
    ''' </summary>
    Public Function GetListaIdsCandidaturasRequisitantesManual(IdManualEscolarAnoLetivo As Integer, anolectivo As Integer) As List(Of Integer)
        Return InovarDal.DALSASE.DB.Select(ManualEscolarAluno.Columns.Fk_Candidatura).From(ManualEscolarAluno.Schema).InnerJoin(Candidatura.Pk_CandidaturaColumn, ManualEscolarAluno.Fk_CandidaturaColumn).Where(ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo).IsEqualTo(IdManualEscolarAnoLetivo).And(Candidatura.Columns.AnoLectivo).IsEqualTo(anolectivo).
                    ExecuteDataSet().Tables(0).Distinct(Of Integer)(ManualEscolarAluno.Columns.Fk_Candidatura).ToList
    End Function

    ''' <summary>
    ''' True when at least one link row exists for this candidatura and textbook pair; duplicates
    ''' still count as true.
    ''' </summary>
    Public Function AlunoTemManual(IdCandidatura As Integer, IdManualEscolarAnoLetivo As Integer) As Boolean
        Return (InovarDal.DALSASE.DB.Select(ManualEscolarAluno.Columns.Pk_ManualEscolarAluno).From(ManualEscolarAluno.Schema).Where(ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo).IsEqualTo(IdManualEscolarAnoLetivo).And(ManualEscolarAluno.Columns.Fk_Candidatura).IsEqualTo(IdCandidatura).ExecuteDataSet.Tables(0).Rows.Count > 0)
    End Function

#End Region

#Region "SET"

    ''' <summary>
    ''' Deletes the link first. An id of 0 stops right after the delete call, so the candidatura
    ''' flag is never touched in that case. Otherwise, when asked, the loan flag is cleared only if
    ''' the candidatura has no links left.
    ''' </summary>
    Public Sub RetiraLigacaoAlunoManual(idalunomanual As Integer, verificaTiraEmprestimo As Boolean, idcandidatura As Integer)
        ManualEscolarAluno.Delete(idalunomanual)
        If idalunomanual = 0 Then
            Exit Sub
        End If
        If verificaTiraEmprestimo Then
            RetiraEmprestimoLivrosCandidatura(idcandidatura)
        End If
    End Sub

    Public Sub SaveManuaisAlunos(lmanuais As List(Of Models.ManuaisAlunos), Utilizador As String)
        ' The highest stored number is read once, before any item is saved, and then advanced in
        ' memory as items are numbered.
        Dim nregisto As Integer = DevMaxNRegistoManualAluno(lmanuais(0).IdCandidatura)
        For Each manualAluno In lmanuais

            ' Built from the item's key, so an existing link is loaded and updated, while a key
            ' with no stored row gives a new record.
            Dim manual As New ManualEscolarAluno(manualAluno.IdManualAluno)

            ' Items without a number are numbered on from the highest number already stored for
            ' the first item's candidatura, ignoring numbers present in the list. For example,
            ' with none stored, items with NRegisto 0, 5, 0 become 1, 5, 2.
            Dim nr As Integer = manualAluno.NRegisto
            If nr = 0 Then
                nr = nregisto + 1
                nregisto = nr
                ' The assigned number is written back to the caller's item so the list reflects
                ' what was stored.
                manualAluno.NRegisto = nr
            End If


            manual.NRegisto = nr
            manual.Data = manualAluno.Data
            manual.Fk_Candidatura = manualAluno.IdCandidatura
            manual.Fk_ManualEscolarAnoLetivo = manualAluno.FK_ManualEscolarAnoLetivo
            manual.Turma = manualAluno.Turma
            manual.Fk_Estado = manualAluno.IdEstado
            manual.Valor = manualAluno.Valor
            manual.Subsidio = manualAluno.Subsidio
            manual.Devolucao = manualAluno.Devolucao
            manual.Bolsa = manualAluno.Bolsa
            manual.Save(Utilizador)
            ' The key of a newly inserted link is copied back to the item, so a later save of the
            ' same list updates rather than inserts.
            manualAluno.IdManualAluno = manual.Pk_ManualEscolarAluno
        Next

        ' The list must hold at least one item, because an empty list fails on its first index
        ' before anything is saved. Only the first item's candidatura gets EmprestimoLivros set,
        ' so every item in one call should belong to the same candidatura.
        Dim objCandidatura As New Candidatura(lmanuais(0).IdCandidatura)
        ' A candidatura id with no stored row leaves the links saved but sets no flag.
        If objCandidatura.IsNew Then
            Exit Sub
        End If
        objCandidatura.EmprestimoLivros = True
        objCandidatura.Save(Utilizador)

    End Sub

    ''' <summary>
    ''' Looks up the school of a class in either the professional or the basic-education database,
    ''' chosen by the flag. A failure in the professional query is caught, leaving the empty table
    ''' so 0 is returned; a failure in the other query is not caught.
    ''' </summary>
    Public Function DevIdEscolaPelaTurma(IdTurma As Integer, Profissional As Boolean) As Integer
        Dim IdEscola As Integer = 0
        Dim tb As New DataTable
        If Profissional Then
            Try
                tb = InovarProfissionalDAL.DAL.DB.Select(InovarProfissionalDAL.DAL.Turma.Columns.Fk_EscolaAgrupamento).From(InovarProfissionalDAL.DAL.Turma.Schema).Where(InovarProfissionalDAL.DAL.Turma.Columns.Pk_Turma).IsEqualTo(IdTurma).ExecuteDataSet.Tables(0)
            Catch ex As Exception
            End Try
        Else
            tb = InovarDal.DALENSINOBASICO.DB.Select(InovarDal.DALENSINOBASICO.Turma.Columns.Fk_Escola).From(InovarDal.DALENSINOBASICO.Turma.Schema).Where(InovarDal.DALENSINOBASICO.Turma.Columns.Pk_Turma).IsEqualTo(IdTurma).ExecuteDataSet.Tables(0)
        End If
        If tb.Rows.Count > 0 Then
            ' Only the first row's first column is used, converted to Integer by assignment.
            IdEscola = tb.Rows(0).Item(0)
        End If
        Return IdEscola
    End Function

    ''' <summary>
    ''' Returns the highest NRegisto stored for the candidatura, or 0 when it has none. With stored
    ''' numbers 1, 2 and 5 the result is 5, and the next unnumbered item becomes 6.
    ''' </summary>
    Public Function DevMaxNRegistoManualAluno(IdCandidatura As Integer) As Integer
        Dim tb As DataTable = InovarDal.DALSASE.DB.Select("MAX(" & ManualEscolarAluno.Columns.NRegisto & ")").From(ManualEscolarAluno.Schema).Where(ManualEscolarAluno.Columns.Fk_Candidatura).IsEqualTo(IdCandidatura).ExecuteDataSet.Tables(0)
        Dim maxn As Integer = 0
        If tb.Rows.Count > 0 Then
            ' MAX over no rows yields one row holding a null, which IsNumeric rejects, so maxn
            ' stays 0.
            If IsNumeric(tb.Rows(0).Item(0)) Then
                maxn = tb.Rows(0).Item(0)
            End If
        End If
        Return maxn
    End Function

    ''' <summary>
    ''' Clears EmprestimoLivros only when the candidatura exists and no link rows remain for it. The
    ''' save here passes no user name, unlike SaveManuaisAlunos.
    ''' </summary>
    Private Sub RetiraEmprestimoLivrosCandidatura(idcandidatura As Integer)
        If AlunoTemManuais(idcandidatura) Then
            Exit Sub
        End If
        Dim objCandidatura As New Candidatura(idcandidatura)
        If objCandidatura.IsNew Then
            Exit Sub
        End If
        objCandidatura.EmprestimoLivros = False
        objCandidatura.Save()
    End Sub

    ''' <summary>
    ''' Any link row for the candidatura, whatever the textbook, counts as having textbooks.
    ''' </summary>
    Private Function AlunoTemManuais(idcandidatura As Integer) As Boolean
        Return InovarDal.DALSASE.DB.Select(ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo).From(ManualEscolarAluno.Schema).Where(ManualEscolarAluno.Columns.Fk_Candidatura).IsEqualTo(idcandidatura).ExecuteDataSet.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' Returns the raw candidatura rows for one grade and school year, with the columns a textbook
    ''' distribution needs, such as escalão, class, repeater and SemLivros.
    ''' </summary>
    Public Function DaCandidaturasParaDistribuicaoManuais(anolectivo As Integer, idano As Integer) As DataTable
        Return InovarDal.DALSASE.DB.Select(Candidatura.Columns.Pk_Candidatura, Candidatura.Columns.Fk_Escalao, Candidatura.Columns.NomeTurma, Candidatura.Columns.Repetente, Candidatura.Columns.Fk_Turma, Candidatura.Columns.Fk_Aluno, Candidatura.Columns.Fk_Matricula, Candidatura.Columns.MatriculaInovarProfissional, Candidatura.Columns.Fk_Escola, Candidatura.Columns.SemLivros).From(Candidatura.Schema).Where(Candidatura.Columns.Fk_Ano).IsEqualTo(idano).And(Candidatura.Columns.AnoLectivo).IsEqualTo(anolectivo).ExecuteDataSet.Tables(0)
    End Function

    ''' <summary>
    ''' Loads the state record whose Descricao equals the literal text and returns its key.
    ''' </summary>
    Public Function TentaEncontrarEstadoNovo() As Integer
        Dim estado As New EstadoManual(EstadoManual.Columns.Descricao, "Novo")
        Return estado.Pk_EstadoManual
    End Function

    ''' <summary>
    ''' Each entry is loaded by its key, or created when that key has no stored row. All its fields,
    ''' including the given school year, are overwritten, and the entry is added to one collection.
    ''' </summary>
    Public Sub GravaRegistosDistribuicaoManuaisPorEscalao(ldistribuicao As List(Of Models.DistribuicaoManualEscaloes), anolectivo As Integer)
        Dim lnovo As New DistribuicaoManuaisPorEscaloCollection
        For Each registo In ldistribuicao
            Dim distribuicao As New DistribuicaoManuaisPorEscalo(registo.ID_LigacaoManualEscaloes)
            distribuicao.AnoLectivo = anolectivo
            distribuicao.Fk_Manual = registo.IdManual
            distribuicao.EscalaoA = registo.EscalaoA
            distribuicao.EscalaoB = registo.EscalaoB
            distribuicao.EscalaoPOPHA = registo.EscalaoPOPHA
            distribuicao.EscalaoPOPHB = registo.EscalaoPOPHB
            lnovo.Add(distribuicao)
        Next
        ' Nothing is written while the loop runs; every entry is saved together in this one batch
        ' call at the end.
        lnovo.BatchSave()
    End Sub
#End Region


End Class
End Namespace
