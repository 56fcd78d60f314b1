' Displays an error text in a form and lets the user close it or download that text as a PDF.
' PopulateForm fills the text box and stores an optional title, which the print handler later
' passes to the report and uses to name the file, so PopulateForm should run before printing.
Imports Gizmox.WebGUI.Forms

Public Class JErrosProgressBar
    Inherits InovarMais.Core.Web.FormBase


    ''' <summary>
    ''' Stays empty unless PopulateForm receives a non-blank title, and it picks the download file
    ''' name.
    ''' </summary>
    Dim _TituloOpcional As String = ""

    ''' <summary>
    ''' PopulateForm
    ''' </summary>
    Public Sub PopulateForm(Erro As String, Optional Titulo As String = "")
        Me.Cursor = Cursors.WaitCursor
        txtErros.Text = Erro
        ' A blank or whitespace-only title leaves the label and the stored title unchanged.
        If Trim(Titulo) <> "" Then
            lbltitulo.Text = Titulo
            _TituloOpcional = Titulo
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Faz a saida do form
    ''' </summary>
    Private Sub BtFechar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtFechar.Click
        Me.Dispose()
        Me.Close()
    End Sub

    Private Sub btImprimir_Click(sender As Object, e As EventArgs) Handles btImprimir.Click
        Me.Cursor = Cursors.WaitCursor

        Dim RelErros As IO.Stream

        RelErros = ReportingHelper.GeraRelatorioErrosSimples(txtErros.Text, _TituloOpcional)

        ' Only spaces are replaced, so the title "Erros de Carga" downloads as
        ' "Erros_de_Carga.pdf", while no title gives "Erros.pdf".
        If _TituloOpcional <> "" Then
            Me.SendFile(RelErros, Replace(_TituloOpcional, " ", "_") & ".pdf", InovarMais.Core.Shared.DownloadContentType.Pdf)
        Else
            Me.SendFile(RelErros, "Erros.pdf", InovarMais.Core.Shared.DownloadContentType.Pdf)
        End If

        Me.Cursor = Cursors.Default
    End Sub

End Class
