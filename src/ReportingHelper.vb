Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Report state and the simple PDF reports of the module.
''' </summary>
Public Class ReportingHelper

    ''' <summary>
    ''' The textbook record whose movements the stock screens last showed.
    ''' </summary>
    Public Shared Property Reporting_GestaoStock_IdManualEscolarAnoLetivo As Integer

    ''' <summary>
    ''' A PDF with the title ("Erros" when none is given) and the text, positioned at its start.
    ''' </summary>
    Public Shared Function GeraRelatorioErrosSimples(ByVal Texto As String, ByVal Titulo As String) As IO.Stream
        If Trim(Titulo) = "" Then Titulo = "Erros"
        Dim ms As New IO.MemoryStream
        Dim doc As New Document(PageSize.A4)
        Dim writer = PdfWriter.GetInstance(doc, ms)
        writer.CloseStream = False
        doc.Open()
        doc.Add(New Paragraph(Titulo, FontFactory.GetFont(FontFactory.HELVETICA_BOLD, 14)))
        doc.Add(New Paragraph(Texto, FontFactory.GetFont(FontFactory.HELVETICA, 10)))
        doc.Close()
        ms.Position = 0
        Return ms
    End Function

End Class
