' Reads an offer's language settings and looks up article details, each over one open connection.
' TalenAsync returns the offer's language, held to 1–4, with the languages 1–4 that have a
' description in the system code table. ArtikelInfoAsync turns such a language number into a
' description column and runs one query shape per Bibliotheektabellen entry. It gathers the rows
' in one dictionary keyed by Offerteacties.ArtikelSleutel.
Imports PrivoNix
Imports PrivoNix.Lijsten
Imports PrivoNix.Offertes
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Offertes
Partial Public Class SqlOffertes
	Implements IOffertes, IWeergavebron

	''' <summary>
	''' Laad de taal van de offerte (1 tot 4, standaard 1)
	''' en de talen die voor een offerte beschikbaar zijn.
	''' </summary>
	Public Async Function TalenAsync(offerteId As String) As Task(Of (doctaal As Integer, talen As List(Of (Id As Integer, Omschrijving As String)))) Implements IOffertes.TalenAsync
		Using conn = Await _db.OpenAsync()

			' De taal van de offerte
			Dim taal As Integer? = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT ISNULL(NULLIF(language, 0), 1) FROM TALTENIX.estimate WHERE id = @offerteId",
								New With {offerteId})

			' Welke talen beschikbaar zijn
			Dim talen As List(Of (Integer, String)) = (Await conn.QueryAsync(Of (Integer, String))(
				$"SELECT CAST(value AS int), CAST(descr_l1 AS nvarchar(100)) FROM {_db.Sys}code WHERE code = 4 AND value BETWEEN 1 AND 4 AND ISNULL(CAST(descr_l1 AS nvarchar(100)), N'') <> N'' ORDER BY value")).ToList()

			' A missing offer row gives Nothing and so language 1, the SQL already maps NULL and 0
			' to 1, and the clamp turns e.g. 7 into 4.
			Return (Math.Max(1, Math.Min(4, If(taal, 1))), talen)
		End Using
	End Function

	Public Async Function ArtikelInfoAsync(artikels As IEnumerable(Of (soort As Integer, Id As Integer)), taal As Integer) As Task(Of Dictionary(Of String, ArtikelInfo)) Implements IOffertes.ArtikelInfoAsync
		Dim result = New Dictionary(Of String, ArtikelInfo)
		' The column name is pasted into the SQL text, so the clamp limits it to
		' descr_l1..descr_l4: taal 3 gives descr_l3, 0 gives descr_l1, 9 gives descr_l4.
		Dim taalKolom = $"descr_l{Math.Max(1, Math.Min(4, taal))}"

		Dim artikelLijst = artikels.ToList()

		Using conn = Await _db.OpenAsync()
			' Elk Bibliotheektabellen-element heeft eigen vorm. Elke query dus apart opstellen:
			For Each artikeltype In Bibliotheektabellen
				' Alleen verschillende waarden uitvoeren
				Dim artIds = (From a In artikelLijst Where a.soort = artikeltype.Item1 Select a.Id).Distinct.ToList()
				If artIds.Count > 0 Then
					' An empty Item3 or Item4 drops that join and selects N'', so every table
					' yields the same columns; a blank description in the chosen language falls
					' back to descr_l1.
					Dim query = String.Format(<![CDATA[
SELECT x.id AS Id, ISNULL(CAST(x.call_id AS nvarchar(100)), N'') AS Code,
       COALESCE(NULLIF(LTRIM(RTRIM(CAST(x.{0} AS nvarchar(max)))), N''), CAST(x.descr_l1 AS nvarchar(max)), N'') AS Omschrijving,
       {1} AS Leverancier,
       {2} AS Merk,
       ISNULL(NULLIF(CAST(g.descr_l1 AS nvarchar(200)), N''), ISNULL(CAST(g.call_id AS nvarchar(100)), N'')) AS Groep
FROM TALTENIX.{3} AS x
{4}
{5}
LEFT JOIN TALTENIX.[group] AS g ON g.id = x.group_id
WHERE x.id IN @deel]]>.Value, taalKolom,
							   If(artikeltype.Item3 = "", "N''", "ISNULL(CAST(r.name AS nvarchar(200)), N'')"),
							   If(artikeltype.Item4 = "", "N''", "ISNULL(CAST(v.vendor AS nvarchar(200)), N'')"),
							   artikeltype.Item2,
							   If(artikeltype.Item3 = "", "", $"LEFT JOIN TALTENIX.relation AS r ON r.id = {artikeltype.Item3}"),
							   If(artikeltype.Item4 = "", "", $"LEFT JOIN TALTENIX.vendor AS v ON v.id = {artikeltype.Item4}"))

					' Neem elke 1000 records
					For iStart = 0 To artIds.Count - 1 Step 1000
						' Dapper expands the list into IN parameters; 2500 IDs run three queries
						' of 1000, 1000 and 500.
						For Each v In Await conn.QueryAsync(Of ArtikelInfo)(query, New With {.deel = artIds.Skip(iStart).Take(1000).ToList()})
							v.Type = artikeltype.Item1
							' A repeated key overwrites the earlier entry.
							result(Offerteacties.ArtikelSleutel(artikeltype.Item1, v.Id)) = v
						Next
					Next
				End If
			Next
		End Using

		' Requested IDs without a matching row are absent from the dictionary.
		Return result
	End Function

End Class
End Namespace
