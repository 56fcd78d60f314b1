' Stand-in for the classes (Turma) of two generated data layers: InovarDal.DALENSINOBASICO (regular
' teaching, PostgreSQL schema dalensinobasico) and InovarProfissionalDAL.DAL (vocational teaching,
' schema profissional), on the SubSonic engine.
Imports SubSonic

Namespace InovarDal.DALENSINOBASICO
    Public Class DB
        Inherits DataService
    End Class

    Public Class Turma
        Public Shared ReadOnly Schema As New TableSchema("dalensinobasico.Turma", Columns.Pk_Turma)
        Public Class Columns
            Public Const Pk_Turma As String = "Pk_Turma"
            Public Const Fk_Escola As String = "Fk_Escola"
        End Class
    End Class
End Namespace

Namespace InovarProfissionalDAL.DAL
    Public Class DB
        Inherits DataService
    End Class

    Public Class Turma
        Public Shared ReadOnly Schema As New TableSchema("profissional.Turma", Columns.Pk_Turma)
        Public Class Columns
            Public Const Pk_Turma As String = "Pk_Turma"
            Public Const Fk_EscolaAgrupamento As String = "Fk_EscolaAgrupamento"
        End Class
    End Class
End Namespace
