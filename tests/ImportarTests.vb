Imports System.IO
Imports System.Web
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares
Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services

''' <summary>
''' Importing textbooks from CSV and Excel (JImportarManuais), its help screen, and the
''' rules of the two line layouts.
''' </summary>
Public Class ImportarTests
    Inherits Base

    ''' <summary>
    ''' Regular layout: six fields separated by semicolons. Mat4 puts subject and grade together in
    ''' one field, as "4.º Ano - Matemática". It gives a price with a dot and a euro sign, which the
    ''' listing shows as subject Matemática, grade 4 and price 12,50.
    ''' </summary>
    Private Const Cabecalho As String = "Ano / Disciplina;Título;ISBN;Autores;Editora;Preço"
    Private Const Mat4 As String = "4.º Ano - Matemática;Mat 4;9781;Ana;Porto;12.50 €"

    ''' <summary>
    ''' When a help callback is given, it goes through the longer PopulateForm overload; otherwise
    ''' the shorter one is used. The test carries on after ShowDialog, so later clicks act on the
    ''' shown form.
    ''' </summary>
    Private Shared Function Abre(Optional ByVal prog As TipoPrograma = TipoPrograma.SASE, Optional ByVal ajuda As Action(Of String) = Nothing) As JImportarManuais
        Dim f As New JImportarManuais
        If ajuda Is Nothing Then
            f.PopulateForm(prog, 2025, 2025, "2025/26", "127.0.0.1", "user")
        Else
            f.PopulateForm(prog, 2025, 2025, "2025/26", "127.0.0.1", "user", ajuda)
        End If
        f.ShowDialog()
        Return f
    End Function

    ''' <summary>
    ''' Writes the lines in UTF-8 (Encoding.Default under Mono), chooses the file as nome and clicks botao.
    ''' </summary>
    Private Shared Function Importa(ByVal f As JImportarManuais, ByVal botao As Button, ByVal nome As String, ParamArray linhas() As String) As String
        ' The temporary path is named with a GUID, and the user-facing name goes to ChooseFile
        ' separately. The extension check therefore sees nome, not the path, which is why
        ' Csv_Recusas can refuse the same content saved as .txt. The path is returned so a test
        ' can compare the file's bytes with what was logged.
        Dim ficheiro = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        File.WriteAllLines(ficheiro, linhas)
        f.OpenFileDialog1.ChooseFile(ficheiro, nome)
        botao.PerformClick()
        Return ficheiro
    End Function

    ''' <summary>
    ''' Each listed row after its box: subject|grade|ISBN|title|publisher|authors|price.
    ''' </summary>
    Private Shared Function Linhas(ByVal f As JImportarManuais) As String()
        ' Skip(1) drops the first sub-item (the box), so each row becomes the seven fields in the
        ' order the summary gives.
        Return f.LV_Manuais.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Skip(1).Select(Function(s) s.Text))).ToArray
    End Function

    ''' <summary>
    ''' Text of the message box shown after an action is refused or reported.
    ''' </summary>
    Private Shared Function Mensagem() As String
        Return Aberto(Of MyOwnMessageBox)().LblMessageText.Text
    End Function

    ''' <summary>
    ''' Saving asks a Yes/No question first, so the click on Sim is needed before anything is
    ''' written.
    ''' </summary>
    Private Shared Sub Gravar(ByVal f As JImportarManuais)
        f.btGravar.PerformClick()
        Aberto(Of MyYesOrNoMessageBox)().BtSim.PerformClick()
    End Sub

    <Fact>
    Public Sub Csv_ListaSelecionaEGravaComLog()
        ' The key returned here is the school expected in the saved rows. The inactive school
        ' inserted next must not be offered, which is why chkLstEscolas has a single item.
        Dim escola = Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome) VALUES ('Escola A') RETURNING Pk_EscolaAgrupamento")
        Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome, Ativa) VALUES ('Escola Velha', false)")
        Dim f = Abre()
        ' Three lines: grade written "4.º", grade written "3º" without the dot, and an "Inglês"
        ' line with no " - " grade part.
        Dim ficheiro = Importa(f, f.btImportar, "manuais.csv", Cabecalho, Mat4, "3º Ano - Estudo do Meio;Meio 3;9782;Rui;Texto;9.90 €", "Inglês;Ing;9783;Eva;Areal;5 €")

        ' The third line is listed as Desconhecido with every other field blank. The later
        ' assertions require it to be coloured red and to appear twice in the error text.
        Assert.Equal({"Matemática|4|9781|Mat 4|Porto|Ana|12,50", "Estudo do Meio|3|9782|Meio 3|Texto|Rui|9,90", "Desconhecido|Desconhecido|||||"}, Linhas(f))
        Assert.Equal(Color.Red, f.LV_Manuais.Items(2).BackColor)
        ' Each error message ends with vbCrLf, including the last. The blank title and price come
        ' from the unread third line.
        Assert.Equal("O Manual '', tem preço  inválido" & vbCrLf & "O Manual '', o ano escolar Desconhecido não é válido" & vbCrLf, Aberto(Of JErrosProgressBar)().txtErros.Text)
        Assert.Equal(1, f.chkLstEscolas.Items.Count)

        ' Selecting all rows and checking the only school still saves just the two valid rows, as
        ' the query below shows.
        f.chkSeleccionar.PerformClick()
        f.chkLstEscolas.SetItemChecked(0, True)
        Gravar(f)

        ' Grade 4 is stored as year key 8 and grade 3 as key 7. The school year is 2025, the price
        ' is decimal, and Profissional is False for the regular layout.
        Assert.Equal({"9781|Mat 4|8|" & escola & "|2025|12,50|False", "9782|Meio 3|7|" & escola & "|2025|9,90|False"},
                     Bd.Tabela("SELECT m.Isbn, m.Titulo, a.Fk_AnoEscolar, a.Fk_EscolaAgrupamento, a.AnoLectivo, a.Preco, a.Profissional FROM dalident.ManualEscolar m " &
                               "JOIN dalident.ManualEscolarAnoLetivo a ON a.Fk_ManualEscolar = m.Pk_ManualEscolar ORDER BY m.Isbn").
                     Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
        ' Exactly one log row is expected. Programa is 0 for the default SASE program, and the
        ' other fields echo PopulateForm's arguments and the chosen name.
        Dim log = Bd.Tabela("SELECT Programa, Titulo, NomeFicheiro, AnoLetivo, Ip, Utilizador, Ficheiro FROM dalsase.LogManuaisEscolares").Rows.Cast(Of DataRow).Single
        Assert.Equal("0|Registo de Importação/Alteração de Manuais|manuais.csv|2025|127.0.0.1|user", String.Join("|", log.ItemArray.Take(6)))
        ' The log keeps the raw bytes of the imported file, compared against the temporary file
        ' written by Importa.
        Assert.Equal(File.ReadAllBytes(ficheiro), log("Ficheiro"))
        Assert.True(f.Sucesso)
        ' After a successful save the importer is no longer found by Aberto.
        Assert.Null(Aberto(Of JImportarManuais)())
    End Sub

    <Fact>
    Public Sub Csv_Recusas()
        ' One school exists, so the last refusal is about no school being checked, not about there
        ' being no school.
        Bd.Exec("INSERT INTO dalident.EscolaAgrupamento (Nome) VALUES ('Escola A')")
        Dim f = Abre()
        ' Each button checks the chosen name's extension: the CSV button refuses .txt, and the
        ' Excel button refuses .csv. Neither refused import lists rows.
        Importa(f, f.btImportar, "manuais.txt", Cabecalho, Mat4)
        Assert.Equal("São permitidos apenas Ficheiros do tipo CSV", Mensagem())
        Importa(f, f.btImportarExcel, "manuais.csv", Cabecalho, Mat4)
        Assert.Equal("São permitidos apenas Ficheiros do tipo Excel", Mensagem())
        Assert.Empty(f.LV_Manuais.Items)

        Importa(f, f.btImportar, "manuais.csv", Cabecalho, Mat4)
        ' Rows listed but none selected gives "Não há nada a importar". Selecting rows without
        ' checking a school is refused next. Nothing is saved, and the form stays open.
        Gravar(f)
        Assert.Equal("Não há nada a importar", Mensagem())
        f.chkSeleccionar.PerformClick()
        Gravar(f)
        Assert.Equal("Indique no minimo uma escola para os manuais selecionados", Mensagem())
        Assert.Equal(0L, Bd.Exec("SELECT count(*) FROM dalident.ManualEscolar"))
        Assert.NotNull(Aberto(Of JImportarManuais)())
    End Sub

    ''' <summary>
    ''' Both line layouts: an unknown grade or a vocational line gives grades 10 to 12; a vocational
    ''' price that is not a number makes a red row; a wrong layout fails the structure check.
    ''' </summary>
    <Theory>
    <InlineData(True, "13.º Ano - Filosofia;Fil;9785;Rui;Texto;8 €", "Filosofia|10|9785|Fil|Texto|Rui|8 # Filosofia|11|9785|Fil|Texto|Rui|8 # Filosofia|12|9785|Fil|Texto|Rui|8", Nothing)>
    <InlineData(False, "Matemática A;x;9784;Mat A;Areal;Eva;15.00 €", "Matemática A|10|9784|Mat A|Areal|Eva|15,00 # Matemática A|11|9784|Mat A|Areal|Eva|15,00 # Matemática A|12|9784|Mat A|Areal|Eva|15,00", Nothing)>
    <InlineData(False, "Física;;9786;Fis;Texto;Ana;abc", "Física||9786|Fis|Texto|Ana|abc", "O Manual 'Fis', tem preço abc inválido" & vbCrLf & "O Manual 'Fis', o ano escolar  não é válido" & vbCrLf)>
    <InlineData(True, "Física;;9786;Fis;Texto;Ana;1 €" & vbLf & "Química;;9787;Qui;Texto;Rui;2 €", "", "A Estrutura do Ficheiro Não é Válida para a Importação.")>
    Public Sub Csv_LayoutsDasLinhas(ByVal regular As Boolean, ByVal linhasCsv As String, ByVal esperado As String, ByVal erros As String)
        ' rdProfissional switches to the seven-field vocational layout. The data is split on LF so
        ' one InlineData can carry two lines.
        Dim f = Abre()
        If Not regular Then f.rdProfissional.PerformClick()
        ' In the last case, two seven-field lines are read with the regular layout and no header,
        ' and the expected result is the structure error.
        Importa(f, f.btImportar, "manuais.csv", linhasCsv.Split(ChrW(10)))
        Assert.Equal(esperado, String.Join(" # ", Linhas(f)))
        ' The null-conditional gives Nothing when no error screen is open, matching the cases
        ' whose expected errors are Nothing.
        Assert.Equal(erros, Aberto(Of JErrosProgressBar)()?.txtErros.Text)
    End Sub

    <Fact>
    Public Sub CriarLinhasPorAnoProfissionalRecorrente_Anos10a12()
        ' One textbook becomes three lines, for grades 10, 11 and 12, with year keys 14, 15 and 16
        ' in both key fields. Profissional is True, and the price and its text are copied to each
        ' line.
        Dim linhas = New JImportarManuais().CriarLinhasPorAnoProfissionalRecorrente(New Manual With {.ISBN = "9784", .Preco = 15, .PrecoStr = "15,00"}, True, False)
        Assert.Equal({"14|14|10|True|15|15,00", "15|15|11|True|15|15,00", "16|16|12|True|15|15,00"},
                     linhas.Select(Function(m) String.Join("|", m.Fk_AnoEscolar, m.Fk_AnoEscolarRef, m.DescAno, m.Profissional, m.Preco, m.PrecoStr)))
    End Sub

    ''' <summary>
    ''' .xls is read by NPOI with the header as a data row; .xlsx by ExcelDataReader with the header as column names.
    ''' A blank row of the .xls is passed over, and a row with more cells than the header is read.
    ''' </summary>
    <Theory>
    <InlineData("xls")>
    <InlineData("xlsx")>
    Public Sub Excel_ListaAsLinhas(ByVal ext As String)
        ' The HSSF workbook writes .xls and the XSSF workbook writes .xlsx. The CType gives both
        ' branches of If a common type.
        Dim livro As NPOI.SS.UserModel.IWorkbook = If(ext = "xls", CType(New NPOI.HSSF.UserModel.HSSFWorkbook, NPOI.SS.UserModel.IWorkbook), New NPOI.XSSF.UserModel.XSSFWorkbook)
        Dim folha = livro.CreateSheet("Manuais")
        ' The Nothing entry is meant to leave a blank row. The fourth row changes the ISBN and
        ' adds a seventh cell, "nota", beyond the header.
        Dim conteudo = {Cabecalho, Mat4, Nothing, Mat4.Replace("9781", "9789") & ";nota"}
        For n = 0 To conteudo.Length - 1
            If conteudo(n) Is Nothing Then Continue For
            ' For .xls the row index is n, so the rows used are 0, 1 and 3, with row 2 blank. For
            ' .xlsx the next physical row is used, so the rows are 0, 1 and 2 with no gap.
            Dim r = folha.CreateRow(If(ext = "xls", n, folha.PhysicalNumberOfRows))
            For Each valor In conteudo(n).Split(";"c)
                ' Each value goes into the next free cell, so cells follow the order of the split
                ' fields.
                r.CreateCell(r.PhysicalNumberOfCells).SetCellValue(valor)
            Next
        Next
        Dim ficheiro = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Using fs = File.Create(ficheiro)
            livro.Write(fs)
        End Using
        Dim f = Abre()
        f.OpenFileDialog1.ChooseFile(ficheiro, "manuais." & ext)
        f.btImportarExcel.PerformClick()
        ' Both data rows are listed, the header is not, and the extra cell does not prevent
        ' reading. No error screen is expected.
        Assert.Equal({"Matemática|4|9781|Mat 4|Porto|Ana|12,50", "Matemática|4|9789|Mat 4|Porto|Ana|12,50"}, Linhas(f))
        Assert.Null(Aberto(Of JErrosProgressBar)())
    End Sub

    ''' <summary>
    ''' The host's request, whose Referer the help screen builds the manual's address from.
    ''' </summary>
    Private Class PedidoDoHost
        Inherits System.Web.Hosting.SimpleWorkerRequest

        ''' <summary>
        ''' The request has a virtual root "/", the temporary folder as physical path, page
        ''' Main.aspx, an empty query, and output written to a StringWriter.
        ''' </summary>
        Public Sub New()
            MyBase.New("/", Path.GetTempPath(), "Main.aspx", "", New StringWriter)
        End Sub

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            Return If(index = HeaderReferer, "http://escola.pt/inovar/Main.aspx", MyBase.GetKnownRequestHeader(index))
        End Function
    End Class

    ''' <summary>
    ''' The host's callback when given (not for SEOEcontabilidade), else the help screen with the SASE or ALUNOS manual.
    ''' </summary>
    <Theory>
    <InlineData(TipoPrograma.SASE, True, Nothing)>
    <InlineData(TipoPrograma.SASE, False, "ASE_manuais_escolares.pdf")>
    <InlineData(TipoPrograma.ALUNOS, False, "Importar_Manuais_Escolares_Alunos.pdf")>
    <InlineData(TipoPrograma.SEOEcontabilidade, True, "Importar_Manuais_Escolares_Alunos.pdf")>
    Public Sub Ajuda_CallbackOuManual(ByVal prog As TipoPrograma, ByVal comCallback As Boolean, ByVal manual As String)
        ' HttpContext.Current must be set before the help button is clicked, so the help screen
        ' can read the Referer from PedidoDoHost.
        HttpContext.Current = New HttpContext(New PedidoDoHost)
        Dim pedidos As New List(Of String)
        ' pedidos.Add records each string the host callback receives. Passing Nothing makes Abre
        ' use the overload without a callback.
        Dim f = Abre(prog, If(comCallback, New Action(Of String)(AddressOf pedidos.Add), Nothing))
        f.btAjuda.PerformClick()

        Dim ajuda = Aberto(Of JAjudaImportarManuais)()
        If manual Is Nothing Then
            ' With a callback (SASE case), the topic is passed wrapped in double quotes and no
            ' help screen opens.
            Assert.Equal({"""importar manuais escolares"""}, pedidos)
            Assert.Null(ajuda)
            Return
        End If
        ' In the other cases the callback is not called: SEOEcontabilidade ignores the callback it
        ' was given and shows the ALUNOS manual.
        Assert.Empty(pedidos)
        ' Only the start of the address up to "?v=" is checked, because the text after it is not
        ' fixed by the test.
        Assert.StartsWith("http://escola.pt/inovar/Manuais/" & manual & "?v=", ajuda.HtmlBox1.Url)
        ajuda.btImprimir.PerformClick()
        Assert.Equal(1, ajuda.HtmlBox1.PrintCount)
    End Sub
End Class
