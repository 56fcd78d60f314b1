Imports InovarDal
Imports InovarMais.Core.Extensions.Data

Namespace Services
''' <summary>
''' The schools of the school group (EscolaAgrupamento).
''' </summary>
Public Class Escolas

    ''' <summary>
    ''' School name by key, in name order. ApenasAtivas leaves out the schools no longer active (those
    ''' the textbooks being imported can be given to); without it, every school that records may name.
    ''' </summary>
    Public Function DaDicIdNomeEscolaAgrupamento(ByVal ApenasAtivas As Boolean) As Dictionary(Of Integer, String)
        Dim query = DALIDENT.DB.Select(DALIDENT.EscolaAgrupamento.Columns.Pk_EscolaAgrupamento, DALIDENT.EscolaAgrupamento.Columns.Nome).From(DALIDENT.EscolaAgrupamento.Schema)
        If ApenasAtivas Then query = query.Where(DALIDENT.EscolaAgrupamento.Columns.Ativa).IsEqualTo(True)
        Return query.ExecuteDataSet.Tables(0).Rows.Cast(Of DataRow).OrderBy(Function(r) r.Try(DALIDENT.EscolaAgrupamento.Columns.Nome, "")).
            ToDictionary(Function(r) r.Try(DALIDENT.EscolaAgrupamento.Columns.Pk_EscolaAgrupamento, 0), Function(r) r.Try(DALIDENT.EscolaAgrupamento.Columns.Nome, ""))
    End Function

End Class
End Namespace
