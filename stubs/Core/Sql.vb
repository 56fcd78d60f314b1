' Stand-in for the core library's data access (InovarMais.Core.SQL and InovarMais.Core.Shared.BdItem):
' runs SQL with @name parameters on PostgreSQL through Npgsql. Every BdItem is the one database whose
' connection string is in the environment variable MANUAIS_DB.
Imports System.Data.Common
Imports Npgsql

Namespace InovarMais.Core.[Shared]
    Public Enum BdItem
        Ident
        Sase
        SASE_ANO_LETIVO
    End Enum
End Namespace

Namespace InovarMais.Core
    Public Class SQL
        Public Shared ReadOnly Property ConnectionString As String
            Get
                Dim s = Environment.GetEnvironmentVariable("MANUAIS_DB")
                Return If(String.IsNullOrEmpty(s), "Host=127.0.0.1;Port=5432;Database=manuais;Username=manuais;Password=manuais", s)
            End Get
        End Property

        ''' <summary>
        ''' Runs the SQL as written and returns what it selects (an empty table for other statements).
        ''' </summary>
        Public Shared Function Q(ByVal bd As [Shared].BdItem, ByVal sql As String, ByVal ParamArray parameters As DbParameter()) As DataTable
            Dim t As New DataTable
            Using con As New NpgsqlConnection(ConnectionString), cmd As New NpgsqlCommand(sql, con)
                For Each p In parameters
                    If p IsNot Nothing Then cmd.Parameters.Add(p)
                Next
                con.Open()
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(t)
                End Using
            End Using
            Return t
        End Function

        Public Shared Function Parameter(Of T)(ByVal name As String, ByVal value As T) As DbParameter
            Return Parameter(name, CObj(value))
        End Function

        Public Shared Function Parameter(ByVal name As String, ByVal value As Object) As DbParameter
            Return New NpgsqlParameter(name, If(value, DBNull.Value))
        End Function

        Public Shared ReadOnly Property EmptyParam As DbParameter()
            Get
                Return New DbParameter() {}
            End Get
        End Property
    End Class
End Namespace
