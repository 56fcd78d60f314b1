Namespace Models
''' <summary>
''' A stock register of a textbook record: TipoMov is "Entrada" or "Saida".
''' </summary>
Public Class RegEntradaSaidaMan
    Public Property PK_RegistoManual As Integer
    Public Property Data As Date
    Public Property Quant As Integer
    Public Property TipoMov As String
    Public Property FK_ManualEscolarAnoLetivo As Integer

    Sub New(ByVal data As Date, ByVal quant As Integer, ByVal tipomov As String, ByVal fk_manualescolaranoletivo As Integer)
        Me.Data = data
        Me.Quant = quant
        Me.TipoMov = tipomov
        Me.FK_ManualEscolarAnoLetivo = fk_manualescolaranoletivo
    End Sub
End Class

End Namespace
