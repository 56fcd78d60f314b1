' Stand-in for the core library's download content types (InovarMais.Core.Shared.DownloadContentType),
' which FormBase.SendFile takes.
Namespace InovarMais.Core.[Shared]
    Public Enum DownloadContentType
        Pdf
    End Enum
End Namespace
