Namespace Etiketten

''' <summary>Etikettenontwerpen opvragen, bewaren, verwijderen.
''' Artikels opzoeken die als input dienen. En tenslotte: een pdf-bestand of een preview ervan aanmaken.</summary>
Public Interface IEtiketten

    ''' <summary>Alle ontwerpen opvragen.</summary>
    Function OntwerpenAsync() As Task(Of List(Of EtiketOntwerp))

    ''' <summary>Een bestaand ontwerp bewaren of toevoegen.</summary>
    ''' <returns>Het id van het ontwerp.</returns>
    Function BewaarAsync(ontwerp As EtiketOntwerp) As Task(Of Integer)

    ''' <summary>Een ontwerp verwijderen.</summary>
    Function VerwijderAsync(id As Integer) As Task

    ''' <summary>Een lijst artikels opzoeken.</summary>
    ''' <param name="vragen">Verzameling van artikels en het aantal waarvoor we de lijst vragen.</param>
    Function ArtikelsAsync(vragen As IEnumerable(Of EtiketVraag), prijs As Integer) As Task(Of List(Of EtiketArtikel))

    ''' <summary>Artikels zoeken op naam, artikelcode, barcode, plaats, enz.</summary>
    Function ZoekAsync(tekst As String, prijs As Integer, maximum As Integer) As Task(Of List(Of EtiketArtikel))

    ''' <summary>De artikels op een locatie en plaats opvragen.</summary>
    Function OpLocatieAsync(locatieId As Integer, plaats As String, prijs As Integer) As Task(Of List(Of EtiketArtikel))

    ''' <summary>Alle artikels van een bepaalde bestelbon.</summary>
    ''' <param name="nummer">Het bestelbonnummer</param>
    ''' <param name="perStuk">Een etiket per stuk.</param>
    ''' <param name="prijs">De prijs die toegepast zal worden.</param>
    Function VanBestelbonAsync(nummer As String, perStuk As Boolean, prijs As Integer) As Task(Of List(Of EtiketArtikel))

    ''' <summary>Voorbeeld opmaken van de layout.</summary>
    Function VoorbeeldAsync(ontwerp As EtiketOntwerp, artikels As List(Of EtiketArtikel), start As Integer) As Task(Of Afdrukken.LayoutVoorbeeld)

    ''' <summary>Pdf opmaken en bewaren.</summary>
    Function PdfAsync(ontwerp As EtiketOntwerp, artikels As List(Of EtiketArtikel), start As Integer, Optional uitPad As String = "") As Task(Of Afdrukken.LayoutVoorbeeld)

End Interface

''' <summary>De plek van een artikel in de layout.</summary>
Public Structure EtiketPlek
    ''' <summary>
    ''' EtiketPlek is a structure. Assigning it, passing it by value or returning it copies all five
    ''' fields, so changing a copy leaves the original as it was.
    ''' </summary>
    Public Pagina As Integer
    Public Rij As Integer
    Public Kolom As Integer
    ''' <summary>
    ''' Pagina, Rij and Kolom are whole numbers, while X and Y are Doubles and can take fractional
    ''' values.
    ''' </summary>
    Public X As Double
    Public Y As Double
End Structure

End Namespace
