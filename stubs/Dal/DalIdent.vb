' Stand-in for the generated data layer InovarDal.DALIDENT (pupils, textbook catalogue and year
' offerings, grades, schools): the tables of PostgreSQL schema dalident, on the SubSonic engine.
Imports SubSonic

Namespace InovarDal.DALIDENT
    Public Class DB
        Inherits DataService
    End Class

    ''' <summary>
    ''' IdentAluno has only its table name and three column names here, with no ActiveRecord base
    ''' and no properties. In this stub it can only name its table and columns in queries, while a
    ''' SubSonic-generated table class is also an ActiveRecord that loads and saves its rows.
    ''' NomeAnoEscolar and EscolaAgrupamento below are built the same way.
    ''' </summary>
    Public Class IdentAluno
        Public Shared ReadOnly Schema As New TableSchema("dalident.IdentAluno", Columns.Pk_IdentAluno)
        Public Class Columns
            Public Const Pk_IdentAluno As String = "Pk_IdentAluno"
            Public Const Nome As String = "Nome"
            Public Const NumeroProcesso As String = "NumeroProcesso"
        End Class
    End Class

    Public Class ManualEscolar
        Inherits ActiveRecord(Of ManualEscolar)
        Public Shared ReadOnly Schema As New TableSchema("dalident.ManualEscolar", Columns.Pk_ManualEscolar)
        Public Shared ReadOnly Pk_ManualEscolarColumn As New TableColumn(Schema, Columns.Pk_ManualEscolar)
        Public Class Columns
            Public Const Pk_ManualEscolar As String = "Pk_ManualEscolar"
            Public Const Titulo As String = "Titulo"
            Public Const Editora As String = "Editora"
            Public Const Isbn As String = "Isbn"
            Public Const Autores As String = "Autores"
            Public Const Codigo As String = "Codigo"
            Public Const PrecoReferencia As String = "PrecoReferencia"
            Public Const Disciplina As String = "Disciplina"
            Public Const Fk_AnoEscolarRefer As String = "Fk_AnoEscolarRefer"
            Public Const EstaDisponivel As String = "EstaDisponivel"
            Public Const AlteradoPor As String = "AlteradoPor"
        End Class
        Public Sub New(ByVal key As Object)
            MyBase.New(key)
        End Sub
        Public Property Pk_ManualEscolar As Integer
        Public Property Titulo As String
        Public Property Editora As String
        Public Property Isbn As String
        Public Property Autores As String
        Public Property Codigo As String
        Public Property PrecoReferencia As Decimal
        Public Property Disciplina As String
        Public Property Fk_AnoEscolarRefer As Integer
        Public Property EstaDisponivel As Boolean
        Public Property AlteradoPor As String
    End Class

    Public Class ManualEscolarAnoLetivo
        Inherits ActiveRecord(Of ManualEscolarAnoLetivo)
        Public Shared ReadOnly Schema As New TableSchema("dalident.ManualEscolarAnoLetivo", Columns.Pk_ManualEscolarAnoLetivo)
        Public Shared ReadOnly Fk_ManualEscolarColumn As New TableColumn(Schema, Columns.Fk_ManualEscolar)
        Public Shared ReadOnly Fk_AnoEscolarColumn As New TableColumn(Schema, Columns.Fk_AnoEscolar)
        Public Class Columns
            Public Const Pk_ManualEscolarAnoLetivo As String = "Pk_ManualEscolarAnoLetivo"
            Public Const Fk_ManualEscolar As String = "Fk_ManualEscolar"
            Public Const Fk_EscolaAgrupamento As String = "Fk_EscolaAgrupamento"
            Public Const AnoLectivo As String = "AnoLectivo"
            Public Const Fk_AnoEscolar As String = "Fk_AnoEscolar"
            Public Const Profissional As String = "Profissional"
            Public Const Recorrente As String = "Recorrente"
            Public Const UnidadesIniciais As String = "UnidadesIniciais"
            Public Const Preco As String = "Preco"
            Public Const Ativo As String = "Ativo"
            Public Const AlteradoPor As String = "AlteradoPor"
        End Class
        Public Sub New(ByVal key As Object)
            MyBase.New(key)
        End Sub
        Public Property Pk_ManualEscolarAnoLetivo As Integer
        Public Property Fk_ManualEscolar As Integer
        Public Property Fk_EscolaAgrupamento As Integer
        Public Property AnoLectivo As Integer
        Public Property Fk_AnoEscolar As Integer
        Public Property Profissional As Boolean
        Public Property Recorrente As Boolean
        Public Property UnidadesIniciais As Integer
        Public Property Preco As Decimal
        Public Property Ativo As Boolean
        Public Property AlteradoPor As String
    End Class

    Public Class NomeAnoEscolar
        Public Shared ReadOnly Schema As New TableSchema("dalident.NomeAnoEscolar", Columns.Pk_NomeAnoEscolar)
        Public Shared ReadOnly Pk_NomeAnoEscolarColumn As New TableColumn(Schema, Columns.Pk_NomeAnoEscolar)
        Public Class Columns
            Public Const Pk_NomeAnoEscolar As String = "Pk_NomeAnoEscolar"
            Public Const Designacao As String = "Designacao"
        End Class
    End Class

    Public Class EscolaAgrupamento
        Public Shared ReadOnly Schema As New TableSchema("dalident.EscolaAgrupamento", Columns.Pk_EscolaAgrupamento)
        Public Class Columns
            Public Const Pk_EscolaAgrupamento As String = "Pk_EscolaAgrupamento"
            Public Const Nome As String = "Nome"
            Public Const Ativa As String = "Ativa"
        End Class
    End Class
End Namespace
