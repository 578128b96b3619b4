' Contract for projects, together with the FormuleVeldSoort enum. IProjecten exposes a settable
' Instellingen property alongside async calls for listing, searching, fetching and saving projects
' and for their costs, hours, documents and budget.
Namespace Projecten

''' <summary>Soort veld in een formule.</summary>
Public Enum FormuleVeldSoort
    ''' <summary>
    ''' Values are explicit 0 to 4, so stored integers keep their meaning even if members are
    ''' reordered.
    ''' </summary>
    Coefficient = 0
    Vast = 1
    Basis = 2
    Tekst = 3
    Getal = 4
End Enum

''' <summary>De projecten: fiches, kosten, uren, documenten en budget.</summary>
Public Interface IProjecten

    Property Instellingen As ProjectInstellingen

    Function AllesAsync(Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of ProjectKort))

    Function MaandenAsync() As Task(Of List(Of ProjectMaand))

    Function KeuzesAsync() As Task(Of ProjectKeuzes)

    Function RecentAsync(Optional maxMinuten As Integer = 10) As Task(Of List(Of ProjectKort))

    Function HaalAsync(id As String) As Task(Of ProjectFiche)

    Function ZoekAsync(tekst As String, max As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of ProjectKort))

    Function TaltenixResultaatAsync(id As String) As Task(Of List(Of ResultaatRij))

    Function KostenAsync(id As String) As Task(Of List(Of ProjectKostLijn))

    Function KostStandaardAsync(id As String) As Task(Of ProjectKostStandaard)

    ''' <summary>
    ''' Costs are entered as a batch of ProjectKostInvoer lines and removed one at a time by kostId.
    ''' Both calls return a String.
    ''' </summary>
    Function KostenIngevenAsync(id As String, lijnen As IList(Of ProjectKostInvoer)) As Task(Of String)

    Function KostVerwijderenAsync(id As String, kostId As Integer) As Task(Of String)

    Function UrenAsync(id As String) As Task(Of List(Of ProjectUurLijn))

    Function DocumentenAsync(id As String) As Task(Of List(Of ProjectDocument))

    Function BewaarAsync(w As ProjectWijziging) As Task(Of String)

    Function ProjectleiderAsync(id As String, werknemerId As Integer) As Task

    ''' <summary>
    ''' Returns an unnamed (String, String) pair, which callers reach as Item1 and Item2.
    ''' </summary>
    Function NieuwAsync(p As NieuwProject) As Task(Of (String, String))

    Function BudgetAsync(id As String) As Task(Of ProjectBudget)

    ''' <summary>
    ''' The budget is read and saved as one ProjectBudget per project id, and saving returns a
    ''' String.
    ''' </summary>
    Function BewaarBudgetAsync(id As String, b As ProjectBudget) As Task(Of String)

End Interface

End Namespace
