' Shows stock entries as rows of name or description, quantity in and quantity out, filled once
' per Init and only while visible.
Imports Gizmox.WebGUI.Forms

Public Class ManualStockInfoControl
    Inherits InovarMais.Core.Web.UserControlBase
    Public Property Dto As List(Of Models.InfoManuaisStock)
    Public Property carregado As Boolean

    Public Sub PopulateForm()
        If (Dto Is Nothing) Then Return
        ' A second call does nothing until Init clears the flag; while hidden the flag stays
        ' false, so a later visible call still fills the list.
        If carregado Then Return
        If (Visible) Then
            LV_Movimentos.Items.Clear()
            For x As Integer = 0 To Dto.Count - 1
                Dim oLvi As New ListViewItem(New String() {Dto(x).NomeAlunoOuDescricao, CStr(Dto(x).QtEntrada), CStr(Dto(x).QtSaida)})
                oLvi.ForeColor = System.Drawing.Color.DimGray
                oLvi.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Regular)
                LV_Movimentos.Items.Add(oLvi)
                oLvi.Update()
            Next
            carregado = True
        End If
    End Sub

    Public Sub Init(Dto As List(Of Models.InfoManuaisStock))
        Me.Dto = Dto
        ' Clearing the flag lets the next PopulateForm rebuild the rows from the new list.
        carregado = False
    End Sub
End Class
