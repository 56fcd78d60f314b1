Namespace Models
''' <summary>
''' A state a pupil's textbook can be in (e.g. "Novo"). IdEstado 0 means not saved yet.
''' </summary>
Public Class EstadoManuais
    Public Property IdEstado As Integer
    Public Property Descricao As String
    Public Property Activo As Boolean

    Sub New(ByVal idestado As Integer, ByVal descricao As String, ByVal activo As Boolean)
        Me.IdEstado = idestado
        Me.Descricao = descricao
        Me.Activo = activo
    End Sub
End Class

End Namespace
