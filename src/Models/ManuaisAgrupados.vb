' Groups school manuals by ISBN and reference school year and keeps the groups for filtering. The
' constructor sorts the manuals newest academic year first. AgrupaManuaisISBN_Ano must be called
' before any filter, because it fills ListaAgrupada. Each filter overwrites ListaManuais on the
' shared InfoGrupo objects from that group's DefaultList and returns the groups left non-empty.
' The earlier filter's result is therefore replaced, not narrowed.
Namespace Models
    Public Class ManuaisAgrupados
        ''' <summary>
        ''' Every manual passed in, held sorted by AnoLetivo descending; groups and stock updates
        ''' draw from this list.
        ''' </summary>
        Private Manuais As List(Of Manual)
        Public Property ListaAgrupada As List(Of InfoGrupo)
        Public Sub New(ByVal Manuais As List(Of Manual))
            Me.Manuais = Manuais
            ' OrderByDescending is stable, so manuals from the same academic year keep their input
            ' order.
            Me.Manuais = Me.Manuais.OrderByDescending(Function(x) x.AnoLetivo).ToList()
            Me.ListaAgrupada = New List(Of InfoGrupo)
        End Sub
        ''' <summary>
        ''' Appends one InfoGrupo to ListaAgrupada for each distinct ISBN plus Fk_AnoEscolarRef
        ''' pair. Manuals of AnoLetivo are visited first, so the group's LinhaPrincipal comes from
        ''' that year when the pair exists there. Example: ISBN X with ref 5 in 2024 and 2023,
        ''' called with 2023, gives a main line from 2023.
        ''' </summary>
        Public Sub AgrupaManuaisISBN_Ano(ByVal AnoLetivo As Integer)
            Dim DcIsbnAno As New Dictionary(Of String, String)
            ' The manuals of the requested year go first and the other years follow, in the
            ' descending order of the field.
            Dim TmpManuais As List(Of Manual) = Manuais.FindAll(Function(x) x.AnoLetivo = AnoLetivo)
            Dim ManuaisOutroAno As List(Of Manual) = Manuais.FindAll(Function(x) x.AnoLetivo <> AnoLetivo)
            TmpManuais.AddRange(ManuaisOutroAno)
            For Each Manual In TmpManuais
                Dim Key As String = Manual.ISBN & "#" & Manual.Fk_AnoEscolarRef
                If Not DcIsbnAno.ContainsKey(Key) Then
                    DcIsbnAno.Add(Key, Key)
                    ' The local Manuais hides the field, so Me is needed here. The group's members
                    ' come from the whole sorted list, not the reordered one.
                    Dim Manuais As List(Of Manual) = Me.Manuais.FindAll(Function(x) x.ISBN = Manual.ISBN And x.Fk_AnoEscolarRef = Manual.Fk_AnoEscolarRef)
                    Dim grupo As InfoGrupo = New InfoGrupo(Manual, Manuais)
                    grupo.AgrupaListaManuaisRespeitaAnoLetivo(AnoLetivo)
                    Me.ListaAgrupada.Add(grupo)
                End If
            Next
            DcIsbnAno.Clear()
            DcIsbnAno = Nothing
        End Sub
        ''' <summary>
        ''' Matches title and subject as case-insensitive substrings; an empty text matches
        ''' everything. With Ativos, every group not made wholly of inactive manuals is kept, with
        ''' its full list. Otherwise, only groups whose manuals are all inactive are kept, listing
        ''' those manuals.
        ''' </summary>
        Public Function Filtrar(Titulo As String, Disciplina As String, Ativos As Boolean) As List(Of InfoGrupo)
            Titulo = Titulo.ToUpper
            Disciplina = Disciplina.ToUpper
            Dim FilteredManuals As New List(Of InfoGrupo)
            For Each Item In ListaAgrupada
                If (Item.LinhaPrincipal.Titulo.ToUpper.Contains(Titulo) Or Titulo = "") And (Item.LinhaPrincipal.Disciplina.ToUpper.Contains(Disciplina) Or Disciplina = "") Then
                    If Ativos Then
                        Item.ListaManuais = Item.GetDefaultList
                        If Not Item.TodosInativos = True Then
                            FilteredManuals.Add(Item)
                        End If
                    Else
                        Item.ListaManuais = Item.Inativos
                        If Item.TodosInativos = True And Item.ListaManuais.Count > 0 Then
                            FilteredManuals.Add(Item)
                        End If
                    End If
                End If
            Next
            Return FilteredManuals
        End Function
        ''' <summary>
        ''' Unlike the other overload, the subject must match exactly. "&lt;DISCIPLINA&gt;" or an
        ''' empty text means any subject, Ano 0 means any year and Escola -1 means any school.
        ''' </summary>
        Public Function Filtrar(Disc As String, Ano As Integer, Escola As Integer, Titulo As String) As List(Of InfoGrupo)
            Dim FilteredManuals As New List(Of InfoGrupo)
            Disc = Disc.ToUpper
            Titulo = Titulo.ToUpper
            For Each Item In ListaAgrupada
                ' Permanently fills a missing reference year on the shared Manual from its own
                ' school year, so later year filters and groupings see the filled value.
                If Item.LinhaPrincipal.Fk_AnoEscolarRef = 0 Then
                    Item.LinhaPrincipal.Fk_AnoEscolarRef = Item.LinhaPrincipal.Fk_AnoEscolar
                End If
                If (Item.LinhaPrincipal.Disciplina.ToUpper = Disc Or Disc = "<DISCIPLINA>" Or Disc = "") And (Item.LinhaPrincipal.Fk_AnoEscolarRef = Ano Or Ano = 0) And (Item.LinhaPrincipal.Titulo.ToUpper.Contains(Titulo) Or Titulo = "") Then
                    If Escola <> -1 Then
                        ' The group keeps only its manuals from that school and is dropped when
                        ' none remain.
                        Item.ListaManuais = Item.FiltrarEscolas(Escola)
                        If Item.ListaManuais.Count > 0 Then
                            FilteredManuals.Add(Item)
                        End If
                    Else
                        Item.ListaManuais = Item.GetDefaultList
                        If Item.ListaManuais.Count > 0 Then
                            FilteredManuals.Add(Item)
                        End If
                    End If
                End If
            Next
            Return FilteredManuals
        End Function
        ''' <summary>
        ''' Removes the given ID_ManualEscolarAnoLetivo values from each group, working from
        ''' DefaultList, and keeps the groups that still have manuals.
        ''' </summary>
        Public Function ExcluirIds(LidsManualAnoLetivo As List(Of Integer)) As List(Of InfoGrupo)
            Dim FilteredManuals As New List(Of InfoGrupo)
            For Each Item In ListaAgrupada
                Item.ListaManuais = Item.ExcluirIds(LidsManualAnoLetivo)
                If Item.ListaManuais.Count > 0 Then
                    FilteredManuals.Add(Item)
                End If
            Next
            Return FilteredManuals
        End Function
        ''' <summary>
        ''' Keeps in each group only the manuals whose own Fk_AnoEscolar equals FkAno, not the
        ''' reference year.
        ''' </summary>
        Public Function FiltarAnoEscolar(FkAno As Integer) As List(Of InfoGrupo)
            Dim TmpList As New List(Of InfoGrupo)
            For Each Item In ListaAgrupada
                Item.ListaManuais = Item.FiltrarAnoEscolar(FkAno)
                If Item.ListaManuais.Count > 0 Then
                    TmpList.Add(Item)
                End If
            Next
            Return TmpList
        End Function
        ''' <summary>
        ''' Sets Stock on each manual by looking up its ID_ManualEscolarAnoLetivo, with 0 given as
        ''' the fallback value. A Nothing dictionary leaves every stock unchanged.
        ''' </summary>
        Public Sub CalculaStock(ByVal DcIdsTotaisStock As Dictionary(Of Integer, Integer))
            If DcIdsTotaisStock Is Nothing Then Return
            For Each Manual In Manuais
                Manual.Stock = InovarMais.Core.Extensions.Collections.Dictionaries.Try(DcIdsTotaisStock, Manual.ID_ManualEscolarAnoLetivo, 0)
            Next
        End Sub
        ''' <summary>
        ''' One ISBN and reference-year group. DefaultList keeps the members given at construction,
        ''' and ListaManuais is the view that the outer filters replace.
        ''' </summary>
        Public Class InfoGrupo
            Public Property LinhaPrincipal As Manual
            Public Property ListaManuais As List(Of Manual)
            Private ListaManuaisAtivos As List(Of Manual)
            Private ListaManuaisInativos As List(Of Manual)
            ''' <summary>
            ''' Fixed source for every filter here, so filters never compound across calls.
            ''' </summary>
            Private DefaultList As List(Of Manual)
            Public Sub New(ByVal Man As Manual, ByVal Lista As List(Of Manual))
                Me.LinhaPrincipal = Man
                Me.ListaManuais = Lista
                DefaultList = ListaManuais
                If ListaManuais Is Nothing Then ListaManuais = New List(Of Manual)
                ListaManuaisAgrupada = New List(Of Manual)
                If ListaManuaisAtivos Is Nothing Then ListaManuaisAtivos = New List(Of Manual)
                If ListaManuaisInativos Is Nothing Then ListaManuaisInativos = New List(Of Manual)
            End Sub
            ''' <summary>
            ''' Removes duplicates from ListaManuais into ListaManuaisAgrupada, using a key of
            ''' reference year, ISBN, school year, school, Profissional, Recorrente and price.
            ''' Manuals of AnoLetivo come first, so for equal keys the copy from that year is kept.
            ''' ListaManuais itself is left unchanged.
            ''' </summary>
            Public Sub AgrupaListaManuaisRespeitaAnoLetivo(ByVal AnoLetivo As Integer)
                Dim ListaTemp As List(Of Manual) = ListaManuais.FindAll(Function(x) x.AnoLetivo = AnoLetivo)
                Dim ListaOutroAno As List(Of Manual) = ListaManuais.FindAll(Function(x) x.AnoLetivo <> AnoLetivo)
                ListaTemp.AddRange(ListaOutroAno)
                Dim DcCriterios = New Dictionary(Of String, String)
                For Each Manual In ListaTemp
                    Dim key As String = Manual.Fk_AnoEscolarRef & "#" & Manual.ISBN & "#" & Manual.Fk_AnoEscolar & "#" & Manual.IDEscola & "#" & Manual.Profissional & "#" & Manual.Recorrente & "#" & Manual.Preco
                    If Not DcCriterios.ContainsKey(key) Then
                        DcCriterios.Add(key, key)
                        Me.ListaManuaisAgrupada.Add(Manual)
                    End If
                Next
                DcCriterios.Clear()
                DcCriterios = Nothing
            End Sub
            ''' <summary>
            ''' Lists the distinct school-year IDs of the current view, plus the main line's
            ''' reference year if it is absent. Example: members in years 7 and 8 with reference 9
            ''' give 7, 8, 9.
            ''' </summary>
            Public Function GetListaIdsAnosInfo() As List(Of Integer)
                Dim AnoPrincipal As Integer = LinhaPrincipal.Fk_AnoEscolarRef
                Dim LIdsAno As List(Of Integer) = (From Manual In Me.ListaManuais Select Manual.Fk_AnoEscolar).Distinct.ToList
                If Not LIdsAno.Contains(AnoPrincipal) Then
                    LIdsAno.Add(AnoPrincipal)
                End If
                Return LIdsAno
            End Function
            ''' <summary>
            ''' Same idea as GetListaIdsAnosInfo, but with year descriptions, so duplicates are
            ''' judged by text.
            ''' </summary>
            Public Function GetListaNomeAnosInfo() As List(Of String)
                'para ser usada como tooltip
                Dim AnoPrincipal As String = LinhaPrincipal.DescAno
                Dim LIdsAno As List(Of String) = (From Manual In Me.ListaManuais Select Manual.DescAno).Distinct.ToList
                If Not LIdsAno.Contains(AnoPrincipal) Then
                    LIdsAno.Add(AnoPrincipal)
                End If
                Return LIdsAno
            End Function
            Public Function TemAnosDiferentes() As Boolean
                ' True only when the current view and the main line together span more than one
                ' year description.
                Return GetListaNomeAnosInfo.Count > 1
            End Function
            Public Function ConvertInfoAnosParaInfoTooltip() As String
                ' Joined with a bare comma, without a space.
                Return String.Join(",", GetListaNomeAnosInfo)
            End Function
            ''' <summary>
            ''' Sums the stock of the current filtered view; GetTotalStockSemFiltragem below ignores
            ''' filters by using DefaultList.
            ''' </summary>
            Public Function GetTotalStock() As Integer
                Return (From Item In ListaManuais Select Item.Stock).Sum
            End Function
            Public Function GetTotalStockSemFiltragem() As Integer
                Return (From Item In DefaultList Select Item.Stock).Sum
            End Function
            Public Sub CalculaStock(ByVal DcIdsTotaisStock As Dictionary(Of Integer, Integer))
                If DcIdsTotaisStock Is Nothing Then Return
                For Each Manual In ListaManuais
                    Manual.Stock = InovarMais.Core.Extensions.Collections.Dictionaries.Try(DcIdsTotaisStock, Manual.ID_ManualEscolarAnoLetivo, 0)
                Next
            End Sub
            ''' <summary>
            ''' True when no manual in DefaultList is active, including when it is empty.
            ''' </summary>
            Public Function TodosInativos() As Boolean
                Return DefaultList.FindAll(Function(x) x.Ativo = False).Count = DefaultList.Count
            End Function
            ''' <summary>
            ''' Recomputes from DefaultList on each call and also caches the result in
            ''' ListaManuaisInativos; Ativos does the same for active ones.
            ''' </summary>
            Public Function Inativos() As List(Of Manual)
                ListaManuaisInativos = DefaultList.FindAll(Function(x) x.Ativo = False)
                Return ListaManuaisInativos
            End Function

            Public Function Ativos() As List(Of Manual)
                ListaManuaisAtivos = DefaultList.FindAll(Function(x) x.Ativo = True)
                Return ListaManuaisAtivos
            End Function
            Public Function GetDefaultList() As List(Of Manual)
                Return DefaultList
            End Function
            Public Function FiltrarEscolas(IdEscola As Integer) As List(Of Manual)
                Return DefaultList.FindAll(Function(x) x.IDEscola = IdEscola)
            End Function
            Public Function ExcluirIds(LidsManualAnoLetivo As List(Of Integer)) As List(Of Manual)
                Return DefaultList.FindAll(Function(x) Not LidsManualAnoLetivo.Contains(x.ID_ManualEscolarAnoLetivo))
            End Function
            Public Function FiltrarAnoEscolar(FkAno As Integer) As List(Of Manual)
                Return DefaultList.FindAll(Function(x) x.Fk_AnoEscolar = FkAno)
            End Function
            ''' <summary>
            ''' Filled only by AgrupaListaManuaisRespeitaAnoLetivo; each call appends to it.
            ''' </summary>
            Public Property ListaManuaisAgrupada As List(Of Manual)
        End Class
    End Class
End Namespace
