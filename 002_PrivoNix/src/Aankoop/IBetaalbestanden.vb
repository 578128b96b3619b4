Namespace Aankoop
''' <summary>
''' By default TeBetalenAsync leaves out invoices already placed in a payment file but not yet
''' marked paid, so TeBetalenAsync(True) is needed to see them. AlsBetaaldAsync returns how many
''' invoices changed, while IntrekkenAsync returns nothing. InhoudAsync turns .zip into .bna, so the
''' extension alone does not show that the content is a zip.
''' </summary>
Public Interface IBetaalbestanden

    ''' <summary> De bankrekeningen waartoe ingelogde controller toegang heeft. </summary>
    Function RekeningenAsync() As Task(Of List(Of Bankrekening))

    ''' <summary>
    ''' Alle goedgekeurde facturen die nog te betalen zijn. 
    ''' Indien ookInBestand Waar is, ook degene die toegevoegd werden 
    ''' aan een betaalbestand maar daar nog niet gemarkeerd werden als betaald.
    ''' </summary>
    Function TeBetalenAsync(Optional ookInBestand As Boolean = False) As Task(Of List(Of TeBetalen))

#Region "Betaalbestanden"

    ''' <summary>
    ''' Maakt een betaalbestand aan van de aankoopfacturen met <paramref name="ids"/> en de opties in <paramref name="opties"/>
    ''' </summary>
    Function MaakAsync(ids As IEnumerable(Of Integer), opties As BetaalbestandOpties) As Task(Of BetaalbestandResultaat)

    ''' <summary>
    ''' De meest recente bestanden.
    ''' </summary>
    Function BestandenAsync() As Task(Of List(Of BetaalbestandKort))

    ''' <summary>
    ''' Haalt info en binary op van laatste verzonden binary voor betaalbestand <paramref name="id"/> 
    ''' als een door de cliënt af te drukken bestand, waarbij voor een zip-bestand een aangepaste extensie 
    ''' wordt gegeven (.zip -> .bna).
    ''' </summary>
    Function InhoudAsync(id As Integer) As Task(Of (String, Byte()))

    ' Uitbetaling

    ''' <summary>
    ''' Zet het bestand <paramref name="id"/> op "Uitbetaald", 
    ''' waarbij alle 'fsBetaalbestand = id' factuur de status 
    ''' 'fsAfgewerkt' verkrijgen. Geeft hun aantal terug.
    ''' </summary>
    Function AlsBetaaldAsync(id As Integer) As Task(Of Integer)

    ''' <summary>
    ''' Heft de uitbetaling van het bestand met <paramref name="id"/> op, 
    ''' waarbij alle 'fsUitbetaald AND fsBetaalbestand = id' factuur weer 
    ''' de status 'fsDefinitief' verkrijgen.
    ''' </summary>
    Function IntrekkenAsync(id As Integer) As Task

#End Region
End Interface
End Namespace
