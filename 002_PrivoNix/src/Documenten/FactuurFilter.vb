Namespace Documenten
''' <summary>
''' Open and Vervallen split unpaid invoices by due date, so they never overlap.
''' </summary>
Public Enum FactuurFilter

	Alle

	' Nog niet volledig betaald en niet vervallen
	Open

	' Vervaldag verstreken en nog niet volledig betaald
	Vervallen

	Betaald

	' Onderweg naar Peppol, status nog niet gekend
	PeppolOnderweg

	' Er ging iets fout met de verzending van deze factuur
	PeppolFout

End Enum
End Namespace
