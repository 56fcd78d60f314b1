' Builds a per-date movement history for one school manual by merging student hand-outs, student
' returns and manual entry/exit register lines. The constructor loads every student-manual record
' and every register line once through ManuaisGeral. DevMovimentos then filters these snapshots by
' the manual's year key, so data changed after construction is not seen. Dates equal to 1900-01-01
' mark an unset hand-out or return date.
Imports System.Web.HttpContext
Imports ManuaisEscolares.Services
Imports InovarMais.Core.Extensions.Collections

Namespace Models
Public Class MovimentosManuais

    Dim ManuaisAl As List(Of ManuaisAlunos)
    Dim ListaRegMan As List(Of RegEntradaSaidaMan)

    Public Sub New()
        Dim serv As New ManuaisGeral
        ManuaisAl = serv.GetManuaisAlunos
        ListaRegMan = serv.ListarRegEntradasSaidasMan
    End Sub


    Public Function DevMovimentos(ByVal Man As Manual) As Dictionary(Of Date, List(Of InfoManuaisStock))
        Dim serv As New ManuaisGeral
        Dim cod As List(Of Integer)
        ' Student names are fetched in one service call for the keys of all loaded records, not
        ' only this manual's.
        cod = (From x In ManuaisAl Select x.FK_ManualEscolarAnoLetivo Distinct).ToList
        Dim ListAlunos = serv.GetAlunosComEstesManuais(cod)

        Dim ListaRegMansDesteManual = ListaRegMan.FindAll(Function(x) x.FK_ManualEscolarAnoLetivo = Man.ID_ManualEscolarAnoLetivo)
        Dim ListDevsAf = ManuaisAl.FindAll(Function(x) x.FK_ManualEscolarAnoLetivo = Man.ID_ManualEscolarAnoLetivo)
        Dim DataDef As New Date(1900, 1, 1)
        ' A record with both dates set lands in both lists, giving one hand-out item and one
        ' return item, usually under different date keys.
        Dim ListDevsDsDesteManual_Entrada = ListDevsAf.FindAll(Function(x) x.Data <> DataDef)
        Dim ListDevsDsDesteManual_Saida = ListDevsAf.FindAll(Function(x) x.Devolucao <> DataDef)

        Dim DevsDic As New Dictionary(Of Date, List(Of InfoManuaisStock))

        For Each dev In ListDevsDsDesteManual_Entrada
            ' Try is given the student key and an empty string as the fallback for the displayed
            ' name.
            Dim NomeAOuDescricao As String = ListAlunos.Try(dev.FK_Aluno, "")
            Dim DetDev = New InfoManuaisStock(dev.IdManualAluno, dev.IdCandidatura,
                                              dev.FK_Aluno, NomeAOuDescricao, dev.Data, 0, 1, -1, DataDef)

            If Not DevsDic.ContainsKey(dev.Data) Then
                DevsDic.Add(dev.Data, New List(Of InfoManuaisStock))
                DevsDic.Item(dev.Data).Add(DetDev)
            Else
                DevsDic.Item(dev.Data).Add(DetDev)
            End If
        Next

        For Each dev In ListDevsDsDesteManual_Saida

            Dim NomeAOuDescricao As String = ListAlunos.Try(dev.FK_Aluno, "")
            Dim DetDev = New InfoManuaisStock(dev.IdManualAluno, dev.IdCandidatura,
                                              dev.FK_Aluno, NomeAOuDescricao, DataDef, 1, 0, 1, dev.Devolucao)

            If Not DevsDic.ContainsKey(dev.Devolucao) Then
                DevsDic.Add(dev.Devolucao, New List(Of InfoManuaisStock))
                DevsDic.Item(dev.Devolucao).Add(DetDev)
            Else
                ' A second return by the same student on the same date, or a return on the day of
                ' that student's hand-out, raises QtEntrada on the existing item by one instead of
                ' adding a row.
                Dim afetado = DevsDic.Item(dev.Devolucao).Find(Function(x) x.idaluno = dev.FK_Aluno)
                If Not afetado Is Nothing Then
                    afetado.QtEntrada += 1
                Else
                    DevsDic.Item(dev.Devolucao).Add(DetDev)
                End If
            End If

        Next

        For Each r In ListaRegMansDesteManual
            ' Register lines whose TipoMov is neither Entrada nor Saida are still added, with zero
            ' quantities and an empty description.
            Dim InfoReg As New InfoManuaisStock(0, 0, 0, "", DataDef, 0, 0, 0, DataDef)
            If r.TipoMov = "Entrada" Then
                InfoReg.NomeAlunoOuDescricao = "Entrada Manual"
                ' Entries keep their date in Devolucao and exits in Data, the same fields used for
                ' student returns and hand-outs above.
                InfoReg.Devolucao = r.Data
                InfoReg.QtEntrada = r.Quant
            ElseIf r.TipoMov = "Saida" Then
                InfoReg.NomeAlunoOuDescricao = "Saida Manual"
                InfoReg.Data = r.Data
                InfoReg.QtSaida = r.Quant
            End If

            If Not DevsDic.ContainsKey(r.Data) Then
                DevsDic.Add(r.Data, New List(Of InfoManuaisStock))
                DevsDic.Item(r.Data).Add(InfoReg)
            Else
                DevsDic.Item(r.Data).Add(InfoReg)
            End If

        Next

        ' Entries are ordered by ascending date key before the returned dictionary is built from
        ' them.
        Return (From x In DevsDic Order By x.Key Ascending).ToDictionary(Function(x) x.Key, Function(y) y.Value)


    End Function


End Class
End Namespace
