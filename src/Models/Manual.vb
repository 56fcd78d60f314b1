Imports ManuaisEscolares.Services

Namespace Models
''' <summary>
''' One textbook offering: the catalogue entry (IDManual) and its school-year record
''' (ID_ManualEscolarAnoLetivo) for a school and grade.
''' </summary>
Public Class Manual
    Public Property IDManual As Integer
    Public Property Titulo As String
    Public Property Editora As String
    Public Property ISBN As String
    Public Property Autores As String
    Public Property Codigo As String
    ''' <summary>
    ''' SaveManual stores PrecoReferencia, Disciplina, Fk_AnoEscolarRef and Disponivel on the
    ''' catalogue entry. It stores the school-year fields from IDEscola onwards on the year record.
    ''' </summary>
    Public Property PrecoReferencia As Double
    Public Property Disciplina As String
    Public Property Fk_AnoEscolarRef As Integer
    Public Property IDEscola As Integer
    Public Property AnoLetivo As Integer
    Public Property UnidadesIniciais As Integer
    Public Property Disponivel As Boolean
    ''' <summary>
    ''' A value of 0 makes SaveManual insert a year record, and SaveManual writes the new key back
    ''' here. VerificaGravaManual then restores the earlier value, so a new record still shows 0.
    ''' </summary>
    Public Property ID_ManualEscolarAnoLetivo As Integer
    Public Property Profissional As Boolean
    Public Property Recorrente As Boolean
    Public Property Fk_AnoEscolar As Integer
    Public Property Preco As Double
    Public Property Ativo As Boolean
    ''' <summary>
    ''' Stock, DescAno, PrecoStr and TemCamposInvalidos are neither constructor arguments nor saved
    ''' by SaveManual. SaveManuaisImportados reads DescAno only for its error text.
    ''' </summary>
    Public Property Stock As Integer
    Public Property DescAno As String = ""
    Public Property PrecoStr As String = ""
    Public Property TemCamposInvalidos As Boolean

    Sub New()
        ' Every key and number starts at 0, while Disponivel and Ativo start True.
        ' GetQtStockManuais relies on this to build a record that carries only a year-record key.
        Me.New(0, "", "", "", "", "", 0, "", 0, 0, 0, 0, True, 0, False, False, 0, 0, True)
    End Sub

    Sub New(ByVal IDManual As Integer, ByVal Titulo As String, ByVal Editora As String, ByVal ISBN As String, ByVal Autores As String, ByVal Codigo As String, ByVal PrecoReferencia As Double, ByVal Disciplina As String, ByVal Fk_AnoEscolarRef As Integer, ByVal IDEscola As Integer, ByVal AnoLetivo As Integer, ByVal UnidadesIniciais As Integer, ByVal Disponivel As Boolean, ByVal ID_ManualEscolarAnoLetivo As Integer, ByVal Profissional As Boolean, ByVal Recorrente As Boolean, ByVal Fk_AnoEscolar As Integer, ByVal Preco As Double, ByVal Ativo As Boolean)
        Me.IDManual = IDManual
        Me.Titulo = Titulo
        Me.Editora = Editora
        Me.ISBN = ISBN
        Me.Autores = Autores
        Me.Codigo = Codigo
        Me.PrecoReferencia = PrecoReferencia
        Me.Disciplina = Disciplina
        Me.Fk_AnoEscolarRef = Fk_AnoEscolarRef
        Me.IDEscola = IDEscola
        Me.AnoLetivo = AnoLetivo
        Me.UnidadesIniciais = UnidadesIniciais
        Me.Disponivel = Disponivel
        Me.ID_ManualEscolarAnoLetivo = ID_ManualEscolarAnoLetivo
        Me.Profissional = Profissional
        Me.Recorrente = Recorrente
        Me.Fk_AnoEscolar = Fk_AnoEscolar
        Me.Preco = Preco
        Me.Ativo = Ativo
    End Sub

    ''' <summary>
    ''' The year code the year combos show: 99014-99016 vocational and 99914-99916 recorrente for
    ''' grades 10 to 12 (keys 14 to 16), else the grade key itself.
    ''' </summary>
    Public Function DevCodigoIdAno() As Integer
        ' Only grade keys 14 to 16 get a prefixed code, and Profissional wins when both flags are
        ' set. For example, 15 with Profissional gives 99015, 15 with Recorrente gives 99915, and
        ' 17 gives 17.
        If Fk_AnoEscolar >= 14 And Fk_AnoEscolar <= 16 Then
            If Profissional Then Return 99000 + Fk_AnoEscolar
            If Recorrente Then Return 99900 + Fk_AnoEscolar
        End If
        Return Fk_AnoEscolar
    End Function

    ''' <summary>
    ''' Inverse of DevCodigoIdAno: sets the grade and the vocational and recorrente flags.
    ''' </summary>
    Public Sub AtualizaAnoTipoEnsinoPeloCodigoAno(ByVal CodigoAno As Integer)
        Fk_AnoEscolar = New ManuaisGeral().DevIdAnoPeloCodigo(CodigoAno)
        ' Both flags are recomputed from the code's range, so a plain grade code clears both. For
        ' example, 99915 sets Recorrente and clears Profissional.
        Profissional = CodigoAno >= 99014 And CodigoAno <= 99016
        Recorrente = CodigoAno >= 99914 And CodigoAno <= 99916
    End Sub
End Class

End Namespace
