Namespace Aankoop
''' <summary>
''' ZetGoedkeurderAsync and ToewijzenAsync both empty the later approvers of the same or unknown
''' plaats, so one assignment can undo names set further along the route. In ToewijzenAsync, Nothing
''' and an empty namen both fill in the proposal, so an empty list does not clear approvers. In
''' VlaggenAsync each phase flag is a nullable Boolean and can be passed as Nothing on its own.
''' </summary>
Public Interface IGoedkeuring

    ' Goedkeurders

    ''' <summary>
    ''' Haalt alle goedkeurders terug als lijst personen id + fullname
    ''' </summary>
    Function GoedkeurdersAsync() As Task(Of List(Of Goedkeurder))

    ' Goedkeuringsinstellingen

    ''' <summary>Voegt <paramref name="email"/> toe als mailadres of verwijdert mailadres van de goedkeurder <paramref name="g"/>.</summary> 
    Function BewaarEmailAsync(g As Goedkeurder, email As String) As Task(Of String)
    Function GoedkeurInstellingenAsync() As Task(Of GoedkeurInstellingen)
    Function BewaarGoedkeurInstellingenAsync(i As GoedkeurInstellingen) As Task

    ' Goedkeurders toewijzen

    ''' <summary>
    ''' De ideale goedkeurders op het goedkeuringstraject van de factuur met <paramref name="id"/>,
    ''' op basis van kostenplaatsverdeling en goedkeurdrempels.
    ''' </summary>
    Function VoorstelAsync(id As Integer) As Task(Of List(Of String))

    ''' <summary>
    ''' Wijst <paramref name="naam"/> toe als goedkeurder van de factuur met <paramref name="id"/>
    ''' en neemt leeg toe voor alle latere goedkeurders van eenzelfde of onbekende plaats.
    ''' </summary>
    Function ZetGoedkeurderAsync(id As Integer, plaats As Integer, naam As String) As Task(Of String)

    ''' <summary>
    ''' Wijst <paramref name="namen"/> toe als goedkeurders van de facturen met <paramref name="ids"/>
    ''' en neemt leeg toe voor alle latere goedkeurders van eenzelfde of onbekende plaats.
    ''' Indien <paramref name="namen"/> ongezet of leeg is, wordt voor elk van <paramref name="ids"/> 
    ''' de goedkeurdersvoorstel bepaald en ingevuld.
    ''' </summary>
    ''' <returns>Gewijzigde id en foutmeldingen.</returns>
    Function ToewijzenAsync(ids As IEnumerable(Of Integer), Optional namen As IList(Of String) = Nothing) As Task(Of (Integer, String))

    ''' <summary>
    ''' Keurt de factuur <paramref name="id"/> goed op <paramref name="plaats"/> of weigert ze met <paramref name="opmerking"/>.
    ''' </summary>
    Function KeurAsync(id As Integer, plaats As Integer, goed As Boolean, opmerking As String) As Task(Of String)

    ''' <summary>
    ''' Vlagt de facturen met <paramref name="ids"/> voor de fasen betaling en/of boekhouding.
    ''' Geeft het aantal vlaggen terug en foutmeldingen.
    ''' </summary>
    Function VlaggenAsync(ids As IEnumerable(Of Integer), betaling? As Boolean, boekhouding? As Boolean) As Task(Of (Integer, String))

    ' Herinneringen

    ''' <summary>Alle te herinneren goedkeurders met de bijhorende facturen.</summary> 
    Function HerinneringenAsync() As Task(Of List(Of Herinnering))

    ''' <summary>
    ''' Both reminder calls take the moment as nu, so a check and its matching
    ''' HerinneringVerstuurdAsync can be given the same value.
    ''' </summary>
    Function HerinneringNodigAsync(nu As Date) As Task(Of Boolean)

    Function HerinneringVerstuurdAsync(nu As Date) As Task
End Interface
End Namespace
