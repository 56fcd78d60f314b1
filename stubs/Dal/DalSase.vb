' Stand-in for the generated data layer InovarDal.DALSASE (applications, pupils' textbooks, stock
' registers, distribution rules, textbook states and the textbook log): the tables of PostgreSQL
' schema dalsase, on the SubSonic engine.
Imports SubSonic

Namespace InovarDal.DALSASE
    Public Class DB
        Inherits DataService
    End Class

    Public Class Candidatura
        Inherits ActiveRecord(Of Candidatura)
        Public Shared ReadOnly Schema As New TableSchema("dalsase.Candidatura", Columns.Pk_Candidatura)
        Public Shared ReadOnly Pk_CandidaturaColumn As New TableColumn(Schema, Columns.Pk_Candidatura)
        Public Class Columns
            Public Const Pk_Candidatura As String = "Pk_Candidatura"
            Public Const Fk_Aluno As String = "Fk_Aluno"
            Public Const Fk_Turma As String = "Fk_Turma"
            Public Const NomeTurma As String = "NomeTurma"
            Public Const Fk_Ano As String = "Fk_Ano"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_Escola As String = "Fk_Escola"
            Public Const Fk_Escalao As String = "Fk_Escalao"
            Public Const Fk_Matricula As String = "Fk_Matricula"
            Public Const MatriculaInovarAlunos As String = "MatriculaInovarAlunos"
            Public Const MatriculaInovarProfissional As String = "MatriculaInovarProfissional"
            Public Const Repetente As String = "Repetente"
            Public Const SemLivros As String = "SemLivros"
            Public Const EmprestimoLivros As String = "EmprestimoLivros"
            Public Const AlteradoPor As String = "AlteradoPor"
        End Class
        Public Sub New(ByVal key As Object)
            MyBase.New(key)
        End Sub
        Public Property Pk_Candidatura As Integer
        Public Property EmprestimoLivros As Boolean
        Public Property AlteradoPor As String
    End Class

    Public Class ManualEscolarAluno
        Inherits ActiveRecord(Of ManualEscolarAluno)
        Public Shared ReadOnly Schema As New TableSchema("dalsase.ManualEscolarAluno", Columns.Pk_ManualEscolarAluno)
        Public Shared ReadOnly Fk_CandidaturaColumn As New TableColumn(Schema, Columns.Fk_Candidatura)
        Public Class Columns
            Public Const Pk_ManualEscolarAluno As String = "Pk_ManualEscolarAluno"
            Public Const Fk_Candidatura As String = "Fk_Candidatura"
            Public Const Fk_ManualEscolarAnoLetivo As String = "Fk_ManualEscolarAnoLetivo"
            Public Const NRegisto As String = "NRegisto"
            Public Const Data As String = "Data"
            Public Const Devolucao As String = "Devolucao"
            Public Const Turma As String = "Turma"
            Public Const Fk_Estado As String = "Fk_Estado"
            Public Const Valor As String = "Valor"
            Public Const Subsidio As String = "Subsidio"
            Public Const Bolsa As String = "Bolsa"
            Public Const AlteradoPor As String = "AlteradoPor"
        End Class
        Public Sub New(ByVal key As Object)
            MyBase.New(key)
        End Sub
        Public Property Pk_ManualEscolarAluno As Integer
        Public Property Fk_Candidatura As Integer
        Public Property Fk_ManualEscolarAnoLetivo As Integer
        Public Property NRegisto As Integer
        Public Property Data As Date
        Public Property Devolucao As Date
        Public Property Turma As String
        Public Property Fk_Estado As Integer
        Public Property Valor As Decimal
        Public Property Subsidio As Boolean
        Public Property Bolsa As Boolean
        Public Property AlteradoPor As String
    End Class

    Public Class RegistoManualEntradaSaida
        Inherits ActiveRecord(Of RegistoManualEntradaSaida)
        Public Shared ReadOnly Schema As New TableSchema("dalsase.RegistoManualEntradaSaida", Columns.Pk_RegistoManualEntradaSaida)
        Public Class Columns
            Public Const Pk_RegistoManualEntradaSaida As String = "Pk_RegistoManualEntradaSaida"
            Public Const Fk_ManualEscolarAnoLetivo As String = "Fk_ManualEscolarAnoLetivo"
            Public Const DataMovimento As String = "DataMovimento"
            Public Const TipoMovimento As String = "TipoMovimento"
            Public Const Quantidade As String = "Quantidade"
        End Class
        Public Sub New()
        End Sub
        Public Property Pk_RegistoManualEntradaSaida As Integer
        Public Property Fk_ManualEscolarAnoLetivo As Integer
        Public Property DataMovimento As Date
        Public Property TipoMovimento As String
        Public Property Quantidade As Integer
    End Class

    Public Class DistribuicaoManuaisPorEscalo
        Inherits ActiveRecord(Of DistribuicaoManuaisPorEscalo)
        Public Shared ReadOnly Schema As New TableSchema("dalsase.DistribuicaoManuaisPorEscalo", Columns.Pk_DistribuicaoManuaisPorEscaloes)
        Public Class Columns
            Public Const Pk_DistribuicaoManuaisPorEscaloes As String = "Pk_DistribuicaoManuaisPorEscaloes"
            Public Const Fk_Manual As String = "Fk_Manual"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const EscalaoA As String = "EscalaoA"
            Public Const EscalaoB As String = "EscalaoB"
            Public Const EscalaoPOPHA As String = "EscalaoPOPHA"
            Public Const EscalaoPOPHB As String = "EscalaoPOPHB"
        End Class
        Public Sub New(ByVal key As Object)
            MyBase.New(key)
        End Sub
        Public Property Pk_DistribuicaoManuaisPorEscaloes As Integer
        Public Property Fk_Manual As Integer
        Public Property AnoLectivo As Integer
        Public Property EscalaoA As Boolean
        Public Property EscalaoB As Boolean
        Public Property EscalaoPOPHA As Boolean
        Public Property EscalaoPOPHB As Boolean
    End Class

    ''' <summary>
    ''' This collection only holds records added to it and saves them one by one through BatchSave.
    ''' It has no Load, no filtering and no ordering, which a SubSonic 2 generated collection
    ''' offers.
    ''' </summary>
    Public Class DistribuicaoManuaisPorEscaloCollection
        Inherits ActiveList(Of DistribuicaoManuaisPorEscalo)
    End Class

    Public Class EstadoManual
        Inherits ActiveRecord(Of EstadoManual)
        Public Shared ReadOnly Schema As New TableSchema("dalsase.EstadoManual", Columns.Pk_EstadoManual)
        Public Class Columns
            Public Const Pk_EstadoManual As String = "Pk_EstadoManual"
            Public Const Descricao As String = "Descricao"
            Public Const Activo As String = "Activo"
        End Class
        Public Sub New(ByVal key As Object)
            MyBase.New(key)
        End Sub
        Public Sub New(ByVal column As String, ByVal value As Object)
            MyBase.New(column, value)
        End Sub
        Public Property Pk_EstadoManual As Integer
        Public Property Descricao As String
        Public Property Activo As Boolean
    End Class

    Public Class LogManuaisEscolares
        Inherits ActiveRecord(Of LogManuaisEscolares)
        Public Shared ReadOnly Schema As New TableSchema("dalsase.LogManuaisEscolares", Columns.Pk_LogManuaisEscolares)
        Public Class Columns
            Public Const Pk_LogManuaisEscolares As String = "Pk_LogManuaisEscolares"
            Public Const DataRegisto As String = "DataRegisto"
            Public Const Programa As String = "Programa"
            Public Const Titulo As String = "Titulo"
            Public Const Cabecalho As String = "Cabecalho"
            Public Const Detalhes As String = "Detalhes"
            Public Const TargetId As String = "TargetId"
            Public Const NomeFicheiro As String = "NomeFicheiro"
            Public Const Ficheiro As String = "Ficheiro"
            Public Const AnoEconomico As String = "AnoEconomico"
            Public Const AnoLetivo As String = "AnoLetivo"
            Public Const Ip As String = "Ip"
            Public Const Utilizador As String = "Utilizador"
        End Class
        Public Sub New()
        End Sub
        Public Property Pk_LogManuaisEscolares As Integer
        Public Property DataRegisto As Date
        Public Property Programa As Integer
        Public Property Titulo As String
        Public Property Cabecalho As String
        Public Property Detalhes As String
        Public Property TargetId As Integer
        Public Property NomeFicheiro As String
        Public Property Ficheiro As Byte()
        Public Property AnoEconomico As Integer
        Public Property AnoLetivo As Integer
        Public Property Ip As String
        Public Property Utilizador As String
    End Class
End Namespace
