' Two plain holders: one gathers the database, data-access interfaces and delegate hooks for
' import code to share, the other records file and error counts, a message and per-entry import
' results.
Namespace Importeren

	Public Class ImportDiensten

		Public Property Database As TaltenixDatabase
		Public Property Profielen As PrivoNix.Importeren.IImportprofielen
		Public Property Relaties As PrivoNix.Relaties.IRelaties
		Public Property RelatieDetails As PrivoNix.Relaties.IRelatieDetails
		Public Property Werkbonnen As PrivoNix.Documenten.IWerkbonnen
		Public Property Artikelen As PrivoNix.Documenten.IArtikelen
		Public Property EigenTabellen As PrivoNix.Eigen.IEigenTabellen
		Public Property Projectkoppeling As PrivoNix.Documenten.IProjectkoppeling
		Public Property Taken As PrivoNix.Taken.ITaken
		''' <summary>
		''' Takes two strings and returns rows as string arrays; it must be assigned before it is
		''' invoked, since it starts as Nothing.
		''' </summary>
		Public Property LeesExcel As Func(Of String, String, List(Of String()))
		Public Property NieuweWerkbon As Action(Of PrivoNix.Documenten.Werkbon)
		Public Property Door As String = ""

	End Class

	Public Class ImportMapUitkomst

		Public Property Bestanden As Integer
		Public Property MetFout As Integer
		Public Property Melding As String = ""
		''' <summary>
		''' Created with the instance, so results can be added without first checking for Nothing.
		''' </summary>
		Public Property Uitkomsten As New List(Of (String, Erp.Importeren.ImportUitkomst))

	End Class

End Namespace
