Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the host does before it opens a screen (pt-PT culture), on a database freshly created from
''' src/Database/schema.sql, so each test starts from the reference rows alone.
''' </summary>
Public MustInherit Class Base
    ''' <summary>
    ''' Held for the whole run, so that two test runs on one database take turns.
    ''' </summary>
    Private Shared ReadOnly Vez As NpgsqlConnection = Bd.Ligar("SELECT pg_advisory_lock(4242)")

    Protected Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-PT")
        Thread.CurrentThread.CurrentUICulture = Thread.CurrentThread.CurrentCulture
        Bd.Exec(File.ReadAllText(Ficheiro("src/Database/schema.sql")))
        Gizmox.WebGUI.Forms.Form.OpenForms.Clear()
    End Sub

    ''' <summary>
    ''' A path of the checkout, found upwards from the test assembly.
    ''' </summary>
    Public Shared Function Ficheiro(ByVal relativo As String) As String
        Dim pasta = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not File.Exists(Path.Combine(pasta.FullName, relativo))
            pasta = pasta.Parent
        End While
        Return Path.Combine(pasta.FullName, relativo)
    End Function

    ''' <summary>
    ''' The last dialog of type T that the code opened and left open.
    ''' </summary>
    Protected Shared Function Aberto(Of T As Gizmox.WebGUI.Forms.Form)() As T
        Return Gizmox.WebGUI.Forms.Form.OpenForms.OfType(Of T)().LastOrDefault()
    End Function
End Class

''' <summary>
''' Direct SQL for the rows a test needs and for reading back what the code wrote.
''' </summary>
Public Module Bd
    Private ReadOnly Ligacao As String = If(Environment.GetEnvironmentVariable("MANUAIS_DB"),
        "Host=127.0.0.1;Port=5432;Database=manuais;Username=manuais;Password=manuais")

    Public Function Ligar(ByVal sql As String) As NpgsqlConnection
        Dim con As New NpgsqlConnection(Ligacao)
        con.Open()
        Comando(con, sql).ExecuteNonQuery()
        Return con
    End Function

    ''' <summary>
    ''' Runs sql with @p0, @p1... bound to valores; returns the first column of the first row.
    ''' </summary>
    Public Function Exec(ByVal sql As String, ParamArray valores() As Object) As Object
        Using con As New NpgsqlConnection(Ligacao)
            con.Open()
            Return Comando(con, sql, valores).ExecuteScalar()
        End Using
    End Function

    Public Function Tabela(ByVal sql As String, ParamArray valores() As Object) As DataTable
        Using con As New NpgsqlConnection(Ligacao)
            con.Open()
            Dim t As New DataTable
            Using leitor = Comando(con, sql, valores).ExecuteReader()
                t.Load(leitor)
            End Using
            Return t
        End Using
    End Function

    Private Function Comando(ByVal con As NpgsqlConnection, ByVal sql As String, ParamArray valores() As Object) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, con)
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("p" & i, valores(i))
        Next
        Return cmd
    End Function
End Module
