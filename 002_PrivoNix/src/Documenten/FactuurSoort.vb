Namespace Documenten
''' <summary>
''' Values start at 1, so the default 0 is neither kind.
''' </summary>
Public Enum FactuurSoort

	Factuur = 1
	Creditnota = 2

End Enum
End Namespace
