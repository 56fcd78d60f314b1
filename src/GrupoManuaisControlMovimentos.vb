' Shows a grid with one row per manual in Lista, giving school year range, school-year label,
' school, price, stock, a read-only active checkbox and a button for entry and exit records.
' PopulateForm must run first, because it stores the list and lookup dictionaries and then builds
' the rows. The row button or a double-click on a row opens JLstRegistoManEntradaSaida modally.
' When that dialog closes with changed data, the manual's stock is recomputed from its movements
' and the grid is rebuilt. The summed stock is then written into an outside list view row given by
' Item and ColunaItem.
Imports Gizmox.WebGUI.Forms
Imports InovarMais.Core.Extensions.Collections

''' <summary>
''' Usercontrol que tem uma grelha com os manuais da escolas que tenham um determinado titulo
''' </summary>
Public Class GrupoManuaisControlMovimentos

#Region "Vars"

#Region "Props"

    ''' <summary>
    ''' Each grid row's Tag points at one of these Manual objects, so a Stock change made on a
    ''' manual shows up when the rows are rebuilt.
    ''' </summary>
    Public Property Lista As List(Of ManuaisEscolares.Models.Manual)
        Get
            Return _Lista
        End Get
        Set(value As List(Of ManuaisEscolares.Models.Manual))
            _Lista = value
        End Set
    End Property
    Private _Lista As List(Of ManuaisEscolares.Models.Manual)

    Public Property IdManual As Integer
        Get
            Return _IdManual
        End Get
        Set(value As Integer)
            _IdManual = value
        End Set
    End Property
    Private _IdManual As Integer

#End Region

#Region "Local"
    Private DicEscolas As Dictionary(Of Integer, String)
    Private DicAnosEscolares As Dictionary(Of Integer, String)
    Private MostrarControlosEdicao As Boolean 'Caso o User tenha permissao
#End Region
    ''' <summary>
    ''' A row and sub-item index in a list view outside this control, where AtualizaColunaStockItem
    ''' writes the total stock; both must be set before a stock refresh runs.
    ''' </summary>
    Public Item As ListViewItem
    Public ColunaItem As Integer

#End Region


    Public Sub PopulateForm(ByVal IdManual As Integer, ByVal Lista As List(Of ManuaisEscolares.Models.Manual), ByVal DicEscolas As Dictionary(Of Integer, String), _
                            ByVal DicAnosEscolares As Dictionary(Of Integer, String), ByVal MostrarStock As Boolean)
        Me.Lista = Lista
        Me.IdManual = IdManual
        Me.DicEscolas = DicEscolas
        Me.DicAnosEscolares = DicAnosEscolares
        Me.MostrarControlosEdicao = MostrarControlosEdicao

        Me.cUni.Visible = MostrarStock

        Me.CarregaInfoLV()


    End Sub

    ''' <summary>
    ''' Clears and rebuilds every row, so repeated calls do not duplicate rows. The button's Tag
    ''' holds the row and the row's Tag holds the manual, which is the chain EditarRegistoManual
    ''' follows.
    ''' </summary>
    Private Sub CarregaInfoLV()
        Me.LV_ManuaisEsc.Items.Clear()
        For Each l In Lista
            Dim lvItem = New ListViewItem(New String() {})

            Dim chkAtivo As New CheckBox
            chkAtivo.BorderColor = Color.Transparent
            chkAtivo.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter
            chkAtivo.Enabled = False

            ' A missing key yields empty text, and the PROF or REC suffixes are added only when a
            ' school-year name was found.
            Dim Escola = Dictionaries.Try(DicEscolas, l.IDEscola, "")
            Dim AnoEscolar = Dictionaries.Try(DicAnosEscolares, l.Fk_AnoEscolar, "")
            If AnoEscolar <> "" Then
                If l.Profissional = True Then
                    AnoEscolar = AnoEscolar + "-PROF"
                End If
                If l.Recorrente = True Then
                    AnoEscolar = AnoEscolar + "-REC"
                End If
            End If

            Dim bEntradaSaida As New Button
            bEntradaSaida.Text = ""
            bEntradaSaida.Width = 25
            bEntradaSaida.CustomTemplate = "EditOnGrid"

            ToolTip1.SetToolTip(bEntradaSaida, "Registos de Entrada e Saida")

            ' For example, AnoLetivo 2023 gives Ano 2024, which becomes "24" and is shown as
            ' "2023/24". A next year that is not four digits is shown whole.
            Dim Ano As Integer = l.AnoLetivo + 1
            Dim AnoS As String = Ano
            If AnoS.Length = 4 Then AnoS = AnoS.Substring(2, 2)

            ' The order of these sub-items must match the column order of LV_ManuaisEsc.
            lvItem.SubItems.Add(chkAtivo)
            lvItem.SubItems.Add(l.AnoLetivo & "/" & AnoS)
            lvItem.SubItems.Add(AnoEscolar)
            lvItem.SubItems.Add(Escola)
            lvItem.SubItems.Add(l.Preco)
            lvItem.SubItems.Add(l.Stock)
            lvItem.SubItems.Add(bEntradaSaida)

            lvItem.ToolTipText = l.Titulo & vbNewLine & l.Disciplina & vbNewLine & Escola


            InovarMais.Core.Web.Style.Styler.ForceApply(bEntradaSaida)



            lvItem.Tag = l
            lvItem.ForeColor = Color.DimGray
            lvItem.Font = New Drawing.Font(Me.Font, System.Drawing.FontStyle.Regular)

            Me.LV_ManuaisEsc.Items.Add(lvItem)
            chkAtivo.Checked = l.Ativo
            lvItem.Update()

            bEntradaSaida.Tag = lvItem

            ' A new handler is attached to each button; the buttons are recreated on every
            ' rebuild.
            AddHandler bEntradaSaida.Click, AddressOf EditarRegistoManual
        Next

        ' Sizes the control to the rows plus two more at 21 pixels each; for example, 3 manuals
        ' give 105.
        Me.Height = (Lista.Count + 2) * 21

    End Sub

    ''' <summary>
    ''' Exits without a message if the sender or its Tag is not the expected type, and warns only
    ''' when the row holds no manual.
    ''' </summary>
    Private Sub EditarRegistoManual(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing Then Exit Sub

        Dim lvItem = TryCast(btn.Tag, ListViewItem)
        If lvItem Is Nothing Then Exit Sub

        Dim Manual = TryCast(lvItem.Tag, ManuaisEscolares.Models.Manual)
        If Manual Is Nothing Then
            Utils.MostraMessageBox("Selecione um manual", "AVISO")
            Exit Sub
        End If

        Dim jRegistos As New JLstRegistoManEntradaSaida
        ' The close handler is attached before ShowDialog so that it runs when the dialog closes.
        AddHandler jRegistos.FormClosed, AddressOf RegManClosed

        Dim Escola = Dictionaries.Try(DicEscolas, Manual.IDEscola, "")
        jRegistos.PopulateForm(Manual, Escola)

        jRegistos.ShowDialog()
    End Sub

    Private Sub RegManClosed(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim reg = TryCast(sender, JLstRegistoManEntradaSaida)
        If reg Is Nothing Then Exit Sub

        ' Refreshes only when the dialog reports changes, and takes the manual from its dto.
        If reg.AlterouDados = True Then
            MostraMovimentosManual(reg.dto)
        End If

    End Sub

    Sub MostraMovimentosManual(ByVal Man As ManuaisEscolares.Models.Manual)
        If Man Is Nothing Then Exit Sub

        Dim ServiceManuaisGeral As New ManuaisEscolares.Services.ManuaisGeral


        ' Sets a shared reporting id before the movements are fetched.
        ReportingHelper.Reporting_GestaoStock_IdManualEscolarAnoLetivo = Man.ID_ManualEscolarAnoLetivo
        Dim InfoStock = ServiceManuaisGeral.DevMovimentos(Man)

        'PESADO
        Dim CalculoAutomaticoStock As Double = InfoStock.Sum(Function(x) x.Value.Sum(Function(y) y.QtEntrada)) - InfoStock.Sum(Function(x) x.Value.Sum(Function(y) y.QtSaida))

        ' The stock is all entry quantities minus all exit quantities over every group returned;
        ' for example, entries 10 and 5 with exit 3 give 12.
        Man.Stock = CalculoAutomaticoStock


        'pq carregar tudo devolta...
        Me.CarregaInfoLV()
        ' Sums Stock over every manual in the list, not just the changed one; for example, 12 and
        ' 8 give 20.
        Dim Stock As Double = Me.Lista.Sum(Function(x) x.Stock)
        Me.AtualizaColunaStockItem(Stock)

    End Sub

    Public Sub AtualizaColunaStockItem(ByVal Stock As Double)
        Me.Item.SubItems(Me.ColunaItem).Text = Stock
    End Sub

    ''' <summary>
    ''' Does the same as the row button, but uses the selected row instead of a button's Tag.
    ''' </summary>
    Private Sub LV_ManuaisEsc_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles LV_ManuaisEsc.DoubleClick
        Dim lvItem = LV_ManuaisEsc.SelectedItem
        If lvItem Is Nothing Then Exit Sub

        Dim Manual = TryCast(lvItem.Tag, ManuaisEscolares.Models.Manual)
        If Manual Is Nothing Then
            Utils.MostraMessageBox("Selecione um manual", "AVISO")
            Exit Sub
        End If

        Dim jRegistos As New JLstRegistoManEntradaSaida
        AddHandler jRegistos.FormClosed, AddressOf RegManClosed

        Dim Escola = Dictionaries.Try(DicEscolas, Manual.IDEscola, "")
        jRegistos.PopulateForm(Manual, Escola)

        jRegistos.ShowDialog()
    End Sub



End Class
