' Contract for managing users and groups: listing, creating and deleting them, and editing rights,
' group members, fiches and preferences. Most write calls return a String result. NieuwAsync takes
' a kopieVan id alongside login, name and password, and returns an Integer together with a String.
Namespace Gebruikers

''' <summary>Gebruikers, groepen en hun rechten.</summary>
Public Interface IGebruikers

    Function LijstAsync(Optional metGroepen As Boolean = False) As Task(Of List(Of GebruikerKort))

    Function SchermmenusAsync() As Task(Of List(Of Schermmenu))

    Function RechtenAsync(id As Integer) As Task(Of List(Of Recht))

    Function BewaarRechtenAsync(id As Integer, rechten As IEnumerable(Of Recht)) As Task(Of String)

    Function NieuwAsync(login As String, naam As String, wachtwoord As String, isGroep As Boolean, kopieVan As Integer) As Task(Of (Integer, String))

    Function VerwijderAsync(id As Integer) As Task(Of String)

    ''' <summary>
    ''' Members are exchanged as plain Integer ids, the same id type that RechtenAsync and HaalAsync
    ''' take.
    ''' </summary>
    Function LedenAsync(groepId As Integer) As Task(Of List(Of Integer))

    Function BewaarLedenAsync(groepId As Integer, leden As IEnumerable(Of Integer)) As Task(Of String)

    Function HaalAsync(id As Integer) As Task(Of GebruikerFiche)

    ''' <summary>
    ''' taltenixVelden is passed with each call, separately from the fiche.
    ''' </summary>
    Function BewaarAsync(f As GebruikerFiche, taltenixVelden As Boolean) As Task(Of String)

    Function VoorkeurenAsync(gebruikerId As Integer) As Task(Of GebruikerVoorkeuren)

    Function WerknemersAsync() As Task(Of List(Of Relaties.Keuze))

End Interface

End Namespace
