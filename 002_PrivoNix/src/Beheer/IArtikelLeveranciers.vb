Imports PrivoNix.Relaties

Namespace Beheer
''' <summary>
''' Every write takes verkoopMee. For VoorkeurAsync it also syncs the sale id and sets it as
''' preference.
''' </summary>
Public Interface IArtikelLeveranciers

    ''' <summary>
    ''' De leveranciers van <paramref name="artikelId"/>.
    ''' </summary>
    Function LeesAsync(artikelId As Integer) As Task(Of ArtikelLeveranciersInfo)

    ''' <summary>
    ''' Alle catalogi voor het zoeken.
    ''' </summary>
    Function CatalogiAsync() As Task(Of List(Of CatalogusKeuze))

    ''' <summary>
    ''' De gevraagde artikel catalogus uit een andere catalogus.
    ''' </summary>
    Function CatalogusArtikelAsync(id As Integer) As Task(Of CatalogusArtikel)

    ''' <summary>
    ''' Bewaart een leverancier bij artikel van een specifieke artikel <paramref name="artikelId"/>.
    ''' </summary>
    ''' <param name="artikelId">Het artikel</param>
    ''' <param name="l">De leverancier</param>
    ''' <returns>Foutmelding of lege string.</returns>
    Function BewaarAsync(artikelId As Integer, l As ArtikelLeverancier, verkoopMee As Boolean) As Task(Of BewaarResultaat)

    ''' <summary>
    ''' Verwijdert een leverancier <paramref name="leverancierId"/> bij artikel van een specifieke artikel <paramref name="artikelId"/>.
    ''' </summary>
    ''' <param name="artikelId">Het artikel</param>
    ''' <param name="leverancierId">De leverancier</param>
    ''' <returns>Foutmelding of lege string.</returns>
    Function VerwijderAsync(artikelId As Integer, leverancierId As Integer, verkoopMee As Boolean) As Task(Of BewaarResultaat)

    ''' <summary>
    ''' Zet het artikel <paramref name="artikelId"/> op als voorkeurleverancier <paramref name="leverancierId"/>.
    ''' Bij verkoopMee wordt het verkoopid gesynchroniseerd als ook op voorkeur gezet.
    ''' </summary>
    ''' <param name="artikelId">Het artikel</param>
    ''' <param name="leverancierId">De leverancier</param>
    ''' <returns>Foutmelding of lege string.</returns>
    Function VoorkeurAsync(artikelId As Integer, leverancierId As Integer, verkoopMee As Boolean) As Task(Of BewaarResultaat)
    Function PrijsvolgingAsync(artikelId As Integer, volging As Prijsvolging, verkoopMee As Boolean) As Task(Of BewaarResultaat)
    ''' <summary>
    ''' Takes a leverancier and a catalogue together, with uitvoeren as a separate flag, and returns
    ''' a Prijsupdate either way.
    ''' </summary>
    Function PrijzenBijwerkenAsync(leverancierId As Integer, catalogusId As Integer, verkoopMee As Boolean, uitvoeren As Boolean) As Task(Of Prijsupdate)

End Interface
End Namespace
