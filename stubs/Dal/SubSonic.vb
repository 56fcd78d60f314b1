' Stand-in for the engine of the generated data layer (a SubSonic-2-style query builder and active
' record) that InovarDal.DALIDENT, DALSASE, DALENSINOBASICO and InovarProfissionalDAL.DAL share. It
' builds SQL with the values as parameters and runs it through InovarMais.Core.SQL, so every table is
' on the one PostgreSQL database.
Imports System.Reflection
Imports InovarMais.Core
Imports InovarMais.Core.Shared

Namespace SubSonic
    ''' <summary>A table: its name qualified by its PostgreSQL schema, and its key column.</summary>
    Public Class TableSchema
        Public ReadOnly Property Name As String
        Public ReadOnly Property PrimaryKey As String

        Public Sub New(ByVal name As String, Optional ByVal primaryKey As String = Nothing)
            Me.Name = name
            Me.PrimaryKey = primaryKey
        End Sub
    End Class

    Public Class TableColumn
        Public ReadOnly Property Table As TableSchema
        Public ReadOnly Property Name As String

        Public Sub New(ByVal table As TableSchema, ByVal name As String)
            Me.Table = table
            Me.Name = name
        End Sub
    End Class

    ''' <summary>What each DAL's DB inherits: Select starts a query.</summary>
    Public Class DataService
        Public Shared Function [Select](ByVal ParamArray columns As String()) As SqlQuery
            Return New SqlQuery(columns)
        End Function
    End Class

    ''' <summary>
    ''' SELECT columns (names or raw expressions) FROM a table, inner joins, and equality conditions
    ''' joined by AND whose values become parameters.
    ''' </summary>
    Public Class SqlQuery
        Private ReadOnly Colunas As String()
        Private Tabela As String
        Private ReadOnly Joins As New List(Of String)
        Private ReadOnly Condicoes As New List(Of String)
        Private ReadOnly Valores As New List(Of Object)

        Friend Sub New(ByVal columns As String())
            Colunas = columns
        End Sub

        Public Function From(ByVal table As TableSchema) As SqlQuery
            Tabela = table.Name
            Return Me
        End Function

        Public Function InnerJoin(ByVal joinedColumn As TableColumn, ByVal existingColumn As TableColumn) As SqlQuery
            Joins.Add("INNER JOIN " & joinedColumn.Table.Name & " ON " & joinedColumn.Table.Name & "." & joinedColumn.Name &
                      " = " & existingColumn.Table.Name & "." & existingColumn.Name & " ")
            Return Me
        End Function

        Public Function Where(ByVal column As String) As Constraint
            Return New Constraint(Me, column)
        End Function

        Public Function [And](ByVal column As String) As Constraint
            Return New Constraint(Me, column)
        End Function

        Friend Function AddCondition(ByVal column As String, ByVal value As Object) As SqlQuery
            Condicoes.Add(column & " = @p" & Valores.Count)
            Valores.Add(value)
            Return Me
        End Function

        ''' <summary>The statement, ending in a space so that callers can append a WHERE.</summary>
        Public Function BuildSqlStatement() As String
            Dim s = "SELECT " & String.Join(", ", Colunas) & " FROM " & Tabela & " " & String.Join("", Joins)
            If Condicoes.Count > 0 Then s &= "WHERE " & String.Join(" AND ", Condicoes) & " "
            Return s
        End Function

        Public Function ExecuteDataSet() As DataSet
            Dim ds As New DataSet
            ds.Tables.Add(SQL.Q(BdItem.Ident, BuildSqlStatement(), Valores.Select(Function(v, i) SQL.Parameter("p" & i, v)).ToArray()))
            Return ds
        End Function
    End Class

    Public Class Constraint
        Private ReadOnly Query As SqlQuery
        Private ReadOnly Column As String

        Friend Sub New(ByVal query As SqlQuery, ByVal column As String)
            Me.Query = query
            Me.Column = column
        End Sub

        Public Function IsEqualTo(ByVal value As Object) As SqlQuery
            Return Query.AddCondition(Column, value)
        End Function
    End Class

    ''' <summary>
    ''' A row of a table as an object: the public properties that T declares are its columns, named as
    ''' they are. T declares a Shared Schema. Save inserts (writing the generated key back) or updates.
    ''' </summary>
    Public MustInherit Class ActiveRecord(Of T As ActiveRecord(Of T))
        Private Shared ReadOnly Tabela As TableSchema = DirectCast(GetType(T).GetField("Schema").GetValue(Nothing), TableSchema)
        Private Shared ReadOnly Campos As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        Private Shared ReadOnly Chave As PropertyInfo = GetType(T).GetProperty(Tabela.PrimaryKey)

        Public Property IsNew As Boolean = True

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal key As Object)
            Me.New(Tabela.PrimaryKey, key)
        End Sub

        ''' <summary>Loads the first row whose column holds the value; with none, IsNew stays True.</summary>
        Protected Sub New(ByVal column As String, ByVal value As Object)
            Dim t = DataService.Select("*").From(Tabela).Where(column).IsEqualTo(value).ExecuteDataSet().Tables(0)
            If t.Rows.Count = 0 Then Return
            For Each p In Campos
                If t.Columns.Contains(p.Name) AndAlso Not t.Rows(0).IsNull(p.Name) Then p.SetValue(Me, Convert.ChangeType(t.Rows(0)(p.Name), p.PropertyType))
            Next
            IsNew = False
        End Sub

        ''' <summary>Saves the row; a user is written in the AlteradoPor column of the tables that have one.</summary>
        Public Sub Save(Optional ByVal user As String = Nothing)
            If user IsNot Nothing Then GetType(T).GetProperty("AlteradoPor")?.SetValue(Me, user)
            Dim cols = Campos.Where(Function(p) p IsNot Chave).ToList()
            Dim ps = cols.Select(Function(p, i) SQL.Parameter("p" & i, p.GetValue(Me))).ToList()
            If IsNew Then
                Dim t = SQL.Q(BdItem.Ident, "INSERT INTO " & Tabela.Name & " (" & String.Join(", ", cols.Select(Function(p) p.Name)) &
                              ") VALUES (" & String.Join(", ", ps.Select(Function(p) "@" & p.ParameterName)) & ") RETURNING " & Chave.Name, ps.ToArray())
                Chave.SetValue(Me, Convert.ChangeType(t.Rows(0)(0), Chave.PropertyType))
                IsNew = False
            Else
                ps.Add(SQL.Parameter("chave", Chave.GetValue(Me)))
                SQL.Q(BdItem.Ident, "UPDATE " & Tabela.Name & " SET " & String.Join(", ", cols.Select(Function(p, i) p.Name & " = @p" & i)) &
                      " WHERE " & Chave.Name & " = @chave", ps.ToArray())
            End If
        End Sub

        Public Shared Sub Delete(ByVal key As Object)
            SQL.Q(BdItem.Ident, "DELETE FROM " & Tabela.Name & " WHERE " & Tabela.PrimaryKey & " = @chave", SQL.Parameter("chave", key))
        End Sub
    End Class

    ''' <summary>A list of records that BatchSave saves one after another.</summary>
    Public Class ActiveList(Of T As ActiveRecord(Of T))
        Inherits List(Of T)

        Public Sub BatchSave()
            For Each r In Me
                r.Save()
            Next
        End Sub
    End Class
End Namespace
