Namespace Models
''' <summary>
''' Pupil data holder with a key, a name and a number, and no behaviour.
''' </summary>
Public Class DadosAluno
    Public Property Pk_Aluno As Integer
    Public Property Nome As String
    Public Property NumeroProcessoInt As Integer
End Class

End Namespace
