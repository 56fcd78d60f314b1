' Builds the address of a help PDF from the referring page's folder, choosing the file by program
' type, shows it in the embedded viewer and lets the user print it.
Imports ManuaisEscolares.Services
Public Class JAjudaImportarManuais

    Public Sub PopulateForm(ByVal Programa As TipoPrograma)


        ' Keeping only scheme, host and path drops any query or fragment, and a missing referrer
        ' becomes an empty string.
        Dim UrlReferente As String = If(System.Web.HttpContext.Current.Request.UrlReferrer?.GetLeftPart(System.UriPartial.Path), "")
        Dim LastIndexOf As Integer = UrlReferente.LastIndexOf("/")
        ' With no referrer, or no slash, the viewer keeps its default content.
        If LastIndexOf < 0 Then Exit Sub

        Dim UrlWebSite As String = UrlReferente.Substring(0, LastIndexOf)
        Dim Manual As String = ""
        If Programa = TipoPrograma.SASE Then
            ' The current millisecond (0 to 999) changes the query, making a cached copy less
            ' likely to be reused.
            Manual = UrlWebSite & "/Manuais/ASE_manuais_escolares.pdf?v=" & Date.Now.Millisecond
        Else
            Manual = UrlWebSite & "/Manuais/Importar_Manuais_Escolares_Alunos.pdf?v=" & Date.Now.Millisecond
        End If
        HtmlBox1.Url = Manual

    End Sub

    Private Sub btImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btImprimir.Click

        HtmlBox1.Print()

    End Sub
End Class
