Imports InovarDal
Imports InovarMais.Core.Extensions.Data

Namespace Services
''' <summary>
''' The grades (NomeAnoEscolar): key and designation, e.g. 14 and "10º Ano".
''' </summary>
Public Class AnosEscolares

    ''' <summary>
    ''' Designation by grade key, in key order.
    ''' </summary>
    Public Function DaDicionarioAnosEscolares() As Dictionary(Of Integer, String)
        Return DALIDENT.DB.Select(DALIDENT.NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, DALIDENT.NomeAnoEscolar.Columns.Designacao).From(DALIDENT.NomeAnoEscolar.Schema).
            ExecuteDataSet.Tables(0).Rows.Cast(Of DataRow).OrderBy(Function(r) r.Try(DALIDENT.NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, 0)).
            ToDictionary(Function(r) r.Try(DALIDENT.NomeAnoEscolar.Columns.Pk_NomeAnoEscolar, 0), Function(r) r.Try(DALIDENT.NomeAnoEscolar.Columns.Designacao, ""))
    End Function

    ''' <summary>
    ''' Grade key by the digits of its designation, as an import reads the year: "10" for "10º Ano".
    ''' A designation without digits is left out.
    ''' </summary>
    Public Function DaDicionarioAnosEscolaresIds() As Dictionary(Of String, Integer)
        Dim result As New Dictionary(Of String, Integer)
        For Each ano In DaDicionarioAnosEscolares()
            Dim digitos As String = System.Text.RegularExpressions.Regex.Match(ano.Value, "\d+").Value
            If digitos <> "" AndAlso Not result.ContainsKey(digitos) Then result.Add(digitos, ano.Key)
        Next
        Return result
    End Function

End Class
End Namespace
