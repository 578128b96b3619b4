' Contract for bulk actions on selected list rows, keyed by a screen name and string row keys. The
' synchronous checks KanOpvolgen, KanAfwerken and KanPassief pair with ZetOpvolgdatumAsync,
' AfwerkenAsync and ZetActiefAsync, so a caller can ask whether a screen supports an action before
' running it. Each action returns a LijstactieUitkomst.
Namespace Lijsten

    ''' <summary>Acties op geselecteerde rijen van een lijst.</summary>
    Public Interface ILijstacties

        Function StatussenAsync(scherm As String) As Task(Of List(Of Relaties.Keuze))

        Function ZetStatusAsync(scherm As String, sleutels As IEnumerable(Of String), status As Integer) As Task(Of LijstactieUitkomst)

        Function KanOpvolgen(scherm As String) As Boolean

        Function ZetOpvolgdatumAsync(scherm As String, sleutels As IEnumerable(Of String), datum As Date) As Task(Of LijstactieUitkomst)

        Function KanAfwerken(scherm As String) As Boolean

        Function AfwerkenAsync(scherm As String, sleutels As IEnumerable(Of String)) As Task(Of LijstactieUitkomst)

        Function KanPassief(scherm As String) As Boolean

        Function ZetActiefAsync(scherm As String, sleutels As IEnumerable(Of String), actief As Boolean) As Task(Of LijstactieUitkomst)

        Function RelatieSoort(scherm As String) As String

        Function RelatiesVanAsync(scherm As String, sleutels As IEnumerable(Of String)) As Task(Of List(Of Integer))

    End Interface

End Namespace
