Imports PrivoNix.Boekhouding

Namespace Boekhouding

    ''' <summary>
    ''' Stekker naar een extern boekhoudpakket. Stelt Exact en Informer
    ''' eenduidig voor aan de boekhoud-steunmodule. Niet-kritieke afwijkingen
    ''' worden als melding geretourneerd; alleen kritieke fouten werpen een uitzondering.
    ''' </summary>
    Public Interface IPakketStekker

        ''' <summary>
        ''' Failures that are not critical come back as messages, so callers must inspect the
        ''' returned results and not rely only on catching exceptions.
        ''' </summary>
        ReadOnly Property Beschrijving As PakketBeschrijving

        ''' <summary>
        ''' Controleert de verbinding en credentials.
        ''' </summary>
        Function TestAsync(annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of String)

        ''' <summary>
        ''' Verstuurt de gegeven documenten (een verzameling). Bij bulk-uitvoer
        ''' sturen Exact en Informer als verzameling; de voortgang rapporteert per
        ''' document. Documenten die niet in aanmerking komen worden met een
        ''' melding en zonder resultaat-record geretourneerd.
        ''' </summary>
        Function VerkoopAsync(documenten As IList(Of Documentsleutel), proef As Boolean, voortgang As IProgress(Of String), annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of List(Of BoekhoudResultaat))

        ''' <summary>
        ''' Geeft de relatiebestanden van het pakket, voor het actualiseren van
        ''' de relaties in de database.
        ''' </summary>
        Function RelatiesAsync(annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of List(Of PakketRelatie))

        ''' <summary>
        ''' Geeft de aankoopfacturen vanaf <paramref name="vanaf"/>, met de
        ''' bijbehorende relatie-extern-id. Ontbrekende gegevens worden aangevuld
        ''' met <see cref="AankoopPdfAsync"/>.
        ''' </summary>
        Function AankopenAsync(vanaf As Date, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of List(Of PakketAankoop))

        ''' <summary>
        ''' Haalt de factuur-PDF voor een extern-id. Lege inhoud betekent dat de
        ''' factuur op de pakket-website niet beschikbaar is.
        ''' </summary>
        Function AankoopPdfAsync(externId As String, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of Byte())

        ''' <summary>
        ''' Voert de ophaal-stap uit voor de gegeven aankopen. Bij bulk-uitvoer
        ''' (Informer) sturen als verzameling; Exact zonder inhoudende ophaalstap.
        ''' </summary>
        Function BinnenhalenAsync(aankopen As IList(Of PakketAankoop), voortgang As IProgress(Of String), annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of List(Of BoekhoudResultaat))

        ''' <summary>
        ''' Geeft de openstaande posten van het pakket.
        ''' </summary>
        Function OpenstaandAsync(annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of List(Of PakketOpenPost))

        ''' <summary>
        ''' Geeft de verkoopfacturen in ons boekhoudpakket voor een periode, ter
        ''' herkenning als al verstuurd.
        ''' </summary>
        Function VerkoopInPakketAsync(van As Date, tot As Date, annuleer As Threading.CancellationToken) As Threading.Tasks.Task(Of List(Of PakketVerkoop))

    End Interface

End Namespace
