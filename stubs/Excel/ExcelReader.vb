' Stand-in for the old Excel reader API (Excel.ExcelReaderFactory / Excel.IExcelDataReader) that
' JImportarManuais.LerExcel calls. It hands on to ExcelDataReader 3.6.0 and fills the DataSet itself.
Namespace Excel

    ''' <summary>
    ''' This interface has only three members. The library's IExcelDataReader is also an
    ''' IDataReader, with Read, GetValue, FieldCount and the rest, and callers cannot reach those
    ''' through this interface.
    ''' </summary>
    Public Interface IExcelDataReader
        Property IsFirstRowAsColumnNames As Boolean
        Function AsDataSet() As DataSet
        Sub Close()
    End Interface

    Public Class ExcelReaderFactory
        Public Shared Function CreateOpenXmlReader(ByVal fileStream As IO.Stream) As IExcelDataReader
            Return New ExcelReader(Global.ExcelDataReader.ExcelReaderFactory.CreateOpenXmlReader(fileStream))
        End Function

        Public Shared Function CreateBinaryReader(ByVal fileStream As IO.Stream) As IExcelDataReader
            Return New ExcelReader(Global.ExcelDataReader.ExcelReaderFactory.CreateBinaryReader(fileStream))
        End Function
    End Class

    Friend Class ExcelReader
        Implements IExcelDataReader

        Private ReadOnly leitor As Global.ExcelDataReader.IExcelDataReader

        Public Sub New(ByVal leitor As Global.ExcelDataReader.IExcelDataReader)
            Me.leitor = leitor
        End Sub

        Public Property IsFirstRowAsColumnNames As Boolean Implements IExcelDataReader.IsFirstRowAsColumnNames

        ''' <summary>
        ''' One table per sheet; with IsFirstRowAsColumnNames the first row names the columns.
        ''' </summary>
        Public Function AsDataSet() As DataSet Implements IExcelDataReader.AsDataSet
            Dim ds As New DataSet
            Do
                Dim tabela As New DataTable(leitor.Name)
                Dim primeira As Boolean = True
                While leitor.Read()
                    If primeira Then
                        For i As Integer = 0 To leitor.FieldCount - 1
                            Dim nome As String = "Column" & i
                            If IsFirstRowAsColumnNames AndAlso leitor.GetValue(i) IsNot Nothing Then nome = leitor.GetValue(i).ToString()
                            tabela.Columns.Add(nome, GetType(Object))
                        Next
                        primeira = False
                        If IsFirstRowAsColumnNames Then Continue While
                    End If
                    Dim valores(leitor.FieldCount - 1) As Object
                    For i As Integer = 0 To leitor.FieldCount - 1
                        valores(i) = If(leitor.GetValue(i), DBNull.Value)
                    Next
                    tabela.Rows.Add(valores)
                End While
                ds.Tables.Add(tabela)
            Loop While leitor.NextResult()
            Return ds
        End Function

        Public Sub Close() Implements IExcelDataReader.Close
            leitor.Close()
        End Sub
    End Class

End Namespace
