Namespace Automatisatie
''' <summary>
''' Documents are addressed by a soort String plus an id String, so numeric and text keys share one
''' form across these calls.
''' </summary>
Public Interface IAutomatisatie

    ' Regels

    Function SoortenAsync() As Task(Of List(Of AutoSoort))
    Function RegelsAsync() As Task(Of List(Of AutoRegel))
    Function BewaarRegelAsync(r As AutoRegel) As Task(Of Integer)
    Function VerwijderRegelAsync(id As Integer) As Task

    ' Gebeurtenissen

    Function WijzigingenAsync(soorten As IEnumerable(Of String)) As Task(Of List(Of AutoGebeurtenis))
    Function TijdAsync(r As AutoRegel) As Task(Of List(Of AutoGebeurtenis))

    ' Opvolging

    ''' <summary>
    ''' Plaatst <paramref name="datum"/> op de gevraagde <paramref name="id"/> en <paramref name="soort"/>, 
    ''' met het uitvoerende contact <paramref name="door"/>.
    ''' Geeft waar terug indien datum gewijzigd is.
    ''' </summary>
    Function ZetOpvolgdatumAsync(soort As String, id As String, datum As Date, door As String) As Task(Of Boolean)

    ' Documenten

    Function DocumentAsync(soort As String, id As String) As Task(Of AutoDocument)

    Function VerwantAsync(soort As String, id As String, doel As String) As Task(Of String)
    ''' <summary>
    ''' Like ZetOpvolgdatumAsync, this takes the acting contact as door and returns a Boolean.
    ''' </summary>
    Function ZetStatusAsync(soort As String, id As String, status As Integer, door As String) As Task(Of Boolean)

    ' Uitvoer

    ''' <summary>
    ''' Maakt een nieuwe taak op basis van regel <paramref name="regelId"/> 
    ''' voor document <paramref name="id"/> van type <paramref name="soort"/>.
    ''' </summary>
    Function KerenAsync(regelId As Integer, soort As String, id As String) As Task(Of Integer)

    ' Logboek

    Function LogAsync(regels As IEnumerable(Of AutoLogRegel)) As Task
    ''' <summary>
    ''' LogAsync takes several regels at once, and LogboekAsync reads back at most maximum of them.
    ''' </summary>
    Function LogboekAsync(maximum As Integer) As Task(Of List(Of AutoLogRegel))
    Function TaakMakenAsync(t As ErpTaak) As Task
    Function TakenAsync(voor As String) As Task(Of List(Of ErpTaak))
    ''' <summary>
    ''' Tasks are fetched per voor and closed by id, with the contact passed in door.
    ''' </summary>
    Function TaakGedaanAsync(id As Integer, door As String) As Task
End Interface
End Namespace
