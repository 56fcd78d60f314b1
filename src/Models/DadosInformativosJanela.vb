Imports ManuaisEscolares.Services

Namespace Models
''' <summary>
''' The host's context handed to a screen: program, years, and who is working, for the logs.
''' </summary>
Public Class DadosInformativosJanela
    Public Property Prog As TipoPrograma
    Public Property AnoLetivo As Integer
    Public Property AnoEconomico As Integer
    Public Property IP As String = ""
    Public Property Username As String = ""
    Public Property TipoUtilizadorProgramaInovar As Boolean
End Class

End Namespace
