Namespace Models
''' <summary>
''' One dated stock movement of a textbook record: a pupil's loan or return, or a stock register.
''' </summary>
Public Class InfoManuaisStock
    Public Property IdManualAluno As Integer
    Public Property IdCandidatura As Integer
    Public Property idaluno As Integer
    Public Property NomeAlunoOuDescricao As String
    Public Property Data As Date
    ''' <summary>
    ''' GetQtStockManuais derives stock as the sum of QtEntrada minus QtSaida over every movement of
    ''' a record. For example, entries of 10 and 4 and an exit of 3 give a stock of 11.
    ''' </summary>
    Public Property QtEntrada As Integer
    Public Property QtSaida As Integer
    ''' <summary>
    ''' Quantidade is kept apart from the two directed counts and plays no part in the stock total
    ''' that GetQtStockManuais computes.
    ''' </summary>
    Public Property Quantidade As Integer
    Public Property Devolucao As Date

    Sub New(ByVal idmanualaluno As Integer, ByVal idcandidatura As Integer, ByVal idaluno As Integer, ByVal nomealunooudescricao As String, ByVal data As Date, ByVal qtentrada As Integer, ByVal qtsaida As Integer, ByVal quantidade As Integer, ByVal devolucao As Date)
        Me.IdManualAluno = idmanualaluno
        Me.IdCandidatura = idcandidatura
        Me.idaluno = idaluno
        Me.NomeAlunoOuDescricao = nomealunooudescricao
        Me.Data = data
        Me.QtEntrada = qtentrada
        Me.QtSaida = qtsaida
        Me.Quantidade = quantidade
        Me.Devolucao = devolucao
    End Sub
End Class

End Namespace
