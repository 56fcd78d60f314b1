' A form for maintaining the list of manual states. It loads each EstadoManuais from ManuaisGeral
' into LVEstados as one row, with a read-only description TextBox and an Activo CheckBox, and
' keeps the model object in the row's Tag. Clicking a description makes it editable until Enter is
' pressed; new rows start with Id 0. Deleting asks for confirmation, asks the service whether the
' state may go, removes it at once and logs it with the context given to PopulateForm. Saving
' copies every row's control values into its tagged object, sends the whole list in one call, then
' closes the form.
Imports System.Drawing
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services
Imports InovarMais.Core.Web

Public Class JConfEstadosManuais
    Inherits FormBase

    Dim sManuais As New ManuaisGeral
    Dim dirtyWarning As New WarningOnDirty
    Dim IP As String = ""
    Dim Username As String = ""
    Dim AnoLetivo As Integer
    Dim AnoEconomico As Integer

    ''' <summary>
    ''' Call this before any delete: ApagadaEstadoLog builds its log from the IP, user and years
    ''' stored here. Dirty warnings are off while the list is filled and switched back on
    ''' afterwards.
    ''' </summary>
    Public Sub PopulateForm(AnoLetivo As Integer, AnoEconomico As Integer, IP As String, Username As String)
        Me.Cursor = Cursors.WaitCursor
        dirtyWarning.SetWarningsToEnableTo(False)
        dirtyWarning.SetOriginalWarningControlTemplate()

        PreencheLV()
        Me.Username = Username
        Me.IP = IP
        Me.AnoLetivo = AnoLetivo
        Me.AnoEconomico = AnoEconomico
        dirtyWarning.SetWarningsToEnableTo(True)
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub PreencheLV()
        Me.Cursor = Cursors.WaitCursor
        LVEstados.Items.Clear()
        For Each r In sManuais.GetEstados
            AddRow(r)
        Next
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub AddRow(r As EstadoManuais)

        ' Count is read before the row is added, so the first row (Count 0) is white, the second
        ' (Count 1) light gray, and so on.
        Dim BkClr = If(LVEstados.Items.Count Mod 2 = 0, Color.White, Color.FromArgb(240, 240, 240))


        ' The row starts with no text; the TextBox and CheckBox are added in that order.
        ' btGravar_Click later finds them through cDescricao.Index and cActivo.Index, so this
        ' order must match those columns.
        Dim lItem As New ListViewItem(New String() {})
        Dim textBox As TextBox = FormatTextBox(BkClr)
        textBox.Name = "txtDescricao"
        Dim checkboxActivo As New CheckBox
        checkboxActivo.CheckAlign = ContentAlignment.MiddleCenter

        lItem.SubItems.Add(textBox)
        lItem.SubItems.Add(checkboxActivo)
        lItem.Tag = r
        lItem.BackColor = BkClr
        lItem.ForeColor = System.Drawing.Color.DimGray

        lItem.Font = New Font(Me.Font, FontStyle.Regular)
        LVEstados.Items.Add(lItem)
        lItem.Update()

        ' The TextBox's Tag points back to its row, so EditaTextBox can select the row that was
        ' clicked.
        textBox.Text = r.Descricao
        textBox.Tag = lItem
        checkboxActivo.Checked = r.Activo
    End Sub

    Private Function FormatTextBox(icolor As Color) As TextBox
        Dim textBox As New TextBox
        textBox.BorderColor = Color.Transparent
        textBox.ForeColor = System.Drawing.Color.DimGray
        textBox.ReadOnly = True
        textBox.BackColor = icolor
        ' Click unlocks the box with a red border; Enter restores the transparent border and
        ' read-only state. The typed text stays in the box until btGravar_Click reads it.
        AddHandler textBox.Click, AddressOf EditaTextBox
        AddHandler textBox.EnterKeyDown, AddressOf ConcluiEdicaoTextBox
        Return textBox
    End Function

    Private Sub EditaTextBox(sender As Object, e As EventArgs)
        Dim textbox = TryCast(sender, TextBox)
        If textbox Is Nothing Then
            Return
        End If

        textbox.BorderColor = Color.Firebrick
        textbox.ReadOnly = False
        textbox.SelectAll()
        Dim item = CType(textbox.Tag, ListViewItem)
        LVEstados.SelectedItem = item
    End Sub

    Private Sub ConcluiEdicaoTextBox(sender As Object, e As EventArgs)
        Dim textbox = TryCast(sender, TextBox)
        If textbox Is Nothing Then
            Return
        End If

        RepoeFormatTextBox(textbox)
    End Sub

    Private Sub RepoeFormatTextBox(txt As TextBox)
        txt.BorderColor = Color.Transparent
        txt.ReadOnly = True
    End Sub

    Private Sub btNovoEstado_Click(sender As Object, e As EventArgs) Handles btNovoEstado.Click
        ' Id 0 marks a state that is not stored yet; SaveEstados receives it with that Id.
        Dim newEstado As New EstadoManuais(0, "", True)
        AddRow(newEstado)
        ' AddRow always appends, so the last item is the row just created.
        Dim item = LVEstados.Items(LVEstados.Items.Count - 1)
        Dim subItem = TryCast(item.SubItems(cDescricao.Index), Gizmox.WebGUI.Forms.ListViewItem.ListViewSubControlItem)
        Dim txtBox As TextBox = TryCast(subItem.Control, TextBox)
        txtBox.BorderColor = Color.Firebrick
        txtBox.ReadOnly = False
        txtBox.SelectAll()
        LVEstados.SelectedItem = item
    End Sub

    Private Sub btnApagaEstado_Click(sender As Object, e As EventArgs) Handles btnApagaEstado.Click
        Dim item = LVEstados.SelectedItem

        If item Is Nothing Then
            Utils.MostraMessageBox("Selecione o estado a apagar!", "AVISO")
            Return
        End If

        Dim pergunta = New MyYesOrNoMessageBox
        pergunta.TituloMensagem = "Apagar"
        pergunta.ConteudoMensagem = "Apagar Registo seleccionado ?"
        AddHandler pergunta.BotaoSimClicked, New MyYesOrNoMessageBox.BotaoSimClickedEventHandler(AddressOf ApagaEstado)

        pergunta.ShowDialog()
    End Sub

    Private Sub ApagaEstado()
        Me.Cursor = Cursors.WaitCursor
        ' Uses whatever row is selected when the user confirms, not a row captured when the dialog
        ' opened.
        Dim msg = ApagadaEstadoLog(LVEstados.SelectedItem)
        If msg <> "" Then
            Utils.MostraMessageBox(msg, "AVISO")
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Function ApagadaEstadoLog(item As ListViewItem) As String
        Dim estado = TryCast(item.Tag, EstadoManuais)

        If estado Is Nothing Then
            Return "Selecione o estado a anular!"
        End If

        ' The delete and the log entry happen only when CheckPodeApagarEstadoManual allows it;
        ' otherwise the refusal is returned.
        If sManuais.CheckPodeApagarEstadoManual(estado.IdEstado) Then
            sManuais.ApagaEstado(estado.IdEstado)
            LVEstados.Items.Remove(item)

            ' For Id 3, description "Velho" and Activo False, this gives "Estado com ID 3,
            ' descricao Velho, não ativo."; with Activo True the "não" is left out.
            Dim detalhes As String = "Estado com ID " & estado.IdEstado & ", descricao " & estado.Descricao & "," & If(estado.Activo, "", " não") & " ativo."
            Dim cabecalho As String = "Estado dManual Escolar Apagado"
            Dim dadosLog As New DadosLog(detalhes, cabecalho, "", Nothing)
            Dim logServ As New ManuaisLog(TipoPrograma.SASE, estado.IdEstado, dadosLog, AnoEconomico, AnoLetivo, IP, Username)
            logServ.SaveLog("GESTÃO STOCKS APAGAR ESTADO MANUAL ESCOLAR")
        Else
            Return "O estado " & estado.Descricao & " está a ser utilizado e não pode ser apagado!"
        End If
        Return ""
    End Function

    Private Sub btGravar_Click(sender As Object, e As EventArgs) Handles btGravar.Click
        Dim Estados As New List(Of EstadoManuais)
        ' Rows removed by ApagaEstado are already gone from the list and are not sent here. Every
        ' remaining row overwrites Descricao and Activo on its tagged object, even if it was not
        ' edited.
        For Each item As ListViewItem In LVEstados.Items
            Dim estado = CType(item.Tag, EstadoManuais)
            Dim subItem0 = TryCast(item.SubItems(cDescricao.Index), Gizmox.WebGUI.Forms.ListViewItem.ListViewSubControlItem)
            Dim txtBox As TextBox = TryCast(subItem0.Control, TextBox)

            Dim subItem1 = TryCast(item.SubItems(cActivo.Index), Gizmox.WebGUI.Forms.ListViewItem.ListViewSubControlItem)
            Dim chkBox As CheckBox = TryCast(subItem1.Control, CheckBox)

            estado.Descricao = txtBox.Text
            estado.Activo = chkBox.Checked
            Estados.Add(estado)
        Next
        Me.Cursor = Cursors.WaitCursor
        sManuais.SaveEstados(Estados)
        MyMsg.W("Gravação Completa")
        Me.Cursor = Cursors.Default
        ' Closes and disposes the form through BtFechar_Click.
        BtFechar.PerformClick()
    End Sub

    Private Sub BtFechar_Click(sender As Object, e As EventArgs) Handles BtFechar.Click
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub JConfEstadosManuais_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Ties the dirty warning to btGravar and watches the whole form for changes.
        dirtyWarning.SetWarningControl(btGravar)
        dirtyWarning.SetControlsToHandlerWhenDirty(New Gizmox.WebGUI.Forms.Control() {Me})
    End Sub

End Class
