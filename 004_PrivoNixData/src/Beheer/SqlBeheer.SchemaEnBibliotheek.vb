' Reads table metadata and library lookups from SQL Server through Dapper. SchemaAsync serves
' column info from the shared _schema cache and, on a miss, fills it through SchemaLezenAsync,
' which queries sys.columns and throws when the table yields no columns. GroepNamenAsync turns
' group ids into "code  description" labels. BibliotheekAsync picks a source table by type, builds
' filters from the group and search words, and returns at most maximum candidates with their type
' names filled in.
Imports System.Threading
Imports PrivoNix.Beheer
Imports Dapper

Namespace Beheer

Partial Public Class SqlBeheer
    Implements IBeheer

	''' <summary>
	''' Geeft kolomnamen en types terug in [schema].[tabel]
	''' </summary>
	Private Async Function SchemaAsync(tabel As String) As Task(Of Dictionary(Of String, (Type As String, Lengte As Integer)))
		Dim info As Dictionary(Of String, (Type As String, Lengte As Integer)) = Nothing

		' On a miss the database is read once and the result is stored under this name, so later
		' calls with the same key skip the query.
		If Not _schema.TryGetValue(tabel, info) Then
			info = Await SchemaLezenAsync(_db, tabel)

			_schema(tabel) = info
		End If

		Return info
	End Function

	''' <summary>
	''' Leest kolomnamen, types en lengtes van <paramref name="tabel"/> uit sys.columns
	''' </summary>
	Friend Shared Async Function SchemaLezenAsync(db As TaltenixDatabase, tabel As String) As Task(Of Dictionary(Of String, (String, Integer)))
		Dim info As Dictionary(Of String, (String, Integer))

		Using conn = Await db.OpenAsync

			' Lengths are in characters: nvarchar and nchar store bytes, so nvarchar(50) has
			' max_length 100 and gives 50, while -1 marks (max) and any other type gives 0.
			Dim sql = "
SELECT c.name AS Kolom, ty.name AS Type,
       CASE WHEN c.max_length = -1 THEN -1 WHEN ty.name IN (N'nvarchar', N'nchar') THEN c.max_length / 2 WHEN ty.name IN (N'varchar', N'char') THEN c.max_length ELSE 0 END AS Lengte
FROM sys.columns AS c INNER JOIN sys.types AS ty ON ty.user_type_id = c.user_type_id
WHERE c.object_id = OBJECT_ID(@tabel) AND c.is_computed = 0 AND ty.name <> N'timestamp'"
			Dim lijnen = Await conn.QueryAsync(Of (String, String, Integer))(sql, New With {tabel})

			' Keys are case-insensitive, so lookups for "Naam" and "naam" find the same column.
			info = lijnen.ToDictionary(Function(r) r.Item1, Function(r) (r.Item2, r.Item3), StringComparer.OrdinalIgnoreCase)

		End Using

		' OBJECT_ID gives NULL for an unknown name, so no rows match, and an empty result is
		' treated as a missing table.
		If info.Count = 0 Then
			Throw New InvalidOperationException($"Tabel {tabel} niet gevonden.")
		End If

		Return info
	End Function

	''' <summary>
	''' Geef de namen van de groepen <paramref name="ids"/> terug
	''' </summary>
	Public Async Function GroepNamenAsync(ids As IEnumerable(Of Integer)) As Task(Of Dictionary(Of Integer, String)) _
			Implements IBeheer.GroepNamenAsync

		' A null ids is treated as empty, and zeros and duplicates are dropped, so {0, 5, 5, 7}
		' becomes [5, 7].
		Dim lijst = If(ids, Enumerable.Empty(Of Integer)).Where(Function(i) i <> 0).Distinct().ToList

		' Returning early means no query is sent with an empty IN list.
		If lijst.Count = 0 Then
			Return New Dictionary(Of Integer, String)
		End If

		Using conn = Await _db.OpenAsync

			Dim sql = "SELECT id, LTRIM(RTRIM(ISNULL(call_id, N''))) + N'  ' + ISNULL(descr_l1, N'') " &
							"FROM TALTENIX.[group] " &
							"WHERE id IN @lijst"
			' Dapper expands @lijst into one parameter per id.
			Dim lijnen = Await conn.QueryAsync(Of (Integer, String))(sql, New With {.lijst = lijst})

			' Only the first row per id is kept, and Trim removes the padding left by an empty
			' description, so "A1" + "  " + "" becomes "A1".
			Return lijnen.GroupBy(Function(r) r.Item1).ToDictionary(Function(g) g.Key, Function(g) g.First.Item2.Trim)

		End Using

	End Function

	''' <summary>
	''' Zoek vervangbare <paramref name="type"/>s in <paramref name="groepId"/> die met 
	''' <paramref name="tekst"/> beginnen
	''' </summary>
	Public Async Function BibliotheekAsync(type As Integer, groepId As Integer, tekst As String, maximum As Integer,
			Optional annuleer As CancellationToken = Nothing) As Task(Of List(Of ElementKandidaat)) Implements IBeheer.BibliotheekAsync

		' Labour price is rate times norm, e.g. 40 × 0.5 = 20. MetCallId2 marks tables that also
		' search call_id2.
		Dim tabelInfo As (Tabel As String, Prijs As String, MetCallId2 As Boolean) =
					If(type = BeheerSoort.Arbeid, ("TALTENIX.labor", "ISNULL(x.labor_c_price, 0) * ISNULL(x.norm, 0)", False),
					If(type = BeheerSoort.Materieel, ("TALTENIX.equipment", "ISNULL(x.costprice, 0)", True),
					If(type = BeheerSoort.Onderaanneming, ("TALTENIX.subcontract", "ISNULL(x.costprice, 0)", False),
					If(type = BeheerSoort.Element, ("TALTENIX.element", "ISNULL(x.costprice, 0)", True),
					(CStr(Nothing), "", False)))))

		' An unrecognised type returns an empty list without querying.
		If tabelInfo.Tabel Is Nothing Then Return New List(Of ElementKandidaat)

		Dim zoekterm = If(tekst, "").Trim
		' Math.Max makes a maximum of zero or less still fetch one row.
		Dim parameters As New DynamicParameters(New With {.max = Math.Max(1, maximum), .groepId = groepId, .begin = Patroon(zoekterm) & "%"})

		Dim voorwaarden As New List(Of String)

		If groepId <> 0 Then voorwaarden.Add("x.group_id = @groepId")
		If zoekterm <> "" Then

			' At most five words are used, and every one of them must occur in the description.
			Dim woorden = zoekterm.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Take(5).ToList

			For i = 0 To woorden.Count - 1
				parameters.Add("w" & i, "%" & Patroon(woorden(i)) & "%")
			Next

			Dim woordenSql = String.Join(" AND ", woorden.Select(Function(woord, i) $"x.descr_l1 LIKE @w{i}"))

			' With "pomp 3", a row matches when its code starts with the whole term or its
			' description contains both "pomp" and "3".
			voorwaarden.Add($"(x.call_id LIKE @begin{If(tabelInfo.MetCallId2, " OR x.call_id2 LIKE @begin", "")} OR ({woordenSql}))")
		End If

		' Only the numeric type and the fixed table and price choices above are interpolated, and
		' the search values go in as parameters.
		Dim sql = $"SELECT TOP (@max) {type} AS Type, x.id AS Id, LTRIM(RTRIM(ISNULL(x.call_id, N''))) AS Code, ISNULL(x.descr_l1, N'') AS Omschrijving,
       ISNULL(CONVERT(nvarchar(10), x.unit), N'') AS Eenheid, {tabelInfo.Prijs} AS Kostprijs
FROM {tabelInfo.Tabel} AS x{If(voorwaarden.Count > 0, " WHERE " & String.Join(" AND ", voorwaarden), "")}
ORDER BY x.call_id"

		Dim conn = Await _db.OpenAsync(annuleer)
		Using conn

			' Buffered loads every row before the connection closes, and the token covers both
			' opening the connection and running the query.
			Dim lijst = (Await conn.QueryAsync(Of ElementKandidaat)(New CommandDefinition(sql, parameters,
					commandTimeout:=60, flags:=CommandFlags.Buffered, cancellationToken:=annuleer))).ToList

			For Each el In lijst
				' TypeNaam is not a query column, so it is set afterwards from each row's Type.
				el.TypeNaam = BeheerDefinities.TypeNaam(el.Type)
			Next

			Return lijst

		End Using

	End Function

End Class

End Namespace
