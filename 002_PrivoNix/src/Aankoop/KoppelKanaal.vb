Namespace Aankoop
''' <summary>
''' Pdf is the implicit 0 and so the default; an unset value means Pdf.
''' </summary>
Public Enum Koppelkanaal
    ''' <summary>
    ''' Het originele PDF-bestand als bijlage.
    ''' </summary>
    Pdf

    ''' <summary>
    ''' PDF met gestructureerd UBL (XML) voor automatische verwerking.
    ''' </summary>
    PdfMetUbl

    ''' <summary>
    ''' PDF met een CSV-bestand.
    ''' </summary>
    PdfMetCsv
    Geen = Pdf
    Ubl = PdfMetUbl
    Peppolbox = PdfMetUbl
    BestandPeppolSoort = PdfMetUbl
    Csv = PdfMetCsv
    BestandCsv = PdfMetCsv
End Enum
End Namespace
