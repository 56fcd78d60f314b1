Namespace Models
''' <summary>
''' Which support brackets receive a catalogue textbook in a school year.
''' </summary>
Public Class DistribuicaoManualEscaloes
    Public Property ID_LigacaoManualEscaloes As Integer
    Public Property Manual As Manual
    ''' <summary>
    ''' IdManual is the catalogue key (Manual.IDManual), not the school-year record key. When rules
    ''' are read, both are filled from the same catalogue entry. When rules are saved, only IdManual
    ''' is written, so changing Manual alone is not stored.
    ''' </summary>
    Public Property IdManual As Integer
    ''' <summary>
    ''' The four bracket flags are copied unchanged into the saved rule. Each flag reads as False
    ''' when its column is null.
    ''' </summary>
    Public Property EscalaoA As Boolean
    Public Property EscalaoB As Boolean
    Public Property EscalaoPOPHA As Boolean
    Public Property EscalaoPOPHB As Boolean

    Sub New(ByVal id_ligacaomanualescaloes As Integer, ByVal manual As Manual, ByVal idmanual As Integer, ByVal escalaoa As Boolean, ByVal escalaob As Boolean, ByVal escalaopopha As Boolean, ByVal escalaopophb As Boolean)
        Me.ID_LigacaoManualEscaloes = id_ligacaomanualescaloes
        Me.Manual = manual
        Me.IdManual = idmanual
        Me.EscalaoA = escalaoa
        Me.EscalaoB = escalaob
        Me.EscalaoPOPHA = escalaopopha
        Me.EscalaoPOPHB = escalaopophb
    End Sub
End Class

End Namespace
