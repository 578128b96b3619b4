' Previews moving a work order to a project. It reads the order's header through
' KopNaarProjectAsync, takes the project id, name and WaaromNiet's reason from it, and counts
' material and labor lines using the shared MateriaalNaarProject and UrenNaarProject filters.
Imports PrivoNix.Documenten
Imports Dapper
Namespace Documenten

	Partial Public Class SqlWerkbonnen
		Implements PrivoNix.Documenten.IWerkbonnen

		''' <inheritdoc/>
		Public Async Function NaarProjectVoorbeeldAsync(werkbon As String) As Task(Of WerkbonNaarProject) Implements IWerkbonnen.NaarProjectVoorbeeldAsync
			' All three queries share this one connection, which is disposed when the block ends.
			Using con = Await _db.OpenAsync()
				Dim kop = Await KopNaarProjectAsync(con, Nothing, werkbon)

				' A missing header gives empty strings, not Nothing, for ProjectId and Project.
				Dim r = New WerkbonNaarProject With {
				 .ProjectId = If(kop?.ProjectId, ""),
				 .Project = If(kop?.Project, ""),
				 .Fout = WaaromNiet(kop)
				}

				'	Niet noodzakelijk meer opties
				If kop Is Nothing Then Return r

				'	Materiaalregels
				r.Materiaal = Await con.ExecuteScalarAsync(Of Integer)(
				 $"SELECT COUNT(*) FROM TALTENIX.workdoc_material AS l WHERE {MateriaalNaarProject}",
				 New With {.wb = werkbon})

				'	Urenregels
				r.Uren = Await con.ExecuteScalarAsync(Of Integer)(
				 $"SELECT COUNT(*) FROM TALTENIX.workdoc_labor AS l WHERE {UrenNaarProject}",
				 New With {.wb = werkbon})

				' When no header is found, the function returns earlier and the Materiaal and Uren
				' counts are left unset.
				Return r
			End Using
		End Function

	End Class

End Namespace
