Imports System.Globalization
Imports System.Threading
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares

''' <summary>
''' The host's part: opens the stock screen for the school year given on the command line, as the
''' host does, and prints the rows it lists. The database comes from the MANUAIS_DB setting.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-PT")
        Dim anoLetivo As Integer = If(args.Length > 0, CInt(args(0)), Date.Today.Year)

        Dim ecra As New MovimentosStockManuais
        ecra.PopulateForm(anoLetivo)
        Dim janela As New Form
        janela.Controls.Add(ecra)
        janela.ShowDialog()

        Dim lista = CType(Procura(ecra, "LV_Manuais"), ListView)
        Console.WriteLine("Disciplina | ISBN | Ano | Título | Stock")
        For Each item As ListViewItem In lista.Items
            Console.WriteLine(String.Join(" | ", From i In Enumerable.Range(0, 5) Select item.SubItems(i).Text))
        Next
    End Sub

    Private Function Procura(ByVal pai As Control, ByVal nome As String) As Control
        For Each filho As Control In pai.Controls
            If filho.Name = nome Then Return filho
            Dim achado = Procura(filho, nome)
            If achado IsNot Nothing Then Return achado
        Next
        Return Nothing
    End Function

End Module
