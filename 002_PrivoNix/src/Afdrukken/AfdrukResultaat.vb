' Holds the outcome of a print run: a PDF path, a page count, an error text and a layout name,
' with the strings starting empty.
Namespace Afdrukken
    Public Class AfdrukResultaat
        Public Property PdfPad As String = ""
        Public Property AantalPaginas As Integer
        Public Property Fout As String = ""
        Public Property Layout As String = ""
    End Class
End Namespace
