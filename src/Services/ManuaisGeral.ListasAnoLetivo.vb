' Reads school textbook data for a school year from two databases and turns it into Manual and
' ManuaisAlunos objects. The two GetManuaisEscolares overloads build a SQL string over
' ManualEscolar joined to ManualEscolarAnoLetivo and NomeAnoEscolar. They append the WHERE clauses
' by hand and run the query with named parameters against the Ident database. The student-side
' methods query ManualEscolarAluno in the SASE database and collect the distinct textbook-year ids
' their rows point to. They fetch those textbooks in one call through the list-taking
' GetManuaisEscolares overload, then attach the matching Manual to each student row.
Imports ManuaisEscolares.Models
Imports InovarDal
Imports InovarMais.Core.Extensions
Imports InovarMais.Core.Extensions.Data
Imports InovarMais.Core

Namespace Services
Partial Public Class ManuaisGeral

    ''' <summary>
    ''' Returns textbook-per-year rows for one school year whose Ativo flag equals Ativos, ordered
    ''' by title and then by subject. When FKAno is zero or negative, no level filter is added, so
    ''' every level is returned.
    ''' </summary>
    Public Function GetManuaisEscolares(FKAno As Integer, Ativos As Boolean, AnoLetivo As Integer) As List(Of Manual)
        Dim lstRet As New List(Of Manual)

        ' The Ativo condition is the one clause that is always present, so it opens the WHERE, and
        ' the other conditions are chained after it with and.
        Dim strWhere As String = DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo & "=@Ativos "
        Dim strWhereFk As String = ""
        ' Only a positive FKAno narrows the rows by Fk_AnoEscolar. The FKAno parameter is still
        ' passed to the query below even when this clause is absent.
        If FKAno > 0 Then
            strWhereFk = " and " & DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar & " = @FKAno "
        End If
        ' Selects the catalogue fields of ManualEscolar, the per-year fields of
        ' ManualEscolarAnoLetivo and the level name Designacao. Because both joins are inner
        ' joins, a textbook with no year row is left out, and so is a year row whose level has no
        ' NomeAnoEscolar entry.
        Dim strQuery As String = DALIDENT.DB.Select(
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
                DALIDENT.NomeAnoEscolar.Columns.Designacao,
                DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar,
                DALIDENT.ManualEscolarAnoLetivo.Columns.Preco,
                DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo).From(DALIDENT.ManualEscolar.Schema).
                InnerJoin(DALIDENT.ManualEscolarAnoLetivo.Fk_ManualEscolarColumn, DALIDENT.ManualEscolar.Pk_ManualEscolarColumn).
                InnerJoin(DALIDENT.NomeAnoEscolar.Pk_NomeAnoEscolarColumn, DALIDENT.ManualEscolarAnoLetivo.Fk_AnoEscolarColumn).BuildSqlStatement
        ' The order of these appends matters: the WHERE comes first, the optional level filter and
        ' the year filter follow joined by and, and ORDER BY must be last.
        strQuery = strQuery & "WHERE (" & strWhere & ")"
        strQuery = strQuery & strWhereFk
        strQuery = strQuery & " and " & DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo & "=@AnoLetivo "
        strQuery = strQuery & " ORDER BY " & DALIDENT.ManualEscolar.Columns.Titulo & " asc, " & DALIDENT.ManualEscolar.Columns.Disciplina & " asc"

        ' Values travel as named parameters, so only DALIDENT column names, never caller input,
        ' are concatenated into the SQL text.
        Dim dt As DataTable = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.Ident, strQuery, SQL.Parameter("Ativos", Ativos), SQL.Parameter("FKAno", FKAno), SQL.Parameter("AnoLetivo", AnoLetivo))
        ' UnNullify is applied to the whole table before any row is read. Each Try then supplies a
        ' fallback of the field's type: 0, 0.0, an empty string or False.
        dt.UnNullify()
        For Each dr As DataRow In dt.Rows
            ' The arguments are positional and must follow the Manual constructor's parameter
            ' order. EstaDisponivel, Pk_ManualEscolarAnoLetivo, Profissional and Recorrente are
            ' passed in a different order from the SELECT list, which is harmless because each
            ' value is read by column name.
            Dim ct As New Manual(dr.Try(DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar, 0), dr.Try(DALIDENT.ManualEscolar.Columns.Titulo, ""),
                             dr.Try(DALIDENT.ManualEscolar.Columns.Editora, ""), dr.Try(DALIDENT.ManualEscolar.Columns.Isbn, ""),
                             dr.Try(DALIDENT.ManualEscolar.Columns.Autores, ""), dr.Try(DALIDENT.ManualEscolar.Columns.Codigo, ""),
                             dr.Try(DALIDENT.ManualEscolar.Columns.PrecoReferencia, 0.0), dr.Try(DALIDENT.ManualEscolar.Columns.Disciplina, ""),
                                 dr.Try(DALIDENT.ManualEscolar.Columns.Fk_AnoEscolarRefer, 0),
                             dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento, 0), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo, 0),
                                dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.UnidadesIniciais, 0), dr.Try(DALIDENT.ManualEscolar.Columns.EstaDisponivel, False),
                                dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo, 0), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Profissional, False),
                                dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Recorrente, False), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar, 0),
                                    dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Preco, 0.0), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo, False))
            ' DescAno is assigned after construction because the level name is not passed to the
            ' constructor. This Try is given no fallback value.
            ct.DescAno = dr.Try(DALIDENT.NomeAnoEscolar.Columns.Designacao)


            lstRet.Add(ct)
        Next
        Return lstRet

    End Function


    ''' <summary>
    ''' Runs the same query as the overload above but without the Ativo filter, so active and
    ''' inactive rows are both returned for the given school year.
    ''' </summary>
    Public Function GetManuaisEscolares(FKAno As Integer, AnoLetivo As Integer) As List(Of Manual)
        Dim lstRet As New List(Of Manual)

        ' The 1=1 placeholder gives the later " and AnoLectivo" clause a WHERE to attach to. FKAno
        ' = 0 gives "where 1=1 and AnoLectivo=@AnoLetivo", while FKAno = 5 gives "where
        ' Fk_AnoEscolar = @FKAno and AnoLectivo=@AnoLetivo".
        Dim strWhereFk As String = " where 1=1 "
        If FKAno > 0 Then
            strWhereFk = " where " & DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar & " = @FKAno "
        End If
        Dim strQuery As String = DALIDENT.DB.Select(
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
                DALIDENT.NomeAnoEscolar.Columns.Designacao,
                DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar,
                DALIDENT.ManualEscolarAnoLetivo.Columns.Preco,
                DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo).From(DALIDENT.ManualEscolar.Schema).
                InnerJoin(DALIDENT.ManualEscolarAnoLetivo.Fk_ManualEscolarColumn, DALIDENT.ManualEscolar.Pk_ManualEscolarColumn).
                InnerJoin(DALIDENT.NomeAnoEscolar.Pk_NomeAnoEscolarColumn, DALIDENT.ManualEscolarAnoLetivo.Fk_AnoEscolarColumn).BuildSqlStatement
        strQuery = strQuery & strWhereFk
        strQuery = strQuery & " and " & DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo & "=@AnoLetivo "
        strQuery = strQuery & " ORDER BY " & DALIDENT.ManualEscolar.Columns.Titulo & " asc, " & DALIDENT.ManualEscolar.Columns.Disciplina & " asc"

        ' No Ativos parameter is passed here because no clause in this query refers to it.
        Dim dt As DataTable = InovarMais.Core.SQL.Q(InovarMais.Core.Shared.BdItem.Ident, strQuery, SQL.Parameter("FKAno", FKAno), SQL.Parameter("AnoLetivo", AnoLetivo))
        dt.UnNullify()
        For Each dr As DataRow In dt.Rows
            ' The row mapping is identical to the other overload, so a change to the Manual
            ' constructor's arguments belongs in both.
            Dim ct As New Manual(dr.Try(DALIDENT.ManualEscolar.Columns.Pk_ManualEscolar, 0), dr.Try(DALIDENT.ManualEscolar.Columns.Titulo, ""),
                             dr.Try(DALIDENT.ManualEscolar.Columns.Editora, ""), dr.Try(DALIDENT.ManualEscolar.Columns.Isbn, ""),
                             dr.Try(DALIDENT.ManualEscolar.Columns.Autores, ""), dr.Try(DALIDENT.ManualEscolar.Columns.Codigo, ""),
                             dr.Try(DALIDENT.ManualEscolar.Columns.PrecoReferencia, 0.0), dr.Try(DALIDENT.ManualEscolar.Columns.Disciplina, ""),
                                dr.Try(DALIDENT.ManualEscolar.Columns.Fk_AnoEscolarRefer, 0),
                             dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_EscolaAgrupamento, 0), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.AnoLectivo, 0),
                            dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.UnidadesIniciais, 0), dr.Try(DALIDENT.ManualEscolar.Columns.EstaDisponivel, False),
                            dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Pk_ManualEscolarAnoLetivo, 0), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Profissional, False),
                                dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Recorrente, False), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Fk_AnoEscolar, 0),
                                    dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Preco, 0.0), dr.Try(DALIDENT.ManualEscolarAnoLetivo.Columns.Ativo, False))
            ct.DescAno = dr.Try(DALIDENT.NomeAnoEscolar.Columns.Designacao)

            lstRet.Add(ct)
        Next
        Return lstRet


    End Function
    ''' <summary>
    ''' Returns every textbook line of one candidatura from the SASE database, each paired with its
    ''' full Manual from the Ident database. A candidatura with no rows yields an empty list without
    ''' querying Ident.
    ''' </summary>
    Public Function GetManuaisAlunoPelaCandidatura(idcandidatura As Integer) As List(Of ManuaisAlunos)
        Dim lstretorno As New List(Of ManuaisAlunos)

        ' Fk_Candidatura is not selected because the caller's idcandidatura is reused for every
        ' built object.
        Dim dt As DataTable = DALSASE.DB.Select(DALSASE.ManualEscolarAluno.Columns.Pk_ManualEscolarAluno,
                                   DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo,
                                   DALSASE.ManualEscolarAluno.Columns.Data,
                                   DALSASE.ManualEscolarAluno.Columns.Turma,
                                   DALSASE.ManualEscolarAluno.Columns.Fk_Estado,
                                   DALSASE.ManualEscolarAluno.Columns.Valor,
                                   DALSASE.ManualEscolarAluno.Columns.Subsidio,
                                   DALSASE.ManualEscolarAluno.Columns.Devolucao,
                                   DALSASE.ManualEscolarAluno.Columns.NRegisto, DALSASE.ManualEscolarAluno.Columns.Bolsa).From(DALSASE.ManualEscolarAluno.Schema).
                                   Where(DALSASE.ManualEscolarAluno.Columns.Fk_Candidatura).IsEqualTo(idcandidatura).ExecuteDataSet.Tables(0)

        dt.UnNullify

        If dt.Rows.Count > 0 Then
            ' Distinct ids let the textbooks be fetched in a single call instead of one query per
            ' row. For example, rows pointing to ids 4, 4 and 9 request only 4 and 9.
            Dim candmanuais As List(Of Integer) = dt.Select.Distinct(DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo).ToList
            Dim manuaisescolares As List(Of Manual) = GetManuaisEscolares(candmanuais)
            For Each drd As DataRow In dt.Rows
                Dim idmanualanoletivo As Integer = drd.Try(DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo, 0)

                ' Matching is by ID_ManualEscolarAnoLetivo, using a linear search over the fetched
                ' list for each row.
                Dim mm As Manual = manuaisescolares.Find(Function(p) p.ID_ManualEscolarAnoLetivo = idmanualanoletivo)
                ' When the referenced textbook-year is not among the fetched manuals, a
                ' placeholder Manual with empty and zero values stands in. This keeps the student
                ' row in the result instead of dropping it or leaving its Manual null.
                If mm Is Nothing Then mm = New Manual(0, "", "", "", "", "", 0, "", 0, 0, 0, 0, True, 0, False, False, 0, 0, True)
                ' The textbook-year id passed is taken from mm rather than from the row, so for a
                ' placeholder it is whatever the placeholder holds. Data and Devolucao fall back
                ' to a fixed sentinel date when the row gives no usable value.
                lstretorno.Add(New ManuaisAlunos(drd.Try(DALSASE.ManualEscolarAluno.Columns.Pk_ManualEscolarAluno, 0), drd.Try(DALSASE.ManualEscolarAluno.Columns.NRegisto, 0),
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Data, #1900-01-01#), mm,
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Turma, ""), drd.Try(DALSASE.ManualEscolarAluno.Columns.Fk_Estado, 0),
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Valor, 0.0), drd.Try(DALSASE.ManualEscolarAluno.Columns.Subsidio, False),
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Devolucao, #1900-01-01#), idcandidatura, mm.ID_ManualEscolarAnoLetivo, drd.Try(DALSASE.ManualEscolarAluno.Columns.Bolsa, False)))
            Next
        End If


        Return lstretorno
    End Function

    ''' <summary>
    ''' Lists the ids of candidaturas in the given school year that have at least one textbook row.
    ''' Duplicates are removed both by the SQL DISTINCT and by Distinct on the table.
    ''' </summary>
    Public Function GetCandidaturasAseComManuais(AnoLetivo As Integer) As List(Of Integer)
        Dim lstretorno As New List(Of Integer)

        ' The Candidatura join serves only to filter by Candidatura.AnoLectivo; no Candidatura
        ' column is selected.
        Dim dt As DataTable = DALSASE.DB.Select("DISTINCT " & DALSASE.ManualEscolarAluno.Columns.Fk_Candidatura).From(DALSASE.ManualEscolarAluno.Schema).
                                   InnerJoin(DALSASE.Candidatura.Pk_CandidaturaColumn, DALSASE.ManualEscolarAluno.Fk_CandidaturaColumn).
                                   Where(DALSASE.Candidatura.Columns.AnoLectivo).IsEqualTo(AnoLetivo).ExecuteDataSet.Tables(0)
        ' The column is named here by a literal string rather than the DALSASE column constant, so
        ' it must match the name the DISTINCT select returns. This assignment replaces the empty
        ' list created above.
        lstretorno = dt.Distinct("Fk_Candidatura").ToList

        Return lstretorno
    End Function
    ''' <summary>
    ''' Returns the textbook lines of every candidatura in a school year. Each line carries its
    ''' Manual and the candidatura's class, level and student ids.
    ''' </summary>
    Public Function GetManuaisAlunos(AnoLetivo As Integer) As List(Of ManuaisAlunos)
        Dim lstretorno As New List(Of ManuaisAlunos)

        ' Unlike the per-candidatura query, this one joins Candidatura to pick up Fk_Turma, Fk_Ano
        ' and Fk_Aluno. It also selects Fk_Candidatura, since the rows span many candidaturas.
        Dim dt As DataTable = DALSASE.DB.Select(DALSASE.ManualEscolarAluno.Columns.Pk_ManualEscolarAluno,
                                   DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo,
                                   DALSASE.ManualEscolarAluno.Columns.Data,
                                   DALSASE.ManualEscolarAluno.Columns.Turma,
                                   DALSASE.ManualEscolarAluno.Columns.Fk_Estado,
                                   DALSASE.ManualEscolarAluno.Columns.Valor,
                                   DALSASE.ManualEscolarAluno.Columns.Subsidio,
                                   DALSASE.ManualEscolarAluno.Columns.Devolucao,
                                   DALSASE.ManualEscolarAluno.Columns.NRegisto, DALSASE.Candidatura.Columns.Fk_Turma, DALSASE.Candidatura.Columns.Fk_Ano, DALSASE.Candidatura.Columns.Fk_Aluno,
                                   DALSASE.ManualEscolarAluno.Columns.Fk_Candidatura, DALSASE.ManualEscolarAluno.Columns.Bolsa).From(DALSASE.ManualEscolarAluno.Schema).
                                   InnerJoin(DALSASE.Candidatura.Pk_CandidaturaColumn, DALSASE.ManualEscolarAluno.Fk_CandidaturaColumn).
                                   Where(DALSASE.Candidatura.Columns.AnoLectivo).IsEqualTo(AnoLetivo).ExecuteDataSet.Tables(0)

        dt.UnNullify

        If dt.Rows.Count > 0 Then
            ' Uses the same batching as GetManuaisAlunoPelaCandidatura, with one textbook fetch
            ' for the distinct ids across the whole year.
            Dim candmanuais As List(Of Integer) = dt.Select.Distinct(DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo).ToList
            Dim manuaisescolares As List(Of Manual) = GetManuaisEscolares(candmanuais)
            For Each drd As DataRow In dt.Rows
                Dim idmanualanoletivo As Integer = drd.Try(DALSASE.ManualEscolarAluno.Columns.Fk_ManualEscolarAnoLetivo, 0)

                Dim mm As Manual = manuaisescolares.Find(Function(p) p.ID_ManualEscolarAnoLetivo = idmanualanoletivo)
                ' Unmatched rows get a placeholder Manual here too, so the year listing keeps
                ' every ManualEscolarAluno row.
                If mm Is Nothing Then mm = New Manual(0, "", "", "", "", "", 0, "", 0, 0, 0, 0, True, 0, False, False, 0, 0, True)
                ' The candidatura id comes from each row here rather than from a parameter. The
                ' remaining argument order matches the per-candidatura method.
                Dim mala As New ManuaisAlunos(drd.Try(DALSASE.ManualEscolarAluno.Columns.Pk_ManualEscolarAluno, 0), drd.Try(DALSASE.ManualEscolarAluno.Columns.NRegisto, 0),
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Data, #1900-01-01#), mm,
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Turma, ""), drd.Try(DALSASE.ManualEscolarAluno.Columns.Fk_Estado, 0),
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Valor, 0.0), drd.Try(DALSASE.ManualEscolarAluno.Columns.Subsidio, False),
                                                 drd.Try(DALSASE.ManualEscolarAluno.Columns.Devolucao, #1900-01-01#), drd.Try(DALSASE.ManualEscolarAluno.Columns.Fk_Candidatura, 0), mm.ID_ManualEscolarAnoLetivo, drd.Try(DALSASE.ManualEscolarAluno.Columns.Bolsa, False))

                ' These Candidatura fields are not passed to the constructor, so they are set on
                ' the built object afterwards, falling back to 0 when the row gives no usable
                ' value.
                mala.FK_Turma = drd.Try(DALSASE.Candidatura.Columns.Fk_Turma, 0)
                mala.FK_Ano = drd.Try(DALSASE.Candidatura.Columns.Fk_Ano, 0)
                mala.FK_Aluno = drd.Try(DALSASE.Candidatura.Columns.Fk_Aluno, 0)
                lstretorno.Add(mala)
            Next
        End If

        Return lstretorno
    End Function


End Class

End Namespace
