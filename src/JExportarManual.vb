' Dialog for choosing an active-status filter; callers read Gravou to learn the confirm button was
' pressed and Opcao for the chosen ID.
Imports Gizmox.WebGUI.Forms

Public Class JExportarManual
    Inherits InovarMais.Core.Web.FormBase
    Public Gravou As Boolean = False
    Public Opcao As Integer = 0
    Private dirtyWarning As New WarningOnDirty
    Public Sub PopulateForm()

        Me.Cursor = Cursors.WaitCursor

        ' The combo is filled only while warnings are switched off, and they are switched back on
        ' afterwards.
        dirtyWarning.SetWarningsToEnableTo(False)
        dirtyWarning.SetOriginalWarningControlTemplate()

        Call PreencheCmb()

        dirtyWarning.SetWarningsToEnableTo(True)

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub PreencheCmb()
        Dim dt As New Data.DataTable

        dt.Columns.Add("ID", GetType(System.Int32))
        dt.Columns.Add("Valor", GetType(System.String))

        ' These IDs become Opcao in btGravar_Click; picking "Ativos" gives Opcao = 1.
        dt.Rows.Add(New Object() {0, "Todos"})
        dt.Rows.Add(New Object() {1, "Ativos"})
        dt.Rows.Add(New Object() {2, "Não Ativos"})


        dt.AcceptChanges()

        cmbAtivos.DataSource = dt
        cmbAtivos.ValueMember = "ID"
        cmbAtivos.DisplayMember = "Valor"

    End Sub


    Private Sub btGravar_Click(sender As Object, e As EventArgs) Handles btGravar.Click


        Gravou = True
        Opcao = CInt(cmbAtivos.SelectedValue)

        Me.Close()
        Me.Dispose()

    End Sub

    Private Sub JExportarManual_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Runs on Load, before the user can edit.
        dirtyWarning.SetWarningControl(btGravar)
        dirtyWarning.SetControlsToHandlerWhenDirty(New Gizmox.WebGUI.Forms.Control() {Me})
    End Sub
End Class
