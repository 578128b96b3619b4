' Reads stock data over a SQL connection with Dapper. It lists cost-price differences between
' stock rows and each library's master table, counts stock articles of types 1, 3 and 5, and lists
' a location's positions with how often each is used. Each public method opens its own connection
' through _db. A private helper runs a delegate inside one transaction and commits only when the
' delegate returns an empty message.
Imports System.Threading
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Voorraad

Namespace Voorraad
	Partial Public Class SqlVoorraadbeheer
		Implements IVoorraadbeheer
		Implements IBibliotheekMatch
		Implements IVoorraadActies
		Implements IBeginvoorraad

		Public Async Function PrijswijzigingenAsync(artikels As IEnumerable(Of (Integer, Integer))) As Task(Of List(Of Prijswijziging)) Implements IBibliotheekMatch.PrijswijzigingenAsync
			Dim lijst = If(artikels Is Nothing, Nothing, artikels.ToList())
			Dim resultaat As New List(Of Prijswijziging)

			Using conn = Await _db.OpenAsync(CancellationToken.None)
				For Each bib In Bibliotheken
					Dim deel = Filter(lijst, bib.Item1)
					' If the filtered list is empty, that library is skipped; if it is Nothing,
					' the library is queried once with no article filter.
					If deel IsNot Nothing AndAlso deel.Count = 0 Then Continue For

					' The single Nothing element gives one query without the IN clause, which
					' covers every article of that type.
					For Each stuk In If(deel, New List(Of List(Of Integer)) From {Nothing})
						Dim filterTekst = $"s.art_type = {bib.Item1}" &
							If(stuk Is Nothing, "", " AND s.art_id IN @deel")
						' Dapper expands @deel into one parameter per id. Rows with a blocked cost
						' price, or with a difference of at most 0.00001, are left out. The
						' command timeout is 300 seconds.
						Dim rijen = Await conn.QueryAsync(Of Prijswijziging)(
$"
SELECT s.art_id AS ArtId, s.art_type AS ArtType, COALESCE(NULLIF(m.call_id, N''), NULLIF(s.call_id, N''), N'') AS Code,
       ISNULL(COALESCE(NULLIF(m.descr_l1, N''), s.descr_l1), N'') AS Omschrijving,
       ISNULL(s.costprice, 0) AS Oud, ISNULL(m.costprice, 0) AS Nieuw,
       ISNULL((SELECT SUM(qty_on_stock) FROM TALTENIX.stock_location AS sl WHERE sl.art_id = s.art_id AND sl.art_type = s.art_type), 0) AS InVoorraad
FROM TALTENIX.stock AS s JOIN TALTENIX.{bib.Item2} AS m ON m.id = s.art_id
WHERE {filterTekst} AND ISNULL(s.fl_costprice_blocked, 0) = 0 AND ABS(ISNULL(s.costprice, 0) - ISNULL(m.costprice, 0)) > 0.00001", New With {.deel = stuk}, Nothing, 300)
						resultaat.AddRange(rijen)
					Next
				Next
			End Using

			' Largest absolute value difference comes first, whatever its sign.
			Return resultaat.OrderByDescending(Function(p) Math.Abs(p.WaardeVerschil)).ToList()
		End Function

		Public Async Function AantalVoorraadartikelsAsync() As Task(Of Integer) Implements IBibliotheekMatch.AantalVoorraadartikelsAsync
			Using conn = Await _db.OpenAsync(CancellationToken.None)
				Return Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.stock WHERE art_type IN (1, 3, 5)")
			End Using
		End Function

		Public Async Function PlaatsenBeheerAsync(locatieId As Integer) As Task(Of List(Of Plaats)) Implements IVoorraadbeheer.PlaatsenBeheerAsync
			Using conn = Await _db.OpenAsync(CancellationToken.None)
				' InGebruik counts the stock_location rows whose position text equals this
				' position's descr in the same location.
				Dim posities = Await conn.QueryAsync(Of Plaats)(
							"
SELECT p.id AS Id, p.location_id AS LocatieId, LTRIM(RTRIM(ISNULL(p.descr, N''))) AS Naam, CAST(ISNULL(p.fl_exclude_minimum_stock, 0) AS bit) AS ZonderMinimum,
       (SELECT COUNT(*) FROM TALTENIX.stock_location AS sl WHERE sl.location_id = p.location_id AND sl.[position] = p.descr) AS InGebruik
FROM TALTENIX.location_position AS p WHERE p.location_id = @locatieId ORDER BY p.descr", New With {.locatieId = locatieId})
				Return posities.ToList()
			End Using
		End Function

		Private Async Function MetIdAsync(werk As Func(Of SqlConnection, SqlTransaction, Task(Of (Integer, String))) _
				) As Task(Of (Integer, String))
			Using conn = Await _db.OpenAsync(CancellationToken.None)
				Using tx = conn.BeginTransaction()
					Try
						Dim uitkomst = Await werk(conn, tx)

						' An empty message means success. Any other message rolls the transaction
						' back, but the id is still returned.
						If uitkomst.Item2 = "" Then
							tx.Commit()
						Else
							tx.Rollback()
						End If

						Return (uitkomst.Item1, uitkomst.Item2)
					Catch ex As SqlException
						tx.Rollback()

						Return (0, ex.Message)
					End Try
				End Using
			End Using
		End Function

	End Class
End Namespace
