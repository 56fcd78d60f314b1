' Defines an enumeration of three program kinds, numbered 0 to 2.
Namespace Services
  Public Enum TipoPrograma
    ''' <summary>
    ''' Explicit values keep each member's integer fixed even if members are reordered.
    ''' </summary>
    SASE = 0
    ALUNOS = 1
    SEOEcontabilidade = 2
  End Enum

End Namespace
