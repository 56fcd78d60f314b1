' Holds one student's link to a school manual for a school year: when it was handed out (Data),
' when it came back (Devolucao), its state, value, subsidy and grant flags, and the key of the
' manual-per-year record. Instances are filled through one of two constructors. MovimentosManuais
' filters lists of them by FK_ManualEscolarAnoLetivo and by whether Data or Devolucao differ from
' a 1900-01-01 placeholder.
Namespace Models
Public Class ManuaisAlunos
    Public Property IdManualAluno As Integer
    Public Property NRegisto As Integer
    Public Property Data As Date
    Public Property Manual As Manual
    Public Property Turma As String
    Public Property IdEstado As Integer
    Public Property Valor As Double
    Public Property Subsidio As Boolean
    Public Property Devolucao As Date
    Public Property IdCandidatura As Integer
    ''' <summary>
    ''' Matched against the manual's ID_ManualEscolarAnoLetivo when building movements; both
    ''' constructors set it from idManualEscolarAnoLetivo.
    ''' </summary>
    Public Property FK_ManualEscolarAnoLetivo As Integer
    ''' <summary>
    ''' Neither constructor sets FK_Aluno, FK_Turma or FK_Ano, so they stay 0 unless assigned
    ''' afterwards; DevMovimentos uses FK_Aluno for name lookup and for matching returns.
    ''' </summary>
    Public Property FK_Aluno As Integer
    Public Property FK_Turma As Integer
    Public Property FK_Ano As Integer
    Public Property Bolsa As Boolean

    Sub New(ByVal idmanualaluno As Integer, ByVal nregisto As Integer, ByVal data As Date, ByVal manual As Manual, ByVal turma As String, ByVal idestado As Integer, ByVal valor As Double, ByVal subsidio As Boolean, ByVal devolucao As Date, ByVal idcandidatura As Integer, ByVal idManualEscolarAnoLetivo As Integer, ByRef Bolsa As Boolean)
        Me.IdManualAluno = idmanualaluno
        Me.NRegisto = nregisto
        Me.Data = data
        Me.Manual = manual
        Me.Turma = turma
        Me.IdEstado = idestado
        Me.Valor = valor
        Me.Subsidio = subsidio
        Me.Devolucao = devolucao
        Me.IdCandidatura = idcandidatura
        Me.FK_ManualEscolarAnoLetivo = idManualEscolarAnoLetivo
        Me.Bolsa = Bolsa

    End Sub
    ''' <summary>
    ''' Shorter form: Turma, IdEstado, Valor, Subsidio, IdCandidatura and Bolsa are not parameters
    ''' here, so they keep their type defaults (Nothing, 0, False).
    ''' </summary>
    Sub New(ByVal idmanualaluno As Integer, ByVal nregisto As Integer, ByVal data As Date, ByVal manual As Manual, ByVal devolucao As Date, ByVal idManualEscolarAnoLetivo As Integer)
        Me.IdManualAluno = idmanualaluno
        Me.NRegisto = nregisto
        Me.Data = data
        Me.Manual = manual
        Me.Turma = Turma
        Me.IdEstado = IdEstado
        Me.Valor = Valor
        Me.Subsidio = Subsidio
        Me.Devolucao = devolucao
        Me.IdCandidatura = IdCandidatura
        Me.FK_ManualEscolarAnoLetivo = idManualEscolarAnoLetivo

    End Sub
End Class

End Namespace
