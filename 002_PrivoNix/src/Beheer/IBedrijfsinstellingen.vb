' The company-settings contract reads and saves settings as String key/value dictionaries, with
' option lists keyed by String. It manages activities, users and VAT rates with their own save and
' delete calls, and submaps per Mapsoort. It also keeps single local key/value entries.
Imports PrivoNix.Documenten

Namespace Beheer
Public Interface IBedrijfsinstellingen
    Function LeesAsync() As Task(Of Dictionary(Of String, String))
    Function KeuzelijstenAsync() As Task(Of Dictionary(Of String, List(Of Optiekeuze)))
    ''' <summary>
    ''' Accepts any IDictionary, so the Dictionary from LeesAsync can be passed back after editing.
    ''' </summary>
    Function BewaarAsync(waarden As IDictionary(Of String, String)) As Task
    Function ActiviteitenAsync() As Task(Of List(Of Bedrijfsactiviteit))
    Function BewaarActiviteitAsync(a As Bedrijfsactiviteit) As Task(Of Integer)
    Function VerwijderActiviteitAsync(id As Integer) As Task
    Function GebruikersAsync() As Task(Of List(Of Optiekeuze))
    Function BtwTarievenAsync() As Task(Of List(Of BtwTariefFiche))
    Function BewaarBtwTariefAsync(t As BtwTariefFiche) As Task(Of Integer)
    ''' <summary>
    ''' Takes the same id as VerwijderBtwTariefAsync and returns a list of Strings.
    ''' </summary>
    Function BtwTariefGebruikAsync(id As Integer) As Task(Of List(Of String))
    Function VerwijderBtwTariefAsync(id As Integer) As Task

#Region " Submappen"
    ''' <summary>
    ''' Every submap call takes a Mapsoort first; SubmapToevoegenAsync takes an Integer ouder and
    ''' returns an Integer.
    ''' </summary>
    Function SubmappenAsync(soort As Mapsoort) As Task(Of List(Of Submap))
    Function SubmapToevoegenAsync(soort As Mapsoort, naam As String, ouder As Integer) As Task(Of Integer)
    Function SubmapHernoemenAsync(soort As Mapsoort, id As Integer, naam As String) As Task
    Function SubmapVerwijderenAsync(soort As Mapsoort, id As Integer) As Task
    ''' <summary>
    ''' alleenTellen selects counting only; the result is two Integers and a String.
    ''' </summary>
    Function OntbrekendeSubmappenAsync(soort As Mapsoort, alleenTellen As Boolean) As Task(Of (Integer, Integer, String))

#End Region

#Region " Locale tabel "

    ''' <summary>
    ''' De locale waarde van sleutel. Geeft Nothing terug als sleutel niet gevonden wordt.
    ''' </summary>
    Function ErpWaardeAsync(sleutel As String) As Task(Of String)

    ''' <summary>
    ''' Voegt de sleutel met waarde toe of update van de tabel WTaf
    ''' </summary>
    Function BewaarErpWaardeAsync(sleutel As String, waarde As String) As Task


#End Region
End Interface
End Namespace
