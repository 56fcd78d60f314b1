' Drives a Visual WebGUI form that edits an existing school textbook (`Manual`) or creates a new
' one. The caller must run `PopulateForm` first; it fills the controls from `dto` and collapses
' the layout for existing records. `btGravar_Click` validates the inputs and then takes one of
' three save paths, which are chosen by `Novo`, `Fk_AnoEscolar` and whether the ISBN changed. When
' an ISBN clash is found, the save is deferred to `ConfirmarGravar` through a yes/no prompt.
' `btAssociarEscola_Click` switches an existing record into new-record mode on a copy, and every
' successful save closes the form, raises `GravouDados` and then detaches its handlers.
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services

Public Class JEditarManualGeral

    ''' <summary>
    ''' Service used for every save and for the duplicate ISBN check.
    ''' </summary>
    Dim sManuais As New Services.ManuaisGeral
    ''' <summary>
    ''' Record bound to the form. `PopulateForm` replaces it, and `btAssociarEscola_Click` replaces
    ''' it again with a copy.
    ''' </summary>
    Public dto As New Manual
    ''' <summary>
    ''' Chooses the save path and whether the upper and lower panels show. It is only ever set to
    ''' True, either when `IDManual` is 0 or by `btAssociarEscola_Click`.
    ''' </summary>
    Public Novo As Boolean = False

    ''' <summary>
    ''' Layout captured before `PopulateForm` collapses the panels, so that `btAssociarEscola_Click`
    ''' can restore it.
    ''' </summary>
    Dim PosInicialPnlCentro As Integer
    Dim PosInicialPnlInferior As Integer
    Dim PosInicialPnlSuperior As Integer
    ''' <summary>
    ''' This initial value is overwritten in `PopulateForm` before any collapsing, so the restore
    ''' uses the full height.
    ''' </summary>
    Dim AlturaInicial As Integer = Me.Height

    Dim dirtyWarning As New WarningOnDirty

    Dim IP As String = ""
    Dim Username As String = ""
    Dim AnoLetivo As Integer
    Dim AnoLetivoTexto As String = ""
    Dim AnoEconomico As Integer
    Dim Prog As TipoPrograma

    Private TipoUtilizadorProgramaInovar As Boolean

    ''' <summary>
    ''' Raised once after a successful save. `DisposeHandlers` then removes its subscribers.
    ''' </summary>
    Public Event GravouDados()


    Public Sub PopulateForm(ByVal Programa As TipoPrograma, ByVal dto As Manual, ByVal DTAnos As DataTable,
                            ByVal DTEscolas As DataTable, ByVal AnoLetivo As Integer, ByVal AnoEconomico As Integer,
                            ByVal AnoLetivoTexto As String, ByVal IP As String, ByVal Username As String,
                            ByVal TipoUtilizadorProgramaInovar As Boolean)

        ' With no record the form is left unfilled and the dirty warnings stay in their current
        ' state.
        If dto Is Nothing Then Return
        PosInicialPnlCentro = PnlCentro.Top
        PosInicialPnlInferior = PnlInferior.Top
        PosInicialPnlSuperior = PnlSuperior.Top
        AlturaInicial = Me.Height

        Cursor = Cursors.WaitCursor

        ' Warnings are off while the controls are filled, so programmatic text changes don't mark
        ' the form dirty. They are switched back on after the layout is set.
        dirtyWarning.SetWarningsToEnableTo(False)
        dirtyWarning.SetOriginalWarningControlTemplate()

        Me.dto = dto
        Prog = Programa
        Me.IP = IP
        Me.Username = Username
        Me.AnoLetivo = AnoLetivo
        Me.AnoLetivoTexto = AnoLetivoTexto
        Me.AnoEconomico = AnoEconomico
        Me.TipoUtilizadorProgramaInovar = TipoUtilizadorProgramaInovar

        If dto.IDManual = 0 Then Novo = True
        ' The combos are bound before `SelectedValue` is assigned below, so the stored IDs can
        ' match rows.
        PreencheCmbAno(DTAnos)
        PreencheCmbEscola(DTEscolas)
        txtTitulo.Text = dto.Titulo
        txtEditora.Text = dto.Editora
        txtDisciplina.Text = dto.Disciplina
        txtISBN.Text = dto.ISBN
        txtPreco.Text = dto.PrecoReferencia
        txtAutores.Text = dto.Autores
        txtCodigo.Text = dto.Codigo


        chkAtivo.Checked = dto.Ativo

        cmbAno.SelectedValue = dto.DevCodigoIdAno()
        cmbEscola.SelectedValue = dto.IDEscola

        If Novo Then
            PnlSuperior.Visible = True
            PnlInferior.Visible = True
            btAssociarEscola.Visible = False
        Else
            PnlSuperior.Visible = False
            PnlInferior.Visible = False
            btAssociarEscola.Visible = True
            PnlCentro.Top = PnlSuperior.Top
            ' Example: at height 500 with panel heights 60 and 40, the form shrinks to 400 and
            ' `PnlCentro` moves up into `PnlSuperior`'s place.
            Me.Height = Me.Height - (PnlInferior.Height + PnlSuperior.Height)
        End If

        dirtyWarning.SetWarningsToEnableTo(True)

        Cursor = Cursors.Default


    End Sub

    ''' <summary>
    ''' `DTAnos` must have columns "ID" and "Valor". `PreencheCmbEscola` expects the same shape.
    ''' </summary>
    Private Sub PreencheCmbAno(ByVal DTAnos As DataTable)
        cmbAno.DataSource = DTAnos
        cmbAno.ValueMember = "ID"
        cmbAno.DisplayMember = "Valor"
    End Sub

    Private Sub PreencheCmbEscola(ByVal DTEscolas As DataTable)
        cmbEscola.DataSource = DTEscolas
        cmbEscola.ValueMember = "ID"
        cmbEscola.DisplayMember = "Valor"
    End Sub


    Private Sub btGravar_Click(sender As Object, e As EventArgs) Handles btGravar.Click

        ' Checks run in order; the first failure shows a warning and returns before `dto` is
        ' touched.
        If String.IsNullOrWhiteSpace(txtTitulo.Text) Then
            MyMsg.W("Não pode gravar manuais sem título.")
            Return
        ElseIf Not IsNumeric(txtPreco.Text) Then
            MyMsg.W("Não introduziu um valor válido")
            Return
        ElseIf String.IsNullOrWhiteSpace(txtISBN.Text) Then
            MyMsg.W("Indique o ISBN")
            Return
        ElseIf cmbAno.SelectedValue Is Nothing Or CInt(cmbAno.SelectedValue) = 0 Then
            MyMsg.W("Indique o Ano Escolar")
            Return
        ElseIf cmbEscola.SelectedValue Is Nothing Or CInt(cmbEscola.SelectedValue) = 0 Then
            MyMsg.W("Indique A Escola")
            Return
        End If

        Dim CodigoAno As Integer = CInt(cmbAno.SelectedValue)

        ' The ISBN typed in the box. It is compared with dto.ISBN below to tell whether the ISBN
        ' was changed.
        Dim isbnNovo As String
        isbnNovo = txtISBN.Text


        '-- preenche DTO
        With dto
            ' These fields are copied for every path. ISBN, year and school are set per path
            ' below.
            .Titulo = txtTitulo.Text
            .Editora = txtEditora.Text
            .Autores = txtAutores.Text
            .Codigo = txtCodigo.Text
            .PrecoReferencia = txtPreco.Text
            .Disciplina = txtDisciplina.Text
        End With


        ' Text identifying the origin of the change, passed to each save call.
        Dim Extra As String = IP & " » " & Username

        If Not Novo Then

            ' For an existing record with no school year, the year is taken from the selected
            ' code, and the reference year defaults to the same value. The typed ISBN is kept.
            If dto.Fk_AnoEscolar = 0 Then
                '----  Manuais 106 - novo manual

                dto.ISBN = isbnNovo
                ' The year fields come from the selected year code. The reference year then falls
                ' back to that year when it is 0.
                dto.AtualizaAnoTipoEnsinoPeloCodigoAno(CodigoAno)

                If dto.Fk_AnoEscolarRef = 0 Then
                    dto.Fk_AnoEscolarRef = dto.Fk_AnoEscolar
                End If

                sManuais.SaveManual(dto, Extra)

            Else
                '-- update de manual existente 
                If Not isbnNovo = dto.ISBN Then

                    '-- verifica se já existe manual com mesmo ano e ISBN, 
                    '-- se existir, pergunta se quer continuar. (ir buscar info) 
                    '-- se quiser continuar ou não existir avança
                    '-- update de manual existente (update preco e quantidade)

                    Dim ExisteManual As Boolean

                    ' Checks the new ISBN against the record's current school year.
                    ExisteManual = sManuais.VerificaLivroExiste(isbnNovo, dto.Fk_AnoEscolar)

                    Dim msg As String
                    msg = ("Já existe um manual com o mesmo ISBN e ano. " & vbCrLf & " Se continuar irá " _
                    & "substituir a informação existente nesse manual. " _
                          & vbCrLf & " Deseja Continuar?")
                    ' On a clash the save moves to `ConfirmarGravar`, which gets `dto` as its
                    ' argument. Returning here means nothing else runs until the user answers.
                    If ExisteManual Then
                        '-- perguntar se avança
                        MyMsg.YN(msg, AddressOf ConfirmarGravar, dto)
                        Return
                    Else
                        dto.ISBN = isbnNovo
                        dto.AtualizaAnoTipoEnsinoPeloCodigoAno(CodigoAno)
                        sManuais.SaveManual(dto, Extra)
                        Me.Close()
                        Me.Dispose()
                        RaiseEvent GravouDados()
                        DisposeHandlers()
                    End If

                Else

                    ' ISBN unchanged, so only the year fields are recalculated before saving.
                    dto.AtualizaAnoTipoEnsinoPeloCodigoAno(CodigoAno)
                    sManuais.SaveManual(dto, Extra)

                End If

            End If

        Else
            '-- preenche DTO
            dto.Ativo = chkAtivo.Checked
            ' A new record takes its school, active flag and ISBN from the controls, and `Preco`
            ' starts equal to `PrecoReferencia`.
            dto.IDEscola = CInt(cmbEscola.SelectedValue)
            dto.Preco = dto.PrecoReferencia
            dto.ISBN = txtISBN.Text
            dto.AtualizaAnoTipoEnsinoPeloCodigoAno(CodigoAno)

            If dto.Fk_AnoEscolarRef = 0 Then
                dto.Fk_AnoEscolarRef = dto.Fk_AnoEscolar
            End If

            Dim sMsgSave As String
            ' An empty result means the save went through. Any other text is shown and the form
            ' stays open for correction.
            sMsgSave = sManuais.VerificaGravaManual(dto, Extra)

            If Not sMsgSave = "" Then
                Utils.MostraMessageBox(sMsgSave, "AVISO")
                Return
            End If

        End If


        Dim sMsg As String
        ' Logging happens only for Inovar users. The message reads as a modification when the
        ' record has a positive `ID_ManualEscolarAnoLetivo` after saving.
        If TipoUtilizadorProgramaInovar Then
            sMsg = "Inserido um Novo Manual"
            If dto.ID_ManualEscolarAnoLetivo > 0 Then sMsg = "Manual escolar modificado"
            Dim ddl As New DadosLog("", sMsg, "", Nothing)
            Dim NewLog As New Services.ManuaisLog(Prog, dto.ID_ManualEscolarAnoLetivo, ddl, AnoEconomico, AnoLetivo, IP, Username)

            NewLog.SaveLog("EDITAR MANUAL ESCOLAR POR UTILIZADOR INOVAR")

        End If

        ' The event is raised before `DisposeHandlers`, so subscribers are notified once and then
        ' detached.
        Me.Close()
        Me.Dispose()
        RaiseEvent GravouDados()
        DisposeHandlers()

    End Sub

    ''' <summary>
    ''' Yes-callback for the ISBN clash prompt. It still reads `cmbAno` and `txtISBN`, so it depends
    ''' on the form's controls at the time it runs.
    ''' </summary>
    Private Sub ConfirmarGravar(ByVal Man1 As Object)

        Dim m As Manual = CType(Man1, Manual)
        ' The ISBN before overwriting, kept for the log text that names both ISBNs.
        Dim NOldISBN As String = m.ISBN

        Dim CodigoAno As Integer = CInt(cmbAno.SelectedValue)

        m.ISBN = txtISBN.Text
        m.AtualizaAnoTipoEnsinoPeloCodigoAno(CodigoAno)
        Dim Extra As String = IP & " » " & Username


        sManuais.SaveManual(m, Extra)

        Dim sMsg As String


        If TipoUtilizadorProgramaInovar Then
            sMsg = "Manual escolar modificado" & " - ISBN " & m.ISBN & " com os dados do manual com ISBN " & NOldISBN
            Dim ddl As New DadosLog("", sMsg, "", Nothing)
            Dim NewLog As New Services.ManuaisLog(Prog, dto.ID_ManualEscolarAnoLetivo, ddl, AnoEconomico, AnoLetivo, IP, Username)

            NewLog.SaveLog("EDITAR MANUAL ESCOLAR POR UTILIZADOR INOVAR")

        End If

        Me.Close()
        Me.Dispose()
        RaiseEvent GravouDados()
        DisposeHandlers()

    End Sub


    ''' <summary>
    ''' Walks the invocation list of the backing delegate VB declares for `GravouDados` and removes
    ''' each handler. With no subscribers it returns at once.
    ''' </summary>
    Private Sub DisposeHandlers()

        If GravouDadosEvent Is Nothing Then Return
        For Each d As [Delegate] In GravouDadosEvent.GetInvocationList
            RemoveHandler GravouDados, DirectCast(d, GravouDadosEventHandler)
        Next

    End Sub

    ''' <summary>
    ''' Turns an existing record into a new one for a different school, keeping the same book data.
    ''' </summary>
    Private Sub btAssociarEscola_Click(sender As Object, e As EventArgs) Handles btAssociarEscola.Click

        btAssociarEscola.Visible = False
        Novo = True

        ' Restores the height and centre-panel position captured in `PopulateForm`.
        Me.Height = AlturaInicial
        PnlCentro.Top = PosInicialPnlCentro

        PnlSuperior.Visible = True
        PnlInferior.Visible = True

        ' Clears the school, so the user must pick one; `btGravar_Click` rejects 0.
        cmbEscola.SelectedValue = 0

        ' The book-identifying fields are locked. Only price, year, school and active state stay
        ' editable.
        txtTitulo.ReadOnly = True
        txtDisciplina.ReadOnly = True
        txtAutores.ReadOnly = True
        txtEditora.ReadOnly = True
        txtISBN.ReadOnly = True
        txtCodigo.ReadOnly = True

        Dim OldDto As Manual = dto

        ' The copy carries over title, publisher, ISBN, authors, code, reference price,
        ' discipline, years and price, with 0 as its first argument. Because `Novo` is True,
        ' saving goes through `VerificaGravaManual`.
        Dim NewDto As New Manual(0, OldDto.Titulo, OldDto.Editora, OldDto.ISBN, OldDto.Autores,
                                 OldDto.Codigo, OldDto.PrecoReferencia, OldDto.Disciplina, OldDto.Fk_AnoEscolarRef,
                                 0, OldDto.AnoLetivo, 0, True, 0, False, False, OldDto.Fk_AnoEscolar, OldDto.Preco,
                                 True)

        dto = NewDto

        ' Resets the dirty baseline, so the switch itself doesn't count as an unsaved edit.
        dirtyWarning.SetOriginalWarningControlTemplate()

    End Sub

    Private Sub JEditarManualGeral_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Ties `btGravar` to the dirty state and watches every control under the form.
        dirtyWarning.SetWarningControl(btGravar)
        dirtyWarning.SetControlsToHandlerWhenDirty(New Control() {Me})

    End Sub

End Class
