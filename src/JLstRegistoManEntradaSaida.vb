' Shows and edits the entry and exit movements of one school manual in a list view. PopulateForm
' stores the manual and school name, rebuilds the movement-type table and reloads the saved
' records through the ManuaisGeral service. The new button adds a single editable row whose Tag
' holds a RegEntradaSaidaMan. Saving copies each such row's controls into that object and passes
' it to Grava. Grava checks for a same-date duplicate and a zero quantity before persisting. Each
' saved row has a delete button keyed by its primary key, and a confirmed delete reloads the list
' through PopulateForm.
Imports System.Drawing
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services

Public Class JLstRegistoManEntradaSaida

    Private sManuais As New ManuaisGeral
    ''' <summary>
    ''' The manual being shown; its ID_ManualEscolarAnoLetivo selects which records are listed and
    ''' is the foreign key of any new record.
    ''' </summary>
    Public dto As New Manual
    ''' <summary>
    ''' Type choices bound to the combo of a new row: column ID is the stored value and column Valor
    ''' is the text shown.
    ''' </summary>
    Public DTTipos As New DataTable
    Public NomeEscola As String
    Private dirtyWarning As New WarningOnDirty
    ''' <summary>
    ''' Set after a save attempt or a delete, so the caller can tell the underlying data may have
    ''' changed.
    ''' </summary>
    Public AlterouDados As Boolean = False

    ''' <summary>
    ''' A Nothing manual leaves the form untouched. Dirty warnings are switched off while the
    ''' controls are filled and switched on again at the end, so this loading is not counted as a
    ''' user edit.
    ''' </summary>
    Public Sub PopulateForm(ByVal dto As Manual, ByVal NomeEscola As String)
        If dto Is Nothing Then
            Exit Sub
        End If
        Cursor = Cursors.WaitCursor
        dirtyWarning.SetWarningsToEnableTo(False)
        dirtyWarning.SetOriginalWarningControlTemplate()
        Me.dto = dto
        Me.NomeEscola = NomeEscola
        CriarCmbTipos()
        PreencheLV()
        Me.txtManual.Text = dto.Titulo
        Me.txtEscola.Text = NomeEscola
        dirtyWarning.SetWarningsToEnableTo(True)
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Columns and rows are cleared first because this runs on every PopulateForm; adding a column
    ''' named "ID" a second time would raise a duplicate-name error. "Saida" without the accent is
    ''' the value that gets saved and that Grava compares against.
    ''' </summary>
    Private Sub CriarCmbTipos()
        DTTipos.Columns.Clear()
        DTTipos.Rows.Clear()
        DTTipos.Columns.Add("ID", GetType(String))
        DTTipos.Columns.Add("Valor", GetType(String))
        DTTipos.Rows.Add("Entrada", "Entrada")
        DTTipos.Rows.Add("Saida", "Saída")
        DTTipos.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Saved records are shown in read-only text boxes. Backgrounds alternate by the current item
    ''' count: the first row (count 0) is white, the second light gray, and so on.
    ''' </summary>
    Private Sub PreencheLV()
        Cursor = Cursors.WaitCursor
        Dim LstID As New List(Of Integer)({dto.ID_ManualEscolarAnoLetivo})
        Dim LstRegs = sManuais.ListarRegEntradasSaidasMan(LstID)
        If LstRegs Is Nothing Then Exit Sub
        LV_Movimentos.Items.Clear()
        For Each row In LstRegs
            Dim corBack = If(LV_Movimentos.Items.Count Mod 2 = 0, Color.White, Color.FromArgb(240, 240, 240))
            Dim LvItem As New ListViewItem
            Dim TxtData = FormatTextBox(corBack)
            Dim TxtTip = FormatTextBox(corBack)
            Dim TxtQuant = FormatTextBox(corBack)


            TxtData.Text = row.Data.ToShortDateString
            TxtTip.Text = row.TipoMov
            TxtQuant.Text = row.Quant

            Dim btRem As New Button()
            btRem.Text = "X"
            ' The record's primary key is kept on the button, so RemoverClick knows which record
            ' to delete.
            btRem.Tag = row.PK_RegistoManual
            AddHandler btRem.Click, AddressOf RemoverClick
            btRem.BackColor = Color.White
            btRem.Font = New Font("Tahoma", 6.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            btRem.ForeColor = Color.CornflowerBlue
            btRem.Dock = DockStyle.None
            btRem.Size = New Size(23, 25)

            ToolTip1.SetToolTip(btRem, "Apagar")

            LvItem.SubItems.Add(TxtData)
            LvItem.SubItems.Add(TxtTip)
            LvItem.SubItems.Add(TxtQuant)
            LvItem.SubItems.Add(btRem)
            LvItem.BackColor = corBack
            LvItem.ForeColor = Color.DimGray
            LvItem.Font = New Font(Font, FontStyle.Regular)
            LV_Movimentos.Items.Add(LvItem)
            LvItem.Update()
        Next
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Builds the one editable row: a masked date preset to today, a type combo and a quantity box
    ''' starting at "0". The RegEntradaSaidaMan in the Tag marks the row for btGravar_Click, which
    ''' overwrites its date, type and quantity from the controls at save time.
    ''' </summary>
    Public Sub AddRowLV()
        Dim corBack = If(LV_Movimentos.Items.Count Mod 2 = 0, Color.White, Color.FromArgb(240, 240, 240))
        Dim LvItem As New ListViewItem
        Dim TxtData = FormatMaskedTextBox(corBack, False)
        TxtData.Name = "txtData"
        TxtData.Text = Date.Now.ToString("dd-MM-yyyy")

        ' If today's text does not parse as a date, the record starts with 1 January 1900.
        Dim DtData As New Date(1900, 1, 1)
        If IsDate(TxtData.Text) Then DtData = CDate(TxtData.Text)

        ' Each combo gets its own copy of DTTipos as its data source.
        Dim CmbTipos = FormatCombo(corBack, DTTipos.Copy)

        Dim TxtQuant = FormatTextBox(corBack, False)
        TxtQuant.Text = "0"
        AddHandler TxtQuant.TextChanged, AddressOf QtChanged

        Dim ObjReg As New RegEntradaSaidaMan(DtData, TxtQuant.Text, CmbTipos.SelectedValue, dto.ID_ManualEscolarAnoLetivo)


        LvItem.SubItems.Add(TxtData)
        LvItem.SubItems.Add(CmbTipos)
        LvItem.SubItems.Add(TxtQuant)

        TxtQuant.Validator = Utils.PositiveInteger

        LvItem.Tag = ObjReg

        LvItem.BackColor = corBack
        LvItem.ForeColor = Color.DimGray
        LvItem.Font = New Font(Font, FontStyle.Regular)
        LV_Movimentos.Items.Add(LvItem)
        LvItem.Update()
    End Sub

    Private Function FormatMaskedTextBox(ByVal icolor As Color, ByVal right As Boolean) As MaskedTextBox
        Dim txt As New MaskedTextBox
        txt.BorderColor = Color.Transparent
        txt.ForeColor = Color.DimGray
        txt.ReadOnly = False
        txt.BackColor = icolor
        txt.TextAlign = HorizontalAlignment.Left
        txt.Mask = "##-##-####"
        Return txt
    End Function

    Private Function FormatCombo(ByVal icolor As Color, ByVal DT As DataTable) As ComboBox
        Dim obj As New ComboBox
        obj.Name = Guid.NewGuid.ToString
        obj.BorderColor = Color.Transparent
        obj.ForeColor = Color.DimGray
        obj.DropDownStyle = ComboBoxStyle.DropDownList
        obj.BackColor = icolor
        obj.SetDataSource(DT, "ID", "Valor")
        Return obj
    End Function

    Private Function FormatTextBox(ByVal icolor As Color, Optional ByVal rdonly As Boolean = True) As TextBox
        Dim txt As New TextBox
        txt.BorderColor = Color.Transparent
        txt.ForeColor = Color.DimGray
        txt.ReadOnly = rdonly
        txt.BackColor = icolor
        Return txt
    End Function

    ''' <summary>
    ''' Highlights the sender text box in red, makes it editable and selects its text. It then
    ''' selects the list item that the box's Tag refers to.
    ''' </summary>
    Private Sub EditaTextBox(ByVal sender As Object, ByVal e As EventArgs)
        Dim txtbox As TextBox = TryCast(sender, TextBox)
        If txtbox Is Nothing Then
            Exit Sub
        End If
        txtbox.BorderColor = Color.Firebrick
        txtbox.ReadOnly = False
        txtbox.SelectAll()
        Dim lvI As ListViewItem = DirectCast(txtbox.Tag, ListViewItem)
        LV_Movimentos.SelectedItem = lvI
        LV_Movimentos.Update()
    End Sub

    Private Sub QtChanged(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub BtFechar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub btNovo_Click(sender As Object, e As EventArgs) Handles btNovo.Click
        If dto Is Nothing Then
            MyMsg.W("Seleccione um Manual", "")
            Exit Sub
        End If
        AddRowLV()
        btNovo.Enabled = False
        btGravar.Enabled = True
    End Sub

    ''' <summary>
    ''' Only rows whose Tag holds a RegEntradaSaidaMan are processed, so previously saved rows are
    ''' skipped. Sub-items 0, 1 and 2 are read as date, type combo and quantity.
    ''' </summary>
    Private Sub btGravar_Click(sender As Object, e As EventArgs) Handles btGravar.Click
        Cursor = Cursors.WaitCursor

        Dim erros As String = ""

        For Each lvI As ListViewItem In LV_Movimentos.Items
            Dim ObjReg As RegEntradaSaidaMan = TryCast(lvI.Tag, RegEntradaSaidaMan)
            If ObjReg Is Nothing Then
                Continue For
            End If

            Dim cmbTipo = TryCast(TryCast(lvI.SubItems(1), ListViewItem.ListViewSubControlItem).Control, ComboBox)

            If Not IsDate(lvI.SubItems(0).Text) Then
                erros &= "Data inválida" & vbNewLine
                ' An invalid date stops the loop, so the remaining rows are not saved.
                Exit For
            Else : ObjReg.Data = lvI.SubItems(0).Text
            End If

            ObjReg.TipoMov = cmbTipo.SelectedValue

            Dim qnt As Integer = 0

            ' Text that is not numeric leaves the quantity at 0, which Grava then rejects. For
            ' example, "5" becomes 5.
            If IsNumeric(lvI.SubItems(2).Text) Then _
                qnt = Convert.ToDouble(lvI.SubItems(2).Text)
            ObjReg.Quant = qnt

            Dim ret = Grava(ObjReg)
            If ret <> "" Then
                erros = erros & ObjReg.TipoMov & ": " & ret & vbNewLine
            End If
        Next

        If erros = "" Then
            btGravar.Enabled = False
            btNovo.Enabled = True
            MyMsg.W("Gravação Completa")
            ' On success the list is reloaded from storage, which also removes the editable row.
            PopulateForm(dto, NomeEscola)
        Else
            MyMsg.W(erros)
        End If
        ' Set whether or not errors occurred.
        AlterouDados = True
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Returns "" on success or an error message otherwise. The duplicate-date check comes first,
    ''' so an existing Entrada on that date is reported even when the quantity is 0. A duplicate
    ''' whose type is neither "Entrada" nor "Saida" falls through to the quantity check. A Nothing
    ''' result from the service is reported as a processing error.
    ''' </summary>
    Public Function Grava(ByVal obj As RegEntradaSaidaMan) As String
        If (sManuais.ExisteRegistoManualDataN(obj.Data, obj.TipoMov, obj.FK_ManualEscolarAnoLetivo)) Then
            If obj.TipoMov = "Entrada" Then
                Return "Não pode registar porque já existe um registo de entrada nesta data, " & obj.Data
            ElseIf obj.TipoMov = "Saida" Then
                Return "Não pode registar porque já existe um registo de saida nesta data, " & obj.Data
            End If
        End If

        If obj.Quant = 0 Then
            Return "Quantidade Deve Ser Superior a Zero"
        Else
            Dim Reg = sManuais.GravaRegistoEntradaSaidaManual(obj.Data, obj.TipoMov, obj.Quant, obj.FK_ManualEscolarAnoLetivo)
            If Reg Is Nothing Then Return "Erro ao Processar Registo" Else Return ""
        End If
    End Function


    ''' <summary>
    ''' A Tag that is not numeric leaves Id at 0, which ConfirmaApagar answers with a warning. The
    ''' confirmation prompt is given ConfirmaApagar and the id.
    ''' </summary>
    Private Sub RemoverClick(ByVal sender As Object, ByVal e As EventArgs)
        Dim btnCmb As Button = TryCast(sender, Button)
        If btnCmb Is Nothing Then
            Exit Sub
        End If
        Dim Id As Integer = 0
        If IsNumeric(CStr(btnCmb.Tag)) Then _
            Id = Convert.ToInt32(btnCmb.Tag)
        MyMsg.YN("Deseja Remover?", AddressOf ConfirmaApagar, Id)
    End Sub

    ''' <summary>
    ''' Only a positive id is removed. The list is then rebuilt through PopulateForm.
    ''' </summary>
    Public Sub ConfirmaApagar(ByVal id1 As Object)
        Dim id As Integer = CInt(id1)
        If id > 0 Then
            AlterouDados = True
            sManuais.RemoveRegEntradaSaidasMan(id)
            PopulateForm(dto, NomeEscola)
        Else
            MyMsg.W("Erro a processar Registo", "")
        End If

    End Sub

    ''' <summary>
    ''' Registers the form's controls for dirty tracking, with btGravar as the control tied to the
    ''' unsaved-changes warning.
    ''' </summary>
    Private Sub JLstRegistoManEntradaSaida_Load(sender As Object, e As EventArgs) Handles Me.Load
        dirtyWarning.SetWarningControl(btGravar)
        dirtyWarning.SetControlsToHandlerWhenDirty({Me})
    End Sub
End Class
