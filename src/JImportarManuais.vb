' Loads a list of school textbooks from a CSV or Excel file the user picks, shows them one per row
' with a check box, and saves the checked ones for the checked schools. The import buttons open
' the file dialog, and FileOk checks the extension and starts Iniciar as an async task. Iniciar
' fills lst through ImportarManuaisCSV or ImportarDeExcel, and PreencheLV then redraws the list
' from lst and reloads the school list. Both importers parse rows with the validator chosen by the
' rdRegular radio button and collect messages in ErrosImportar. Saving goes through a yes/no
' prompt to ConfirmaImportar, which sets Guardado and Sucesso for the caller; PopulateForm must
' run first because it sets the school year, the log identity and the form heights.
Imports System.Drawing
Imports ManuaisEscolares.Services
Imports ManuaisEscolares.Models
Imports Gizmox.WebGUI.Forms

Public Class JImportarManuais : Inherits InovarMais.Core.Web.FormBase

    Dim sManuais As New Services.ManuaisGeral
    ''' <summary>
    ''' Filled by the importers, which replace it as a whole at the end of a run, and read by
    ''' PreencheLV to build the rows.
    ''' </summary>
    Public lst As New List(Of Models.Manual)
    Public DTTipos As New DataTable
    ''' <summary>
    ''' Guardado becomes True once a save has been attempted; Sucesso is True only when the save
    ''' service returned no error text.
    ''' </summary>
    Public Guardado As Boolean = False
    Public Sucesso As Boolean = False
    ''' <summary>
    ''' Rebuilt on every PreencheLV call from the school dictionary, and bound to chkLstEscolas with
    ''' ID as the value.
    ''' </summary>
    Dim DTEscolas As DataTable
    Dim DicEscolas As Dictionary(Of Integer, String)

    Private AnoLetivo As Integer
    ''' <summary>
    ''' Form heights with and without the school list, so the form can grow when an import has rows
    ''' and shrink when it has none.
    ''' </summary>
    Private AlturaOriginal As Integer
    Private AlturaAlterada As Integer
    Private dirtyWarning As New WarningOnDirty
    Private AnoLetivoTexto As String = ""
    ''' <summary>
    ''' Built in Init as "Ip » Username" and passed to the save service.
    ''' </summary>
    Private NomeUtilizadorParaLOGS As String = ""
    Private AnoEconomico As Integer
    Private Prog As TipoPrograma
    Private Ip As String = "", Username As String = "" 'variaveis para guardar nos logs

    ''' <summary>
    ''' This overload stores the help callback; the other leaves it Nothing, so btAjuda opens the
    ''' local help form instead.
    ''' </summary>
    Public Sub PopulateForm(Programa As TipoPrograma, anoLetivo As Integer, AnoEconomico As Integer,
                        AnoLetivoTexto As String, Ip As String, Username As String, onShowManualAjuda As Action(Of String))
        _onShowManualAjuda = onShowManualAjuda
        Init(Programa, anoLetivo, AnoEconomico, AnoLetivoTexto, Ip, Username)
    End Sub

    Public Sub PopulateForm(Programa As TipoPrograma, anoLetivo As Integer, AnoEconomico As Integer,
                        AnoLetivoTexto As String, Ip As String, Username As String)
        Init(Programa, anoLetivo, AnoEconomico, AnoLetivoTexto, Ip, Username)
    End Sub

    Private Sub Init(Programa As TipoPrograma, anoLetivo As Integer, AnoEconomico As Integer, AnoLetivoTexto As String, Ip As String, Username As String)

        ' Warnings stay off while the fields and the height are set, so this setup is not taken as
        ' a user change.
        dirtyWarning.SetWarningsToEnableTo(False)
        dirtyWarning.SetOriginalWarningControlTemplate()

        Me.AnoLetivo = anoLetivo
        Me.AnoLetivoTexto = AnoLetivoTexto
        Me.Ip = Ip
        Me.Username = Username
        NomeUtilizadorParaLOGS = Ip & " » " & Username

        Me.AnoEconomico = AnoEconomico
        Prog = Programa

        ' Height is read here so AlturaOriginal includes chkLstEscolas; for example, a 600 high
        ' form with a 200 high list starts at 400.
        AlturaOriginal = Height
        AlturaAlterada = AlturaOriginal - chkLstEscolas.Height
        Height = AlturaAlterada

        dirtyWarning.SetWarningsToEnableTo(True)
    End Sub

    ''' <summary>
    ''' Turns the service's id-to-name dictionary into an ID/Valor table, dropping entries with an
    ''' empty name.
    ''' </summary>
    Private Sub CreateDataSourceEscolas()

        Cursor = Cursors.WaitCursor

        Dim sE As New Services.Escolas

        DTEscolas = New DataTable
        DTEscolas.Columns.Add("ID", GetType(Integer))
        DTEscolas.Columns.Add("Valor", GetType(String))

        DicEscolas = sE.DaDicIdNomeEscolaAgrupamento(True)
        For Each kp As KeyValuePair(Of Integer, String) In DicEscolas
            If kp.Value = "" Then
                Continue For
            End If
            DTEscolas.Rows.Add(kp.Key, kp.Value)
        Next

        ' Marks the new rows as unchanged before the table is bound.
        DTEscolas.AcceptChanges()
        Cursor = Cursors.Default
    End Sub

    Public _ErroBarraProgresso As String = ""

    ''' <summary>
    ''' Runs after the async import task and rebuilds the whole list from lst, showing any error
    ''' from Iniciar or from the parser first.
    ''' </summary>
    Private Sub PreencheLV()

        FillChkLstEscolas()

        If _ErroBarraProgresso <> "" Or ErrosImportar <> "" Then
            Utils.OpenPopupErrosProgressBar(_ErroBarraProgresso & ErrosImportar, "")
        End If

        Cursor = Cursors.WaitCursor
        LV_Manuais.Items.Clear()

        Dim ForeColor As Color = Color.DimGray
        For Each m As Manual In lst
            ' Items.Count is read before the row is added, so rows alternate white, light gray,
            ' white, starting with white.
            Dim corLinha As Color = If(LV_Manuais.Items.Count Mod 2 = 0, Color.White, Color.FromArgb(240, 240, 240))
            Dim chk As New CheckBox
            chk.BorderColor = Color.Transparent
            chk.CheckAlign = ContentAlignment.MiddleCenter
            chk.Checked = False

            Dim lvi As New ListViewItem
            ForeColor = Color.DimGray
            ' Invalid rows are painted red and get an unchecked, disabled box, so they can never
            ' be chosen for saving.
            If m.TemCamposInvalidos Then
                corLinha = Color.Red
                chk.Checked = False
                chk.Enabled = False
                chk.BackColor = corLinha
                ForeColor = Color.White
            End If

            ' The check box goes in as a sub control; VerificarVistos and AtivarVistos read it
            ' back through cImp.Index, so that column has to be the one holding the box.
            lvi.SubItems.Add(chk)
            lvi.SubItems.AddRange(New String() {m.Disciplina, m.DescAno, m.ISBN,
                                                        m.Titulo, m.Editora, m.Autores, m.PrecoStr})

            ' The Manual is kept in Tag so checked rows map back to their objects.
            lvi.Tag = m
            lvi.BackColor = corLinha
            lvi.Font = New Font(Me.Font, FontStyle.Regular)
            lvi.ForeColor = ForeColor

            LV_Manuais.Items.Add(lvi)
            lvi.Update()
        Next

        ' An empty result disables saving, hides the select-all box and the school list, and
        ' shrinks the form.
        If lst.Count = 0 Then
            btGravar.Enabled = False
            chkSeleccionar.Visible = False
            chkLstEscolas.Visible = False
            Height = AlturaAlterada
        Else
            btGravar.Enabled = True
            chkSeleccionar.Visible = True
            chkLstEscolas.Visible = True
            Height = AlturaOriginal
        End If

        Cursor = Cursors.Default
    End Sub

    Private Sub FillChkLstEscolas()
        CreateDataSourceEscolas()
        chkLstEscolas.DataSource = DTEscolas
        chkLstEscolas.DisplayMember = "Valor"
        chkLstEscolas.ValueMember = "ID"
    End Sub

    Private Sub btGravar_Click(sender As Object, e As EventArgs) Handles btGravar.Click

        MyMsg.YN("Deseja Guardar Manuais para o Ano Letivo " & AnoLetivoTexto & "  ?", AddressOf ConfirmaImportar)
    End Sub

    ''' <summary>
    ''' Walks the rows in display order and returns the Manual of each row whose check box is
    ''' ticked.
    ''' </summary>
    Public Function VerificarVistos() As List(Of Manual)

        Dim res As New List(Of Manual)

        For Each o As ListViewItem In LV_Manuais.Items

            Dim m As Manual = o.Tag
            Dim ctrl As Gizmox.WebGUI.Forms.Control = (CType(o.SubItems(cImp.Index), ListViewItem.ListViewSubControlItem)).Control
            Dim chk As CheckBox = TryCast(ctrl, CheckBox)

            If chk.Checked Then
                res.Add(m)
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Sets every box to activar except on invalid rows, which always stay unchecked; unticking
    ''' also clears every school.
    ''' </summary>
    Public Sub AtivarVistos(activar As Boolean)

        For Each o As ListViewItem In LV_Manuais.Items

            Dim m As Manual = TryCast(o.Tag, Manual)
            If m Is Nothing Then
                Continue For
            End If

            Dim ctrl As Gizmox.WebGUI.Forms.Control = (CType(o.SubItems(cImp.Index), ListViewItem.ListViewSubControlItem)).Control
            Dim chk As CheckBox = TryCast(ctrl, CheckBox)

            If m.TemCamposInvalidos Then
                chk.Checked = False
            Else
                chk.Checked = activar
            End If

        Next

        If Not activar Then
            AtivarTodasChkBoxDaLista(False)
        End If
    End Sub

    ''' <summary>
    ''' Requires at least one checked manual and one checked school; otherwise it warns and saves
    ''' nothing.
    ''' </summary>
    Public Sub ConfirmaImportar()

        Dim lstManuais As List(Of Manual) = VerificarVistos()
        If lstManuais.Count = 0 Then
            MyMsg.W("Não há nada a importar")
            Exit Sub
        End If

        Dim lstEscolas As List(Of Integer) = GetEscolasSelecionadas()
        If lstEscolas.Count = 0 Then
            MyMsg.W("Indique no minimo uma escola para os manuais selecionados")
            Exit Sub
        End If

        ' The Profissional flag is read from the radio button at save time, and already-saved
        ' manuals are always excluded.
        Dim Profissional = rdProfissional.Checked
        Dim IncluirManuaisJaGuardados As Boolean = False

        Dim strErr As String = ""
        Dim File = OpenFileDialog1.FileName
        Dim FileName As String = OpenFileDialog1.File.OriginalFileName

        ' The chosen file is read again so the log entry carries its name and bytes.
        Dim FileBytes() As Byte = System.IO.File.ReadAllBytes(File)
        Dim logD As New DadosLog("", "Importacoes de Manuais", FileName, FileBytes)

        ' The log entry is written whether or not the save returned errors.
        strErr = sManuais.SaveManuaisImportados(lstManuais, lstEscolas, Profissional, IncluirManuaisJaGuardados, NomeUtilizadorParaLOGS)
        Dim logs = New Services.ManuaisLog(Prog, logD, AnoEconomico, AnoLetivo, Ip, Username)
        logs.SaveLog("Registo de Importação/Alteração de Manuais")

        ' On error the form stays open with Guardado True and Sucesso False; on success it closes
        ' and disposes itself.
        If strErr <> "" Then

            Utils.OpenPopupErrosProgressBar(strErr, "")
            Guardado = True
            Sucesso = False
            Exit Sub
        End If

        Sucesso = True
        Me.Guardado = True
        Me.Close()
        Dispose()
    End Sub

    ''' <summary>
    ''' Both import buttons share this handler. The button's Tag names the expected file type and is
    ''' carried on the dialog Tag for FileOk.
    ''' </summary>
    Private Sub btImportar_Click(sender As Object, e As EventArgs) Handles btImportar.Click, btImportarExcel.Click

        Dim objBt As Button = TryCast(sender, Button)
        If objBt Is Nothing Then
            Exit Sub
        End If
        totalLidas = 0
        totalProcessadas = 0

        OpenFileDialog1.Tag = objBt.Tag
        Dim strTipo As String = objBt.Tag
        OpenFileDialog1.Title = "Manuais para o Ano Letivo - " & AnoLetivoTexto & " (" & strTipo & ")"

        OpenFileDialog1.ShowDialog()
    End Sub

    Private Sub OpenFileDialog1_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk

        ' The extension is the text after the last dot, so "lista.final.csv" gives "CSV", and a
        ' name with no dot is rejected.
        Dim strX() As String = OpenFileDialog1.File.OriginalFileName.Split(New Char() {"."c})
        Dim strTipo As String = OpenFileDialog1.Tag
        If strX.Length < 2 Then
            MyMsg.W("São permitidos apenas Ficheiros do tipo " & strTipo)
            Exit Sub
        End If

        Dim Ext As String = strX(strX.Length - 1).ToUpper()

        ' A CSV tag accepts only .csv, and an Excel tag only .xls or .xlsx; any other tag lets
        ' every extension through.
        If Ext <> "CSV" And strTipo = "CSV" Then
            MyMsg.W("São permitidos apenas Ficheiros do tipo CSV")
            Exit Sub
        End If

        If strTipo = "Excel" Then
            If Ext <> "XLS" And Ext <> "XLSX" Then
                MyMsg.W("São permitidos apenas Ficheiros do tipo Excel")
                Exit Sub
            End If
        End If

        ' Iniciar does the reading as a background task, and PreencheLV runs when the task
        ' finishes.
        StartAsyncTask(AddressOf Iniciar, AddressOf PreencheLV, 300, "", Nothing)

    End Sub

    ''' <summary>
    ''' Picks the importer by extension: CSV goes to the text parser and everything else to the
    ''' Excel path. Any exception is kept with its stack trace for PreencheLV to show, and Finally
    ''' marks the task finished in every case.
    ''' </summary>
    Private Sub Iniciar()

        _ErroBarraProgresso = ""
        Try

            Dim strX() As String = OpenFileDialog1.File.OriginalFileName.Split(New Char() {"."c})
            Dim Ext As String = strX(strX.Length - 1).ToUpper()
            If Ext = "CSV" Then
                ImportarManuaisCSV()
            Else
                ImportarDeExcel()
            End If

        Catch ex As Exception
            _ErroBarraProgresso = ex.Message & vbCrLf & vbCrLf & ex.StackTrace
        Finally
            SetAsyncTaskAsFinished()

        End Try

    End Sub

    ''' <summary>
    ''' Reads the first sheet of an .xls file with NPOI's HSSF reader and returns one string column
    ''' per cell position, with row 0 kept as data. An unreadable file or a missing sheet gives an
    ''' empty table.
    ''' </summary>
    Public Function LerExcelV2(ficheiro As String) As DataTable

        Dim Data As New DataTable
        Dim wb As NPOI.HSSF.UserModel.HSSFWorkbook

        Try
            Using fs = System.IO.File.OpenRead(ficheiro)
                wb = New NPOI.HSSF.UserModel.HSSFWorkbook(fs)
            End Using
        Catch ex As Exception
            Return New DataTable
        End Try


        Dim sheet As NPOI.SS.UserModel.ISheet = wb.GetSheet(wb.GetSheetName(0))
        If sheet Is Nothing Then
            Return New DataTable
        End If
        ' LastRowNum is zero-based, so the loop bound is inclusive.
        Dim rowCount As Integer = sheet.LastRowNum

        For rowIndex As Integer = 0 To rowCount
            Dim row As NPOI.SS.UserModel.IRow = sheet.GetRow(rowIndex)
            ' A blank row has no row object and is passed over.
            If row Is Nothing Then Continue For

            ' The columns are named "Col 1", "Col 2" and so on, from the cells in row 0 and from
            ' any later row with more cells than the columns so far.
            For j As Integer = Data.Columns.Count To row.Cells.Count - 1
                Data.Columns.Add("Col " & j + 1, GetType(String))
            Next
            Data.AcceptChanges()

            Data.Rows.Add(row.Cells.ToArray)

        Next
        Data.AcceptChanges()
        Return Data
    End Function

    ''' <summary>
    ''' Regular layout: column 0 holds year and subject, 1 the title, 2 the ISBN, 3 the authors, 4
    ''' the publisher and 5 the price. "4.º Ano - Matemática" splits into "4.º Ano"-style text,
    ''' giving Ano "4" from the first digit run, and Disciplina "Matemática". Fewer than 6 columns,
    ''' or a first column that does not split into exactly two parts, returns False.
    ''' </summary>
    Private Function LinhaCSV_ValidaRegular(Colunas() As String, ByRef Disciplina As String, ByRef Ano As String, ByRef ISBN As String,
                          ByRef Titulo As String, ByRef Editora As String, ByRef Autores As String, ByRef RPreco As Double, ByRef StrPreco As String) As Boolean

        If Colunas.Length < 6 Then
            Return False
        End If
        Dim Separador() As String = {".º Ano - "} 'Exemplo 4.º Ano - Matemática"
        Dim arrSeparado() As String = Colunas(0).Split(Separador, StringSplitOptions.None)
        If arrSeparado.Length <> 2 Then
            Separador = {"º Ano - "} 'Exemplo 3º Ano - Matemática"
            arrSeparado = Colunas(0).Split(Separador, StringSplitOptions.None)
        End If
        If arrSeparado.Length <> 2 Then
            Ano = "Desconhecido"
            Disciplina = "Desconhecido"

            Return False
        Else
            Ano = System.Text.RegularExpressions.Regex.Match(arrSeparado(0), "\d+").Value
            Disciplina = arrSeparado(1).Trim
        End If
        ISBN = Colunas(2)
        Titulo = Colunas(1)
        Editora = Colunas(4)
        Autores = Colunas(3)

        ' "12.50 €" becomes "12,50", which CDbl reads under the current culture. A non-numeric
        ' price does not fail the row: RPreco becomes 0, while StrPreco keeps the original text.
        Dim precoTexto As String = Colunas(5).Replace("€", "").Trim
        precoTexto = precoTexto.Replace(".", ",")
        StrPreco = precoTexto
        If Not IsNumeric(precoTexto) Then precoTexto = "0"
        RPreco = CDbl(precoTexto)

        Return True
    End Function

    ''' <summary>
    ''' Professional/recurring layout: 0 subject, 2 ISBN, 3 title, 4 publisher, 5 authors, 6 price;
    ''' column 1 is not read and Ano is left as the caller passed it. Unlike the regular layout, a
    ''' non-numeric price makes the row invalid.
    ''' </summary>
    Private Function LinhaCSV_ValidaProfissionalRecorrente(Colunas() As String, ByRef Disciplina As String, ByRef Ano As String, ByRef ISBN As String,
                          ByRef Titulo As String, ByRef Editora As String, ByRef Autores As String, ByRef RPreco As Double, ByRef StrPreco As String) As Boolean

        If Colunas.Length < 7 Then
            Return False
        End If
        Disciplina = Colunas(0).Trim
        ISBN = Colunas(2)
        Titulo = Colunas(3)
        Editora = Colunas(4)
        Autores = Colunas(5)

        Dim precoTexto As String = Colunas(6).Replace("€", "").Trim
        precoTexto = precoTexto.Replace(".", ",")
        StrPreco = precoTexto
        If Not IsNumeric(precoTexto) Then

            Return False
        End If
        RPreco = CDbl(precoTexto)

        Return True
    End Function


    ''' <summary>
    ''' Makes three copies of the manual: i = 0..2 gives DescAno 10, 11, 12 and RefAno 14, 15, 16.
    ''' RefAno is passed in two argument positions.
    ''' </summary>
    Public Function CriarLinhasPorAnoProfissionalRecorrente(Manual As Manual, Prof As Boolean, Rec As Boolean) As List(Of Manual)

        Dim lstRes As New List(Of Manual)
        Dim i As Integer

        Dim RefAno As Integer
        For i = 0 To 2
            RefAno = 14 + i
            Dim Ano As Integer = 10 + i

            ' Copies the text fields and prices from the source, takes Prof and Rec from the
            ' arguments, and marks each copy valid and available.
            Dim Mn As New Manual(0, Manual.Titulo, Manual.Editora, Manual.ISBN, Manual.Autores, "", Manual.PrecoReferencia, Manual.Disciplina, RefAno, Manual.IDEscola, Manual.AnoLetivo, 0.0,
                      True, 0, Prof, Rec, RefAno, Manual.Preco, True)
            Mn.DescAno = Ano.ToString()
            Mn.PrecoStr = Manual.PrecoStr
            Mn.Disponivel = True
            Mn.TemCamposInvalidos = False
            lstRes.Add(Mn)
        Next
        Return lstRes
    End Function

    ''' <summary>
    ''' Shared by both importers and reset by btImportar_Click. Header rows skipped with Continue
    ''' are not counted in the CSV path.
    ''' </summary>
    Dim totalLidas As Integer = 0
    Dim totalProcessadas As Integer = 0
    ''' <summary>
    ''' Reads ';'-separated fields that may be quoted, in the system default encoding, and turns
    ''' each data row into one or more Manual entries in a local list that replaces lst at the end.
    ''' </summary>
    Public Sub ImportarManuaisCSV()

        Dim sAnos As New AnosEscolares
        Dim File = OpenFileDialog1.FileName
        Dim delim As String = ";"
        ErrosImportar = ""

        Dim DIC As Dictionary(Of String, Integer) = sAnos.DaDicionarioAnosEscolaresIds

        Dim MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(File, System.Text.Encoding.Default)
        MyReader.TextFieldType = FileIO.FieldType.Delimited
        MyReader.Delimiters = New String() {delim}
        MyReader.HasFieldsEnclosedInQuotes = True

        totalLidas = 0
        totalProcessadas = 0
        Dim currentRow() As String
        Dim intLinha As Integer = 0
        Dim Regular As Boolean = rdRegular.Checked

        Dim lstManuais As New List(Of Manual)


        'Loop through all field
        While Not MyReader.EndOfData

            Try

                Dim Disciplina As String = ""
                Dim DescAno As String = ""
                Dim ISBN As String = ""
                Dim Titulo As String = ""
                Dim Editora As String = ""
                Dim Autores As String = ""
                Dim RPreco As Double = 0
                Dim StrPreco As String = ""


                currentRow = MyReader.ReadFields()

                If currentRow(0) = "Ano / Disciplina" Then
                    Continue While
                End If

                Dim LinhaCSVValida As Boolean = False
                If Regular Then
                    LinhaCSVValida = LinhaCSV_ValidaRegular(currentRow, Disciplina, DescAno, ISBN, Titulo, Editora, Autores, RPreco, StrPreco)
                Else
                    LinhaCSVValida = LinhaCSV_ValidaProfissionalRecorrente(currentRow, Disciplina, DescAno, ISBN, Titulo, Editora, Autores, RPreco, StrPreco)
                End If

                ' totalLidas is 1 while the second counted row is handled, so an invalid second
                ' row discards everything read so far and stops with a structure error, leaving
                ' lst empty.
                If Not LinhaCSVValida And totalLidas = 1 Then
                    ErrosImportar = "A Estrutura do Ficheiro Não é Válida para a Importação."
                    lstManuais.Clear()
                    Exit While
                End If

                Dim RefAno As Integer = 0
                ' Maps the year text to its id; an unknown year leaves RefAno at 0.
                DIC.TryGetValue(DescAno, RefAno)

                If LinhaCSVValida Then
                    ' intLinha stays 0 and fills the slot that
                    ' CriarLinhasPorAnoProfissionalRecorrente copies from IDEscola.
                    Dim m As New Manual(0, Titulo, Editora, ISBN, Autores, "", RPreco, Disciplina, RefAno, intLinha, AnoLetivo, 0,
                                      True, 0, False, False, RefAno, RPreco, True)
                    m.DescAno = DescAno
                    m.PrecoStr = If(StrPreco = "", 0.ToString("0.00"), StrPreco)
                    m.Disponivel = True
                    m.TemCamposInvalidos = False
                    totalProcessadas += 1
                    ' Only a regular row with a known year is added once. Every other valid row is
                    ' expanded into three copies for years 10, 11 and 12; a regular row with year
                    ' "4" missing from the dictionary also becomes three copies.
                    If Regular And RefAno > 0 Then
                        lstManuais.Add(m)
                    Else
                        lstManuais.AddRange(CriarLinhasPorAnoProfissionalRecorrente(m, rdProfissional.Checked, False))
                    End If
                Else
                    ' Invalid rows are still listed, flagged so PreencheLV paints them red, and
                    ' one or both messages are appended for the row.
                    Dim m As New Manual(0, Titulo, Editora, ISBN, Autores, "", 0, Disciplina, 0, intLinha, AnoLetivo, 0,
                                      True, 0, False, False, RefAno, RPreco, True)
                    m.DescAno = DescAno
                    m.PrecoStr = StrPreco
                    m.TemCamposInvalidos = True
                    lstManuais.Add(m)

                    If Not LinhaCSVValida Then ErrosImportar &= "O Manual '" & Titulo & "', tem preço " & StrPreco & " inválido" & vbCrLf
                    If RefAno = 0 Then ErrosImportar &= "O Manual '" & Titulo & "', o ano escolar " & DescAno & " não é válido" & vbCrLf
                End If
            Catch ex As FileIO.MalformedLineException

                ' A malformed line breaks into the debugger and is then skipped, but it is still
                ' counted.
                System.Diagnostics.Debugger.Break()
            End Try
            totalLidas += 1
        End While
        MyReader.Close()

        lst = lstManuais
    End Sub

    Private Sub chkSeleccionar_Click(sender As Object, e As EventArgs) Handles chkSeleccionar.Click
        AtivarVistos(chkSeleccionar.Checked)
    End Sub

    Private Sub chkLstEscolas_ItemCheck(objSender As Object, objArgs As ItemCheckEventArgs) Handles chkLstEscolas.ItemCheck

    End Sub

    ''' <summary>
    ''' Ticks or unticks every school in the list.
    ''' </summary>
    Private Sub AtivarTodasChkBoxDaLista(Estado As Boolean)

        For x As Integer = 0 To chkLstEscolas.Items.Count - 1
            chkLstEscolas.SetItemChecked(x, Estado)
        Next

    End Sub

    Public ErrosImportar As String = ""

    Private Sub LV_Manuais_Click(sender As Object, e As EventArgs) Handles LV_Manuais.Click

    End Sub

    ''' <summary>
    ''' Checked items are DataRowView rows of DTEscolas, whose first column is the school ID.
    ''' </summary>
    Private Function GetEscolasSelecionadas() As List(Of Integer)

        Dim selected = chkLstEscolas.CheckedItems
        Dim resp = New List(Of Integer)
        For Each dr As DataRowView In selected
            Dim IDEscola As Integer = dr.Row.ItemArray(0)
            resp.Add(IDEscola)
        Next
        Return resp

    End Function

    ''' <summary>
    ''' Returns the manuals whose DescAno is exactly "10", "11" or "12", as produced by the
    ''' three-year expansion.
    ''' </summary>
    Private Function ListaComAnosProfRecorrente() As List(Of Manual)

        Return lst.FindAll(Function(x) x.DescAno = "10" Or x.DescAno = "11" Or x.DescAno = "12")

    End Function


    ''' <summary>
    ''' .xls goes through LerExcelV2, which keeps the header row as data. .xlsx uses ExcelDataReader
    ''' with the first row as column names, so the header is not among the rows. Any other extension
    ''' goes to the binary reader.
    ''' </summary>
    Private Function LerExcel(filePath As String, Ext As String) As DataTable
        If Ext = "XLS" Then
            Return LerExcelV2(filePath) ' antigo IExcel
        Else
            Dim fs As System.IO.FileStream = System.IO.File.Open(filePath, IO.FileMode.Open, IO.FileAccess.Read)

            Dim reader As Excel.IExcelDataReader

            Try
                If Ext.ToUpper = "XLSX" Then
                    reader = Excel.ExcelReaderFactory.CreateOpenXmlReader(fs)
                Else
                    reader = Excel.ExcelReaderFactory.CreateBinaryReader(fs)
                End If

                reader.IsFirstRowAsColumnNames = True

                Dim result As DataSet = reader.AsDataSet()
                reader.Close()

                Dim Data As DataTable = result.Tables(0)

                Return Data

            Catch ex As Exception
                ' The file is closed and the error goes on to Iniciar, which shows it; lst keeps
                ' its previous contents.
                fs.Close()
                Throw
            End Try

        End If
    End Function

    ''' <summary>
    ''' Applies the same row rules as ImportarManuaisCSV to the first table of the workbook. A name
    ''' with no dot returns without touching lst.
    ''' </summary>
    Public Sub ImportarDeExcel()

        Dim sAnos As New AnosEscolares

        Dim FilePath = OpenFileDialog1.FileName
        Dim strX() As String = OpenFileDialog1.File.OriginalFileName.Split(New Char() {"."c})
        If strX.Length < 2 Then
            Exit Sub
        End If
        Dim Ext As String = strX(strX.Length - 1).ToUpper()

        Dim Data = LerExcel(FilePath, Ext)

        Dim DIC As Dictionary(Of String, Integer) = sAnos.DaDicionarioAnosEscolaresIds
        ' Sized one past the column count by VB's upper-bound rule and reused for every row; empty
        ' cells become "".
        Dim colValue(Data.Columns.Count) As String

        totalLidas = 0
        totalProcessadas = 0

        Dim intLinha As Integer = 0
        Dim Regular As Boolean = rdRegular.Checked

        Dim lstManuais As New List(Of Manual)
        ErrosImportar = ""

        For Each dr As DataRow In Data.Rows

            Try

                ' In the professional/recurring layout the first three rows are skipped as
                ' headings, and they are counted.
                If totalLidas < 3 And Not Regular Then
                    totalLidas += 1
                    Continue For
                End If

                Dim Disciplina As String = ""
                Dim DescAno As String = ""
                Dim ISBN As String = ""
                Dim Titulo As String = ""
                Dim Editora As String = ""
                Dim Autores As String = ""
                Dim RPreco As Double = 0
                Dim StrPreco As String = ""

                For i As Integer = 0 To (dr.ItemArray.Length - 1)
                    If dr(i) Is DBNull.Value Then
                        colValue(i) = ""
                    Else
                        colValue(i) = dr(i)
                    End If
                Next

                ' Unlike the CSV path, this skip also bypasses the totalLidas increment.
                If colValue(0) = "Ano / Disciplina" Then
                    Continue For
                End If
                Dim LinhaCSVValida As Boolean = False
                If Regular Then
                    LinhaCSVValida = LinhaCSV_ValidaRegular(colValue, Disciplina, DescAno, ISBN, Titulo, Editora, Autores, RPreco, StrPreco)
                Else
                    LinhaCSVValida = LinhaCSV_ValidaProfissionalRecorrente(colValue, Disciplina, DescAno, ISBN, Titulo, Editora, Autores, RPreco, StrPreco)
                End If

                ' Checked before each later row: if the first listed manual is invalid, the whole
                ' list is discarded with a structure error. An invalid first row that is also the
                ' last one stays listed in red.
                If lstManuais.Count > 0 Then
                    If lstManuais.FirstOrDefault.TemCamposInvalidos Then
                        ErrosImportar = "A Estrutura do Ficheiro Não é Válida para a Importação."

                        lstManuais.Clear()
                        Exit For
                    End If
                End If


                Dim RefAno As Integer = 0
                DIC.TryGetValue(DescAno, RefAno)

                If LinhaCSVValida Then
                    Dim m As New Manual(0, Titulo, Editora, ISBN, Autores, "", RPreco, Disciplina, RefAno, intLinha, AnoLetivo, 0,
                                      True, 0, False, False, RefAno, RPreco, True)
                    m.DescAno = DescAno
                    m.PrecoStr = If(StrPreco = "", 0.ToString("0.00"), StrPreco)
                    m.Disponivel = True
                    m.TemCamposInvalidos = False
                    totalProcessadas += 1
                    If Regular And RefAno > 0 Then
                        lstManuais.Add(m)
                    Else
                        lstManuais.AddRange(CriarLinhasPorAnoProfissionalRecorrente(m, rdProfissional.Checked, False))

                    End If
                Else
                    Dim m As New Manual(0, Titulo, Editora, ISBN, Autores, "", 0, Disciplina, 0, intLinha, AnoLetivo, 0,
                                      True, 0, False, False, RefAno, RPreco, True)
                    m.DescAno = DescAno
                    m.PrecoStr = StrPreco
                    m.TemCamposInvalidos = True
                    lstManuais.Add(m)
                    If Not LinhaCSVValida Then
                        ErrosImportar &= "O Manual '" & Titulo & "', tem preço " & StrPreco & " inválido" & vbCrLf
                    End If
                    If RefAno = 0 Then
                        ErrosImportar &= "O Manual '" & Titulo & "', o ano escolar " & DescAno & " não é válido" & vbCrLf
                    End If
                End If
            Catch ex As Exception
                ' A row that throws is reported by its first-column text, and the loop goes on
                ' with the next row.
                ErrosImportar &= "A linha '" & colValue(0) & "' não foi lida: " & ex.Message & vbCrLf
                If System.Diagnostics.Debugger.IsAttached Then System.Diagnostics.Debugger.Break()
            End Try
            totalLidas += 1

        Next

        lst = lstManuais

    End Sub

    ''' <summary>
    ''' Uses the host's help callback when one was given and the program is not SEOEcontabilidade;
    ''' otherwise it opens the local help form modally.
    ''' </summary>
    Private Sub btAjuda_Click(sender As Object, e As EventArgs) Handles btAjuda.Click
        If Prog <> TipoPrograma.SEOEcontabilidade AndAlso _onShowManualAjuda IsNot Nothing Then
            _onShowManualAjuda("""importar manuais escolares""")
        Else
            Dim fAjuda = New JAjudaImportarManuais()
            fAjuda.PopulateForm(Prog)
            fAjuda.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Ties the unsaved-changes warning to the save button and watches the manuals list and the
    ''' school list for changes.
    ''' </summary>
    Private Sub JImportarManuais_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.dirtyWarning.SetWarningControl(Me.btGravar)
        Me.dirtyWarning.SetControlsToHandlerWhenDirty(Me.LV_Manuais, Me.chkLstEscolas)
    End Sub

#Region "Plugin System"
    Dim _onShowManualAjuda As Action(Of String)
#End Region

End Class
