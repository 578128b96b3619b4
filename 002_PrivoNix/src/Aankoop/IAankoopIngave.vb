Namespace Aankoop
''' <summary>
''' BewaarIngaveAsync decides between insert and replace from Id alone, so an ingave copied with its
''' old Id overwrites that record instead of adding one. NieuweIngaveAsync and HaalIngaveAsync
''' return Nothing when not found, so test Is Nothing before use. For VerwijderAankoopAsync and
''' ZetFactuurBetaaldAsync an empty string means success; in VB a Nothing string also equals "" in
''' an = comparison, so such a check treats both alike.
''' </summary>
Public Interface IAankoopIngave

    ''' <summary>
    ''' De keuzelijsten die nodig zijn om het ingavescherm te vullen.
    ''' </summary>
    Function IngaveKeuzesAsync(leverancierLand As Integer) As Task(Of IngaveKeuzes)

    ''' <summary>
    ''' Maakt een nieuwe <see cref="AankoopIngave"/> aan voor de indicatie leverancierId.
    ''' Geeft Nothing terug als niet gevonden.
    ''' </summary>
    Function NieuweIngaveAsync(leverancierId As Integer, soort As Integer) As Task(Of AankoopIngave)

    ''' <summary>
    ''' Haalt <see cref="AankoopIngave"/> op met <paramref name="id"/>.
    ''' Geeft Nothing terug als niet gevonden.
    ''' </summary>
    Function HaalIngaveAsync(id As Integer) As Task(Of AankoopIngave)

    ''' <summary>
    ''' De standaardwaarden voor een project: facturatiewijze, inbegrepen bedrag, te factureren bedrag.
    ''' </summary>
    Function ProjectStandaardAsync(projectId As String) As Task(Of (String, Integer, Integer))

    ''' <summary>
    ''' Valideert de ingave <paramref name="f"/>. 
    ''' Als f.Id = 0, wordt gepoogd om deze als nieuwe ingave 
    ''' toe te voegen. Als f.Id > 0 wordt de ingave met dezelfde id vervangen.
    ''' </summary>
    Function BewaarIngaveAsync(f As AankoopIngave) As Task(Of IngaveResultaat)

    ''' <summary>
    ''' Verwijdert de <see cref="AankoopfactuurFiche"/> met <paramref name="id"/>.
    ''' </summary>
    ''' <returns>Foutmelding of lege string.</returns>
    Function VerwijderAankoopAsync(id As Integer) As Task(Of String)

    ' Betalingen

    ''' <summary>
    ''' Het openstaand saldo en alle lopende betalingen op een factuur.
    ''' </summary>
    Function BetaalstandAsync(id As Integer) As Task(Of Betaalstand)

    ''' <summary>
    ''' Verwerkt een aankoopbetaling of inbreng voor <paramref name="id"/> van <paramref name="bedrag"/> op <paramref name="datum"/>.
    ''' </summary>
    Function BetalingToevoegenAsync(id As Integer, datum As Date, bedrag As Double, opmerking As String) As Task(Of String)

    ''' <summary>
    ''' Verwijdert een aankoopbetaling <paramref name="betalingId"/> van <paramref name="id"/>.
    ''' </summary>
    Function BetalingVerwijderenAsync(id As Integer, betalingId As Integer) As Task(Of String)

    ''' <summary>
    ''' Markeert facturen met <paramref name="ids"/> volledig als betaald op <paramref name="datum"/>.
    ''' </summary>
    Function FactuurBetaaldAsync(ids As IEnumerable(Of Integer), datum As Date) As Task(Of (Integer, String))

    ''' <summary>
    ''' Vinkt de aankoopfactuur met <paramref name="id"/> aan of uit als volledig betaald.
    ''' Geeft een foutmelding terug indien niet gelukt, of lege string als alles goed ging.
    ''' </summary>
    Function ZetFactuurBetaaldAsync(id As Integer, betaald As Boolean) As Task(Of String)
End Interface
End Namespace
