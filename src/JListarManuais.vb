' Shows the school manuals of the window's school year in a grid, optionally limited to a set of
' school-year ids, and lets the user search them and open one for editing. PopulateForm must run
' first: it stores the window data and id list, loads the year and school dictionaries, then fills
' the cached list that PreencheGrid renders. Searching only filters that cached list. When the
' editor opened by a double-click raises GravouDados, this window closes, raises its own
' GravouDados and detaches every listener.
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares.Models

Public Class JListarManuais

    Dim sManuais As New ManuaisEscolares.Services.ManuaisGeral
    Dim _listaIdsAnos As List(Of Integer)
    Dim _lstManuais As New List(Of Manual)
    Dim _dictAnosEscolares As Dictionary(Of Integer, String)
    Dim _dictEscolas As New Dictionary(Of Integer, String)
    Dim _dadosInfoJan As DadosInformativosJanela

#Region "Eventos desta Form"
    Public Event GravouDados()
#End Region

#Region "Properties"
    Public Sub PopulateForm(dadosInfoJan As DadosInformativosJanela, listaIdsAnos As List(Of Integer))
        Me.Cursor = Cursors.WaitCursor

        Me._listaIdsAnos = listaIdsAnos
        Me._dadosInfoJan = dadosInfoJan

        Me.Text = ""

        Dim oServico As ManuaisEscolares.Services.AnosEscolares = New ManuaisEscolares.Services.AnosEscolares()
        Me._dictAnosEscolares = oServico.DaDicionarioAnosEscolares()

        Dim sEscola As Services.Escolas = New Services.Escolas
        Me._dictEscolas = sEscola.DaDicIdNomeEscolaAgrupamento(False)


        ' Reorders the school entries by name before they are handed to the editor.
        Me._dictEscolas = _dictEscolas.OrderBy(Function(x) x.Value).ToDictionary(Function(x) x.Key, Function(y) y.Value)


        CarregaManuais()
        PreencheGrid(Me._lstManuais)
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region "Funções Auxiliares"
    Private Sub CarregaManuais()
        Me._lstManuais = sManuais.GetManuaisEscolares(New List(Of Integer))

        Me._lstManuais = Me._lstManuais.FindAll(Function(x) x.AnoLetivo = Me._dadosInfoJan.AnoLetivo)

        ' A null or empty id list means no year restriction; otherwise a manual stays if either
        ' its reference year or its own year is in the list.
        If Me._listaIdsAnos IsNot Nothing AndAlso Me._listaIdsAnos.Count > 0 Then
            Me._lstManuais = Me._lstManuais.FindAll(Function(x) Me._listaIdsAnos.Contains(x.Fk_AnoEscolarRef) OrElse Me._listaIdsAnos.Contains(x.Fk_AnoEscolar))
        End If


        Me._lstManuais = Me._lstManuais.OrderBy(Function(x) x.Fk_AnoEscolarRef).ThenBy(Function(y) y.Disciplina).ToList()
    End Sub

    Private Sub PreencheGrid(lst As List(Of Manual))
        DGDados.Rows.Clear()

        For Each oManual As Manual In lst
            ' Year ids missing from the dictionary show as an empty cell instead of throwing.
            Dim anoManual As String = If(Me._dictAnosEscolares.ContainsKey(oManual.Fk_AnoEscolar), Me._dictAnosEscolares(oManual.Fk_AnoEscolar), "")
            DGDados.Rows.Add(oManual.Titulo, oManual.Disciplina, oManual.ISBN, anoManual)
            ' The row keeps its Manual so a double-click can recover it without another query.
            DGDados.LastRow.Tag = oManual
        Next

    End Sub

    Private Sub DisposeHandlers()
        ' Returns early when nothing is subscribed; otherwise each delegate in the invocation list
        ' is removed one by one.
        If GravouDadosEvent Is Nothing Then Return

        Dim subs() As [Delegate] = GravouDadosEvent.GetInvocationList()
        For Each del As [Delegate] In subs
            RemoveHandler GravouDados, CType(del, GravouDadosEventHandler)
        Next
    End Sub
#End Region

#Region "Eventos dos objectos criados"


    Private Sub JListarManuais_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub

    ''' <summary>
    ''' The form is closed and disposed before listeners are told, and handlers are dropped
    ''' afterwards so the event cannot reach them again.
    ''' </summary>
    Private Sub GravouManual()
        Me.Close()
        Me.Dispose()
        RaiseEvent GravouDados()
        DisposeHandlers()
    End Sub

    Private Sub DGDados_CellContentDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGDados.CellContentDoubleClick
        ' Header clicks report RowIndex -1 and are ignored.
        If e.RowIndex >= 0 Then


            Dim dgRow As DataGridViewRow = DGDados.Rows(e.RowIndex)
            Dim oManual As Manual = dgRow.Tag


            Dim jEditarMan As New JEditarManual
            jEditarMan.PopulateForm(Me._dadosInfoJan.Prog, oManual, Me._dictEscolas, Me._dictAnosEscolares, Me._dadosInfoJan.AnoLetivo, Me._dadosInfoJan.AnoEconomico,
                                    Me._dadosInfoJan.IP, Me._dadosInfoJan.Username, Me._dadosInfoJan.TipoUtilizadorProgramaInovar)
            AddHandler jEditarMan.GravouDados, AddressOf GravouManual
            jEditarMan.txtDisciplina.ReadOnly = False
            jEditarMan.txtAutores.ReadOnly = False
            jEditarMan.txtEditora.ReadOnly = False
            jEditarMan.ShowDialog()

        End If

    End Sub

    Private Sub txtProcurar_EnterKeyDown(objSender As Object, objArgs As KeyEventArgs) Handles txtProcurar.EnterKeyDown
        PreencheGrid(Filtrar())
    End Sub

    Private Function Filtrar() As List(Of Manual)
        Dim palavraFiltrar As String = txtProcurar.Text.ToUpper
        Dim lstFiltered As List(Of Manual)
        ' Case-insensitive because both sides are uppercased, so "mat" matches a title "Matemática
        ' 5"; an empty search matches every manual.
        lstFiltered = Me._lstManuais.FindAll(Function(x) x.Titulo.ToUpper.Contains(palavraFiltrar) OrElse x.Disciplina.ToUpper.Contains(palavraFiltrar) OrElse x.ISBN.ToUpper.Contains(palavraFiltrar))

        Return lstFiltered
    End Function

#End Region
End Class
