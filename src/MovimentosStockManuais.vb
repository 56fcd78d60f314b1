' Lists school manuals grouped by ISBN and school year, with filters, and shows their stock
' movements by date with entries, exits and a running balance. PopulateForm loads the manuals and
' the school-year and school dictionaries, fills the three filter combos and calls Mostrar.
' Mostrar reloads stock quantities, regroups the manuals for AnoLetivo and applies the current
' filters to fill LV_Manuais. Clicking a group row toggles its hidden panel of manuals and loads
' the group's combined movements into LV_Stock. Clicking a manual inside that panel loads only
' that manual's movements, and GrupoAberto remembers the last panel toggled.
Option Infer On
Imports System.Drawing
Imports InovarMais.Core.Web
Imports InovarMais.Core.Extensions.Collections
Imports Gizmox.WebGUI.Forms
Imports ManuaisEscolares.Models
Imports ManuaisEscolares.Services
Public Class MovimentosStockManuais
    Inherits UserControlBase

#Region "Global Vars"

    ''' <summary>
    ''' Set to True while FillLV or FillLVStock rebuild a list, and back to False when they finish.
    ''' </summary>
    Dim inicio As Boolean
    Dim dic As Dictionary(Of Integer, List(Of ManuaisAlunos))
    Dim DTManuais As DataTable
    ''' <summary>
    ''' Every manual loaded by PopulateForm. Stock assignment, grouping and all three combos read
    ''' from this list.
    ''' </summary>
    Dim LTManuais As New List(Of Manual)
    Dim sManuais As New Services.ManuaisGeral
    Dim TotalStock As Double = 0
    Dim TotalEntrada As Double = 0
    Dim TotalSaida As Double = 0



#End Region

    ''' <summary>
    ''' The order matters: AnoLetivo and LTManuais must be set before the combos are built, and the
    ''' combos must be filled before Mostrar reads their selected values. GrupoAberto is cleared
    ''' because the rows holding the old panels are about to be replaced.
    ''' </summary>
    Public Sub PopulateForm(ByVal AnoLetivo As Integer)
        GrupoAberto = Nothing
        Me.AnoLetivo = AnoLetivo
        LTManuais = sManuais.GetManuaisEscolares(New List(Of Integer))
        Dim s As New Services.AnosEscolares
        DicAnosEscolares = s.DaDicionarioAnosEscolares()
        Me.DicAnosEscolares = (From kvp In DicAnosEscolares _
                         Order By kvp.Value _
                         Select kvp) _
                              .ToDictionary(Function(x) x.Key, Function(y) y.Value)
        FillComboDisciplinas()
        FillComboAnosEscolares()
        FillComboEscolas()
        Mostrar()

        txtTotalEntrada.Text = "0"
        txtTotalSaida.Text = "0"
        txtTotalStock.Text = "0"

        ' Runs last, after the list columns have their widths.
        PosicionaFiltros()
    End Sub

    ''' <summary>
    ''' Lines the filter controls up above the LV_Manuais columns, each three pixels wider than its
    ''' column. For example, with Disciplina 120 and ISBN 100 wide, the year combo starts at 226.
    ''' </summary>
    Private Sub PosicionaFiltros()
        CmbDisciplina.Width = cDisciplina.Width + 3
        CmbDisciplina.Left = LV_Manuais.Left
        CmbAnoEscolar.Width = cAno.Width + 3
        CmbAnoEscolar.Left = cDisciplina.Width + cISBN.Width + 6
        txtManual.Width = cNome1.Width + 3
        txtManual.Left = CmbAnoEscolar.Right + 1
        CmbEscola.Left = txtManual.Right + 1
    End Sub

#Region "Mostrar"

    ''' <summary>
    ''' Stock is fetched again on every call and written onto the manuals before grouping, so group
    ''' totals reflect current quantities. An empty combo falls back to 0 or an empty discipline.
    ''' Otherwise the placeholder rows pass 0 for the year, -1 for the school and the text
    ''' "&lt;Disciplina&gt;".
    ''' </summary>
    Public Sub Mostrar()
        DcStockManuais = sManuais.GetQtStockManuais
        AtribuiStock()
        GrupoManuais = New ManuaisAgrupados(LTManuais)
        GrupoManuais.AgrupaManuaisISBN_Ano(AnoLetivo)

        Dim idEscola, idAno As Integer
        Dim c As String
        idEscola = 0
        idAno = 0
        c = ""
        If CmbEscola.Items.Count > 0 Then idEscola = CInt(CmbEscola.SelectedValue)
        If CmbAnoEscolar.Items.Count > 0 Then idAno = CInt(CmbAnoEscolar.SelectedValue)
        If CmbDisciplina.Items.Count > 0 Then c = CmbDisciplina.Text


        FiltrarManuais(c, idAno, idEscola, txtManual.Text)
    End Sub

    Private Sub AtribuiStock()
        For Each m In LTManuais
            ' Manuals with no entry in DcStockManuais get a stock of 0.
            m.Stock = Dictionaries.Try(DcStockManuais, m.ID_ManualEscolarAnoLetivo, 0)
        Next
    End Sub


    Private Sub FiltrarManuais(ByVal Disciplina As String, ByVal Ano As Integer, ByVal Escola As Integer, ByVal Titulo As String)
        Dim l = GrupoManuais.Filtrar(Disciplina, Ano, Escola, Titulo)

        FillLV(l)
    End Sub
#End Region

#Region "LV_Manuais"

    ''' <summary>
    ''' The parameter shadows the GrupoManuais field, so here it means the filtered groups. LV_Stock
    ''' is cleared too, because its rows belonged to the previous selection.
    ''' </summary>
    Private Sub FillLV(ByVal GrupoManuais As List(Of ManuaisAgrupados.InfoGrupo))
        inicio = True

        Me.Cursor = Cursors.WaitCursor

        LV_Stock.Items.Clear()
        LV_Manuais.Items.Clear()

        For Each r In GrupoManuais
            AddRow(r)
        Next
        GrupoAberto = Nothing

        inicio = False
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub AddRow(ByVal r As ManuaisAgrupados.InfoGrupo)
        ' The row count is read before adding, so the first row is white and rows then alternate
        ' with light grey.
        Dim corBack As Color = If(LV_Manuais.Items.Count Mod 2 = 0, Color.White, Color.FromArgb(240, 240, 240))
        Dim it As ListViewItem
        Dim Nescola, AnoEscolar As String
        Nescola = Dictionaries.Try(DicEscolas, r.LinhaPrincipal.IDEscola, "")
        AnoEscolar = Dictionaries.Try(DicAnosEscolares, r.LinhaPrincipal.Fk_AnoEscolar, "")

        ' Each row gets its own hidden panel of the group's manuals. Clicking that panel's inner
        ' list runs MostrarMovimentos.
        Dim v As New GrupoManuaisControlMovimentos
        AddHandler v.LV_ManuaisEsc.Click, AddressOf MostrarMovimentos

        Dim Anos As String = ""
        ' When a group spans several school years, the tooltip lists them and the shown year gets
        ' a "..." suffix.
        If r.TemAnosDiferentes Then
            Anos = vbNewLine & "Anos: " & r.ConvertInfoAnosParaInfoTooltip
            AnoEscolar &= "..."
        End If

        v.Visible = False
        it = LV_Manuais.Items.Add(v, r.LinhaPrincipal.Disciplina)
        it.SubItems.AddRange(New String() {r.LinhaPrincipal.ISBN, AnoEscolar, r.LinhaPrincipal.Titulo, CStr(r.GetTotalStock)})
        it.ToolTipText = r.LinhaPrincipal.Titulo & vbNewLine & r.LinhaPrincipal.Disciplina & Anos

        v.PopulateForm(r.LinhaPrincipal.IDManual, r.ListaManuais, DicEscolas, DicAnosEscolares, True)
        ' Gives the panel its row and the index of the stock quantity column.
        v.Item = it
        v.ColunaItem = cQtStock.Index
        ' The click handlers recover the group from this Tag.
        it.Tag = r
        it.BackColor = corBack
        it.ForeColor = Color.DimGray
        it.Font = New System.Drawing.Font(Font, FontStyle.Regular)
        it.Update()
    End Sub

    ''' <summary>
    ''' The sender is the panel's inner list, and the selected item's Tag must be a Manual. Any
    ''' other sender, no selection or another tag exits without changing anything.
    ''' </summary>
    Public Sub MostrarMovimentos(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim lv As ListView
        lv = TryCast(sender, ListView)
        If lv Is Nothing Then Exit Sub

        Dim lvitem As ListViewItem
        lvitem = lv.SelectedItem
        If lvitem Is Nothing Then Exit Sub

        Dim m As Manual
        m = TryCast(lvitem.Tag, Manual)
        If m Is Nothing Then Exit Sub

        MostraMovimentosManual(m)

    End Sub

    Public Sub MostraMovimentosManual(ByVal Man As Models.Manual)
        If Man Is Nothing Then Exit Sub

        ' Records the chosen manual's ID in ReportingHelper's shared property before loading its
        ' movements.
        ReportingHelper.Reporting_GestaoStock_IdManualEscolarAnoLetivo = Man.ID_ManualEscolarAnoLetivo

        Dim d = sManuais.DevMovimentos(Man)

        FillLVStock(d)
    End Sub

    ''' <summary>
    ''' Loads the movements combined over every manual in the selected group.
    ''' </summary>
    Public Sub MostralMovimentosGlobal()
        Dim LVItem As ListViewItem
        LVItem = LV_Manuais.SelectedItem
        If LVItem Is Nothing Then Exit Sub

        Dim g As ManuaisAgrupados.InfoGrupo
        g = TryCast(LVItem.Tag, ManuaisAgrupados.InfoGrupo)
        If g Is Nothing Then Exit Sub

        Dim l = g.ListaManuais
        If l Is Nothing Then Exit Sub

        Dim d = sManuais.DevMovimentosGlobal(l)

        FillLVStock(d)

    End Sub
#End Region

#Region "Filtros"

#Region "Filtros Avancados"

    Private DicEscolas As New Dictionary(Of Integer, String)
    Private DicAnosEscolares As New Dictionary(Of Integer, String)

    Private GrupoManuais As ManuaisAgrupados
    Private AnoLetivo As Integer

    ''' <summary>
    ''' Stock quantity keyed by ID_ManualEscolarAnoLetivo, refreshed by each Mostrar.
    ''' </summary>
    Private DcStockManuais As New Dictionary(Of Integer, Integer)

#End Region

    ''' <summary>
    ''' Builds the year list from manuals of the chosen discipline, or from all manuals when the
    ''' placeholder is selected. When called from PopulateForm, the discipline combo is on index 0,
    ''' so its text is "&lt;Disciplina&gt;" and every manual qualifies. DescAno is set on every
    ''' manual, whether or not it passes the filter.
    ''' </summary>
    Private Sub FillComboAnosEscolares()
        Dim s As String = "<Disciplina>"
        If CmbDisciplina.SelectedIndex >= 0 Then
            s = CmbDisciplina.Text
        End If

        Dim tb As New DataTable
        tb.Columns.Add("ID", GetType(Integer))
        tb.Columns.Add("Valor", GetType(String))


        Dim rows As DataRowCollection = tb.Rows

        rows.Add("0", "<Ano>")

        For Each m In LTManuais
            Dim descano As String = Dictionaries.Try(DicAnosEscolares, m.Fk_AnoEscolar, "")
            m.DescAno = descano
            If m.Disciplina.Equals(s, StringComparison.CurrentCultureIgnoreCase) _
            Or s = "<Disciplina>" Then
                rows.Add(m.Fk_AnoEscolar, m.DescAno)
            End If
        Next

        tb.AcceptChanges()

        Me.CmbAnoEscolar.DisplayMember = "Valor"
        Me.CmbAnoEscolar.ValueMember = "ID"
        ' ToTable(True) drops duplicate ID and name pairs, so three manuals of the same year yield
        ' one entry. The "<Ano>" row stays first and index 0 resets the filter.
        Me.CmbAnoEscolar.DataSource = tb.DefaultView.ToTable(True)

        Me.CmbAnoEscolar.SelectedIndex = 0

    End Sub

#Region "Disciplinas"
    ''' <summary>
    ''' Lists each distinct discipline once, sorted, after the placeholder row.
    ''' </summary>
    Private Sub FillComboDisciplinas()
        Dim tb As New DataTable

        tb.Columns.Add("ID", GetType(String))
        tb.Columns.Add("Valor", GetType(String))

        tb.Rows.Add("0", "<Disciplina>")

        Dim l = (From m As Manual In LTManuais Select m.Disciplina).Distinct.ToList
        l = (From d In l Order By d).ToList

        For Each s As String In l
            tb.Rows.Add(s, s)
        Next

        tb.AcceptChanges()

        Me.CmbDisciplina.DisplayMember = "Valor"
        Me.CmbDisciplina.ValueMember = "ID"
        ' The bound table keeps only the Valor column, so the discipline is read through the
        ' combo's Text, never its value.
        Me.CmbDisciplina.DataSource = tb.DefaultView.ToTable(True, "Valor")

        Me.CmbDisciplina.SelectedIndex = 0
    End Sub
#End Region
#Region "Escolas"
    ''' <summary>
    ''' Adds one row per manual for its school, sorted by name in the dictionary. Duplicates are
    ''' removed when the table is bound. A school missing from the dictionary gets an empty name.
    ''' </summary>
    Private Sub FillComboEscolas()
        Dim e As New Escolas
        Dim tb As New DataTable

        tb.Columns.Add("ID", GetType(String))
        tb.Columns.Add("Valor", GetType(String))

        tb.Rows.Add("-1", "<Escola>")

        DicEscolas = e.DaDicIdNomeEscolaAgrupamento(False)
        Me.DicEscolas = (From kvp In DicEscolas _
                         Order By kvp.Value _
                         Select kvp) _
                              .ToDictionary(Function(x) x.Key, Function(y) y.Value)

        For Each m In LTManuais
            Dim DescEscola As String = ""
            If DicEscolas.ContainsKey(m.IDEscola) Then
                DescEscola = DicEscolas(m.IDEscola)
            End If
            tb.Rows.Add(m.IDEscola, DescEscola)
        Next

        tb.AcceptChanges()

        Me.CmbEscola.DisplayMember = "Valor"
        Me.CmbEscola.ValueMember = "ID"
        Me.CmbEscola.DataSource = tb.DefaultView.ToTable(True)

        Me.CmbEscola.SelectedIndex = 0
    End Sub
#End Region

#End Region


#Region "LV_Stocks"
    ''' <summary>
    ''' Adds one row per date in the dictionary's order. TotalSt is a running balance: with entries
    ''' 10 and exits 3 on the first date, then exits 2 on the next, the rows show 7 and then 5. The
    ''' totals then read 10, 5 and 5.
    ''' </summary>
    Private Sub FillLVStock(ByVal dic As Dictionary(Of Date, List(Of InfoManuaisStock)))
        inicio = True

        Me.Cursor = Cursors.WaitCursor

        LV_Stock.Items.Clear()
        Dim TotalE, totalS, TotalSt As Double
        TotalE = 0
        totalS = 0
        TotalSt = 0

        Dim lvit As ListViewItem

        For Each r In dic

            Dim corBack As Color = If(LV_Stock.Items.Count Mod 2 = 0, Color.White, Color.FromArgb(240, 240, 240))
            ' A hidden detail panel holds that date's lines, and LV_Stock_Click shows it.
            Dim m = New ManualStockInfoControl
            m.Visible = False
            m.Init(r.Value)

            Dim TER, TSR, SR As Double
            TER = 0
            TSR = 0
            SR = 0
            GetTotaisLinha(r.Value, TER, TSR, SR)
            TotalSt += TER - TSR

            lvit = LV_Stock.Items.Add(m, CStr(r.Key))
            lvit.SubItems.AddRange(New String() {CStr(TER), CStr(TSR), CStr(TotalSt)})

            lvit.Tag = r
            lvit.BackColor = corBack
            lvit.ForeColor = Color.DimGray
            lvit.Font = New System.Drawing.Font(Font, FontStyle.Regular)
            lvit.Update()
            TotalE += TER
            totalS += TSR
        Next

        txtTotalEntrada.Text = TotalE.ToString
        txtTotalSaida.Text = totalS.ToString
        txtTotalStock.Text = TotalSt.ToString

        inicio = False
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The outputs are reset first, so the caller's values never accumulate. An empty list gives
    ''' zeros, and st is always te minus ts.
    ''' </summary>
    Public Sub GetTotaisLinha(ByVal l As List(Of InfoManuaisStock), ByRef te As Double, ByRef ts As Double, ByRef st As Double)
        te = 0
        ts = 0
        st = 0
        For index = 0 To l.Count - 1
            te += l(index).QtEntrada
            ts += l(index).QtSaida
        Next
        st = te - ts
    End Sub
#End Region

#Region "Events"

    Private Sub LV_Manuais_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LV_Manuais.Click
        ' Cleared first, so a click that leaves no selection also leaves the movement list empty.
        LV_Stock.Items.Clear()
        If LV_Manuais.SelectedItem Is Nothing Then Exit Sub

        Dim l As ListViewItem = LV_Manuais.SelectedItem
        Dim g As ManuaisAgrupados.InfoGrupo = TryCast(l.Tag, ManuaisAgrupados.InfoGrupo)
        If g Is Nothing Then Exit Sub

        Dim m As Manual
        m = g.LinhaPrincipal

        Expande(l, m)

        MostralMovimentosGlobal()
    End Sub

    ''' <summary>
    ''' Hiding a panel also clears its inner selection. Opening a different group hides the
    ''' remembered one. GrupoAberto is set to g even when g has just been closed.
    ''' </summary>
    Public Sub Expande(ByVal selectedlvItem As Gizmox.WebGUI.Forms.ListViewItem, ByVal Man As Manual)
        Dim g As GrupoManuaisControlMovimentos

        g = UiExtensions.TryCastObjectPanelTo(Of GrupoManuaisControlMovimentos)(selectedlvItem)
        If g Is Nothing Then Exit Sub

        g.Visible = Not g.Visible
        If Not g.Visible Then g.LV_ManuaisEsc.SelectedItem = Nothing

        If GrupoAberto IsNot Nothing Then
            If GrupoAberto.ID <> g.ID Then
                GrupoAberto.Visible = False
            End If
        End If

        GrupoAberto = g
    End Sub

    Dim GrupoAberto As GrupoManuaisControlMovimentos = Nothing

    Private Sub CmbAnoEscolar_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmbAnoEscolar.SelectedIndexChanged
        ' Only a change made by the user while the combo has focus refilters. Selections set in
        ' code during setup or reload do not trigger Mostrar.
        If CmbAnoEscolar.Focused Then
            Mostrar()
        End If
    End Sub

    Private Sub CmbEscola_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmbEscola.SelectedIndexChanged
        If CmbEscola.Focused Then
            Mostrar()
        End If
    End Sub

    Private Sub txtManual_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtManual.TextChanged

    End Sub

    Private Sub CmbDisciplina_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CmbDisciplina.SelectedIndexChanged
        If CmbDisciplina.Focused Then
            ' The year combo is rebuilt and reset to "<Ano>" before filtering, so the year choices
            ' match the new discipline.
            FillComboAnosEscolares()
            Mostrar()
        End If
    End Sub

    ''' <summary>
    ''' The title filter is applied only when Enter is pressed.
    ''' </summary>
    Private Sub txtManual_EnterKeyDown(ByVal objSender As Object, ByVal objArgs As Gizmox.WebGUI.Forms.KeyEventArgs) Handles txtManual.EnterKeyDown
        Mostrar()
    End Sub

    ''' <summary>
    ''' The combos are reset while the button has focus, so their handlers skip Mostrar.
    ''' PopulateForm then reloads everything once.
    ''' </summary>
    Private Sub btReload_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btReload.Click
        txtManual.Text = ""
        If CmbDisciplina.Items.Count > 0 Then CmbDisciplina.SelectedIndex = 0
        If CmbAnoEscolar.Items.Count > 0 Then CmbAnoEscolar.SelectedIndex = 0
        If CmbEscola.Items.Count > 0 Then CmbEscola.SelectedIndex = 0
        PopulateForm(AnoLetivo)

        txtTotalEntrada.Text = "0"
        txtTotalSaida.Text = "0"
        txtTotalStock.Text = "0"
    End Sub

#End Region

    ''' <summary>
    ''' Each click toggles the date's detail panel and repopulates it, even when hiding it.
    ''' </summary>
    Private Sub LV_Stock_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LV_Stock.Click
        Dim li As ListViewItem
        li = LV_Stock.SelectedItem
        If li Is Nothing Then Exit Sub
        Dim detalhe As ManualStockInfoControl
        detalhe = UiExtensions.TryCastObjectPanelTo(Of ManualStockInfoControl)(li)
        If detalhe Is Nothing Then Exit Sub

        detalhe.Visible = Not detalhe.Visible
        detalhe.PopulateForm()

    End Sub
End Class
