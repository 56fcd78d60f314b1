' Edits one Manual record (title, publisher, subject, ISBN, price, authors, code, active flag,
' year). PopulateForm must run first: it fills the year combo, stores the caller's context, copies
' the record into the controls and sets the combo from the record's year code. The save click
' checks the inputs and writes the edits back into the same dto. Only when Novo is False does it
' save through ManuaisGeral, optionally log, close the form and raise GravouDados. On load, the
' dirty-state warning is tied to the save button and watches the whole form.
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services
Imports InovarMais.core.web
Imports InovarMais.Core.Extensions
Imports Ext = InovarMais.Core.Extensions

Public Class JEditarManual
    Inherits FormBase
	Dim sManuais As New ManuaisGeral
	Public dto As Manual = New Manual
	Dim dirtyWarning As WarningOnDirty = New WarningOnDirty
	Public Novo As Boolean = False
    Private NomeUtilizadorParaLOGS As String = ""
    Private IP As String = ""
	Private NomeUtilizador As String = ""
    Private Prog As TipoPrograma
	Private TipoUtilizadorProgramaInovar As Boolean
    Private AnoEconomico As Integer
    Private AnoLetivo As Integer
	Public Event GravouDados()

    Public Shadows Sub PopulateForm(Programa As TipoPrograma, dto As Manual, DcEscolas As Dictionary(Of Integer, String), DcAnos As Dictionary(Of Integer, String), AnoLetivo As Integer, AnoEconomico As Integer, IP As String, UserName As String, TipoUtilizadorProgramaInovar As Boolean)

        ' A Nothing record leaves the form unfilled, including the year combo.
        If dto Is Nothing Then
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
		' Warnings are turned off while the controls are filled and turned back on at the end.
		dirtyWarning.SetWarningsToEnableTo(False)
		dirtyWarning.SetOriginalWarningControlTemplate()

        ' The combo needs its data source before cmbAno.SelectedValue is assigned further down.
        PreencheCmbAnos()


		Me.dto = dto
        Prog = Programa
		Me.TipoUtilizadorProgramaInovar = TipoUtilizadorProgramaInovar
        Me.IP = IP
		Me.NomeUtilizador = UserName
		Me.AnoLetivo = AnoLetivo
        Me.AnoEconomico = AnoEconomico

        txtTitulo.Text = dto.Titulo
        txtEditora.Text = dto.Editora
        txtDisciplina.Text = dto.Disciplina
        txtISBN.Text = dto.ISBN
		txtPreco.Text = dto.Preco
		txtAutores.Text = dto.Autores
		txtCodigo.Text = dto.Codigo

        chkAtivo.Checked = dto.Ativo

        Dim anoString As String = InovarMais.Core.Extensions.Collections.Dictionaries.Try(DcAnos, dto.Fk_AnoEscolar, "")
        If dto.Profissional = True Then
            anoString &= "-PROF"
        End If

        If dto.Recorrente = True Then
            anoString &= "-REC"
        End If

		Me.txtAnoRef.Text = InovarMais.Core.Extensions.Collections.Dictionaries.Try(DcAnos, dto.Fk_AnoEscolarRef, "")

        Me.txtEscola.Text = InovarMais.Core.Extensions.Collections.Dictionaries.Try(DcEscolas, dto.IDEscola, "")
        ' The log name is built as the IP, then " » ", then the user name, and is passed to
        ' SaveManual.
        Me.NomeUtilizadorParaLOGS = IP & " » " & UserName
		Me.cmbAno.SelectedValue = dto.DevCodigoIdAno()

		dirtyWarning.SetWarningsToEnableTo(True)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub PreencheCmbAnos()
        Dim sAnosEsc As New AnosEscolares

        Dim dt As New DataTable
		dt.Columns.Add("ID", GetType(Integer))
		dt.Columns.Add("Valor", GetType(String))

        Dim Dc As Dictionary(Of Integer, String) = sAnosEsc.DaDicionarioAnosEscolares()

        For Each Key As Integer In Dc.Keys
            dt.Rows.Add(Key, Dc(Key))
        Next

        ' These six fixed IDs are values the combo can return, and on save they reach
        ' AtualizaAnoTipoEnsinoPeloCodigoAno like any dictionary key.
        dt.Rows.Add(99014, "PROF-10")
        dt.Rows.Add(99015, "PROF-11")
        dt.Rows.Add(99016, "PROF-12")
        dt.Rows.Add(99914, "REC-10")
        dt.Rows.Add(99915, "REC-11")
        dt.Rows.Add(99916, "REC-12")

        ' A row labelled "Escolher ano" is added as the first choice.
        dt.InsertInNewRowAtPosition(0, 0, "Escolher ano")
        dt.AcceptChanges()
        cmbAno.DataSource = dt
        cmbAno.ValueMember = "ID"
        cmbAno.DisplayMember = "Valor"

    End Sub

	''' <summary>
	''' Checks run in order: title, price, ISBN, then school. Only a non-numeric price shows a
	''' message; an empty title, empty ISBN or IDEscola of 0 leaves silently.
	''' </summary>
	Private Sub btGravar_Click(sender As Object, e As EventArgs) Handles btGravar.Click

		If String.IsNullOrWhiteSpace(txtTitulo.Text) Then
			Exit Sub
		End If
		If IsNumeric(txtPreco.Text) = False Then
			MyMsg.W("Não introduziu um valor válido")
		Else
			If String.IsNullOrWhiteSpace(txtISBN.Text) Then
				Exit Sub
			Else
				If dto.IDEscola = 0 Then
					Exit Sub
				Else

					' CDbl cannot fail here because IsNumeric has already accepted the text.
					dto.Preco = CDbl(txtPreco.Text)
					dto.Ativo = chkAtivo.Checked

					' With nothing selected, SelectedValue is Nothing, and CInt turns it into 0.
					Dim Ic As Integer = CInt(Me.cmbAno.SelectedValue)

                    ' Disciplina, Autores and Editora are read-only as designed, so these copies
                    ' only happen if something makes them editable.
                    If txtDisciplina.ReadOnly = False Then
                        dto.Disciplina = txtDisciplina.Text
                    End If

                    If txtAutores.ReadOnly = False Then
                        dto.Autores = txtAutores.Text
                    End If

                    If txtEditora.ReadOnly = False Then
                        dto.Editora = txtEditora.Text
                    End If

                    ' For a new record the form closes without saving and without raising
                    ' GravouDados.
                    If Novo = False Then

						' The year fields are set from the combo code before the fallback below
						' reads Fk_AnoEscolar.
						dto.AtualizaAnoTipoEnsinoPeloCodigoAno(Ic)

						' For example, a record with Fk_AnoEscolarRef 0 and Fk_AnoEscolar 7 is
						' saved with Fk_AnoEscolarRef 7.
						If dto.Fk_AnoEscolarRef = 0 Then
							dto.Fk_AnoEscolarRef = dto.Fk_AnoEscolar
						End If

						sManuais.SaveManual(dto, NomeUtilizadorParaLOGS)

						Dim Detalhe As String = "Manual escolar modificado"

                        'Log de utilizador da Inovar
                        If TipoUtilizadorProgramaInovar = True Then
                            Dim dadosLog As New DadosLog("", Detalhe) With {.TargetId = dto.ID_ManualEscolarAnoLetivo}
                            Dim sLogManuais As New ManuaisLog(Prog, dto.ID_ManualEscolarAnoLetivo, dadosLog, AnoEconomico, AnoLetivo, IP, NomeUtilizador)

                            sLogManuais.SaveLog("EDITAR MANUAL ESCOLAR POR UTILIZADOR INOVAR")
                        End If

                        ' The event is raised after Close and Dispose, so handlers run once the
                        ' form is already gone.
                        Me.Close()
                        Me.Dispose()
                        RaiseEvent GravouDados()
					Else
						Me.Close()
						Me.Dispose()
					End If
				End If

			End If
		End If

	End Sub

	Private Sub DisposeHandlers()

		' GravouDadosEvent is the delegate field that VB creates behind the event. Each handler in
		' its invocation list is removed one at a time.
		If Not GravouDadosEvent Is Nothing Then
			For Each d As [Delegate] In GravouDadosEvent.GetInvocationList()
				RemoveHandler GravouDados, DirectCast(d, GravouDadosEventHandler)
			Next
		End If

	End Sub

	Private Sub JEditarManual_Load(sender As Object, e As EventArgs) Handles Me.Load
		' The save button is the warning's target, and the form itself is passed as the control to
		' watch for changes.
		Me.dirtyWarning.SetWarningControl(Me.btGravar)
		Me.dirtyWarning.SetControlsToHandlerWhenDirty(New Control() {Me})
	End Sub
End Class
