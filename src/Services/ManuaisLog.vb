Imports ManuaisEscolares.Models
Imports InovarDal

Namespace Services
''' <summary>
''' A log entry of the textbook screens: what was done (DadosLog, with an optional file), to which
''' record, in which program and years, by whom and from where.
''' </summary>
Public Class ManuaisLog
    Private ReadOnly Prog As TipoPrograma
    Private ReadOnly TargetId As Integer
    Private ReadOnly Dados As DadosLog
    Private ReadOnly AnoEconomico As Integer
    Private ReadOnly AnoLetivo As Integer
    Private ReadOnly Ip As String
    Private ReadOnly Username As String

    ''' <summary>
    ''' The record the entry is about is Dados.TargetId.
    ''' </summary>
    Public Sub New(ByVal Prog As TipoPrograma, ByVal Dados As DadosLog, ByVal AnoEconomico As Integer, ByVal AnoLetivo As Integer, ByVal Ip As String, ByVal Username As String)
        Me.New(Prog, Dados.TargetId, Dados, AnoEconomico, AnoLetivo, Ip, Username)
    End Sub

    Public Sub New(ByVal Prog As TipoPrograma, ByVal TargetId As Integer, ByVal Dados As DadosLog, ByVal AnoEconomico As Integer, ByVal AnoLetivo As Integer, ByVal Ip As String, ByVal Username As String)
        Me.Prog = Prog
        Me.TargetId = TargetId
        Me.Dados = Dados
        Me.AnoEconomico = AnoEconomico
        Me.AnoLetivo = AnoLetivo
        Me.Ip = Ip
        Me.Username = Username
    End Sub

    ''' <summary>
    ''' Writes the entry, with the title given and the current date and time.
    ''' </summary>
    Public Sub SaveLog(ByVal Titulo As String)
        Dim registo As New DALSASE.LogManuaisEscolares With {
            .DataRegisto = Now, .Programa = Prog, .Titulo = Titulo, .Cabecalho = Dados.Cabecalho, .Detalhes = Dados.Detalhes,
            .TargetId = TargetId, .NomeFicheiro = Dados.NomeFicheiro, .Ficheiro = Dados.Ficheiro,
            .AnoEconomico = AnoEconomico, .AnoLetivo = AnoLetivo, .Ip = Ip, .Utilizador = Username}
        registo.Save()
    End Sub

End Class
End Namespace
