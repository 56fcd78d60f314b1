Namespace Models
''' <summary>
''' What a log entry records: details, header, an optional attached file and the record it is about.
''' </summary>
Public Class DadosLog
    Public Property Detalhes As String
    Public Property Cabecalho As String
    Public Property NomeFicheiro As String
    Public Property Ficheiro As Byte()
    Public Property TargetId As Integer

    Sub New(ByVal detalhes As String, ByVal cabecalho As String, Optional ByVal nomeficheiro As String = "", Optional ByVal ficheiro As Byte() = Nothing)
        Me.Detalhes = detalhes
        Me.Cabecalho = cabecalho
        Me.NomeFicheiro = nomeficheiro
        Me.Ficheiro = ficheiro
    End Sub
End Class

End Namespace
