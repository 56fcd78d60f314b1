' Stand-in for the core library's extension methods (InovarMais.Core.Extensions, .Extensions.Data and
' .Extensions.Collections) that the services, models and screens call on rows, tables, lists and
' dictionaries.
Imports System.Runtime.CompilerServices

Namespace InovarMais.Core.Extensions
    Public Module Lists
        ''' <summary>The values as an SQL IN list: {1, 2, 3} gives "(1,2,3)".</summary>
        <Extension>
        Public Function BuildIN(ByVal values As List(Of Integer)) As String
            Return "(" & String.Join(",", values) & ")"
        End Function
    End Module

    Public Module Tables
        ''' <summary>Inserts a new row holding the values (in column order) at the position.</summary>
        <Extension>
        Public Sub InsertInNewRowAtPosition(ByVal table As DataTable, ByVal position As Integer, ByVal ParamArray values As Object())
            Dim row = table.NewRow()
            row.ItemArray = values
            table.Rows.InsertAt(row, position)
        End Sub
    End Module
End Namespace

Namespace InovarMais.Core.Extensions.Data
    Public Module DataRows
        ''' <summary>
        ''' The column's value converted to the default's type; the default when the column is missing,
        ''' null or not convertible.
        ''' </summary>
        <Extension>
        Public Function [Try](Of T)(ByVal row As DataRow, ByVal column As String, ByVal [default] As T) As T
            Dim v = row.Try(column)
            If v Is Nothing Then Return [default]
            Try
                Return CType(Convert.ChangeType(v, GetType(T)), T)
            Catch
                Return [default]
            End Try
        End Function

        ''' <summary>The column's value, or Nothing when the column is missing or null.</summary>
        <Extension>
        Public Function [Try](ByVal row As DataRow, ByVal column As String) As Object
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return Nothing
            Return row(column)
        End Function
    End Module

    Public Module DataTables
        ''' <summary>
        ''' Replaces nulls with "" for text, 0 for numbers, False for flags and 1900-01-01 (no date) for
        ''' dates.
        ''' </summary>
        <Extension>
        Public Sub UnNullify(ByVal table As DataTable)
            For Each c As DataColumn In table.Columns
                Dim vazio As Object = Nothing
                Select Case Type.GetTypeCode(c.DataType)
                    Case TypeCode.String : vazio = ""
                    Case TypeCode.Boolean : vazio = False
                    Case TypeCode.DateTime : vazio = New Date(1900, 1, 1)
                    Case TypeCode.SByte To TypeCode.Decimal : vazio = Convert.ChangeType(0, c.DataType)
                End Select
                If vazio Is Nothing Then Continue For
                For Each r As DataRow In table.Rows
                    If r.IsNull(c) Then r(c) = vazio
                Next
            Next
        End Sub

        ''' <summary>The distinct non-null values of the column, in order of first appearance.</summary>
        <Extension>
        Public Function Distinct(Of T)(ByVal rows As IEnumerable(Of DataRow), ByVal column As String) As List(Of T)
            Return (From r In rows Where Not r.IsNull(column) Select CType(Convert.ChangeType(r(column), GetType(T)), T)).Distinct().ToList()
        End Function

        <Extension>
        Public Function Distinct(ByVal rows As DataRow(), ByVal column As String) As List(Of Integer)
            Return rows.Distinct(Of Integer)(column)
        End Function

        <Extension>
        Public Function Distinct(Of T)(ByVal table As DataTable, ByVal column As String) As List(Of T)
            Return table.Rows.Cast(Of DataRow).Distinct(Of T)(column)
        End Function

        <Extension>
        Public Function Distinct(ByVal table As DataTable, ByVal column As String) As List(Of Integer)
            Return table.Distinct(Of Integer)(column)
        End Function
    End Module
End Namespace

Namespace InovarMais.Core.Extensions.Collections
    Public Module Dictionaries
        ''' <summary>The key's value, or the default when the key is absent.</summary>
        <Extension>
        Public Function [Try](Of TKey, TValue)(ByVal dictionary As Dictionary(Of TKey, TValue), ByVal key As TKey, ByVal [default] As TValue) As TValue
            Dim v As TValue = Nothing
            Return If(dictionary.TryGetValue(key, v), v, [default])
        End Function
    End Module
End Namespace
