' Cash-book access where amounts such as the saldo are Double, and VrijeIngaveAsync, KassaldoAsync
' and VerwijderLaatsteAsync each return a String.
Namespace Documenten
Public Interface IKasboek

	Function ActiefAsync() As Task(Of Boolean)

	' De rijen van het kasboek in een periode
	Function LijstAsync(van As Date?, tot As Date?, metArchief As Boolean) As Task(Of List(Of Kasboekrij))

	Function SaldoAsync() As Task(Of Double)

	Function BetaalwijzenAsync() As Task(Of List(Of PrivoNix.Relaties.Keuze))

	Function VrijeIngaveAsync(rij As Kasboekrij) As Task(Of String)

	Function MagKassaldoAsync() As Task(Of Boolean)

	Function KassaldoAsync(nieuwSaldo As Double, opmerking As String) As Task(Of String)

	Function VerwijderLaatsteAsync(id As Integer) As Task(Of String)

	''' <summary>
	''' Takes a single required tot date, unlike LijstAsync whose bounds are both optional Date?
	''' values.
	''' </summary>
	Function ArchiverenAsync(tot As Date) As Task(Of Integer)

End Interface
End Namespace
