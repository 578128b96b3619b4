' Applies a supplier's order confirmation to an order in TALTENIX within one SQL transaction. The
' order header is row-locked and checked first. Each accepted confirmation row then updates its
' order line, after which the header's delivery date, total price and status are recomputed from
' the lines. Finally a record of the confirmation, with its summary and optionally the file, is
' inserted and the summary text is returned.
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
Partial Public Class SqlOrderkoppeling
	Implements PrivoNix.Aankoop.IOrderkoppeling

	''' <summary>
	''' Past de regels aan in TALTENIX.order_line, berekent de totaalprijs
	''' van het order, en legt een kopie van de bevestiging vast in
	''' erp_bestel_bevestiging. Alles in één transactie.
	''' </summary>
	Public Async Function VerwerkAsync(nummer As String, b As PrivoNix.Aankoop.Leveranciersbevestiging, rijen As IEnumerable(Of PrivoNix.Aankoop.BevestigingRij), inhoud As Byte()) As Task(Of String) Implements PrivoNix.Aankoop.IOrderkoppeling.VerwerkAsync
		' Materialised once because the rows are walked by the loop, by Samenvat and by the
		' delivery-date query.
		Dim alleRijen = rijen.ToList
		' These count rows affected per kind of change, not confirmation rows; they feed the
		' summary and the header update.
		Dim datums = 0
		Dim aantallen = 0
		Dim prijzen = 0

		Using conn As SqlConnection = Await _db.OpenAsync()
			' Runs before the transaction begins, so this statement is not undone by a later
			' rollback.
			Await conn.ExecuteAsync(MaakTabellen)
			Using tx As SqlTransaction = conn.BeginTransaction()
				' UPDLOCK keeps the header locked until commit, so two confirmations for one order
				' are processed one after another. With no row, the default tuple (0, False) comes
				' back.
				Dim kop = Await conn.QueryFirstOrDefaultAsync(Of (Leverancier As Integer, Blokkade As Boolean))("SELECT ISNULL(relation_id, 0), CAST(ISNULL(fl_locked, 0) AS bit) FROM TALTENIX.[order] WITH (UPDLOCK) WHERE id = @nummer", New With {.nummer = nummer}, tx)
				' A zero supplier id is either a missing order or one whose relation_id is NULL;
				' only the former aborts.
				If kop.Leverancier = 0 Then
					Dim bestaat = Await conn.ExecuteScalarAsync(Of Boolean)("SELECT CAST(COUNT(*) AS bit) FROM TALTENIX.[order] WHERE id = @nummer", New With {.nummer = nummer}, tx)
					If Not bestaat Then Throw New InvalidOperationException($"Bestelbon {nummer} bestaat niet meer.")
				End If
				If kop.Blokkade Then Throw New InvalidOperationException("Deze bestelbon is in TALTENIX geblokkeerd.")

				For Each r In alleRijen
					If r.NeemDatum AndAlso r.NieuweLeverdatum IsNot Nothing Then
						datums += Await conn.ExecuteAsync("UPDATE TALTENIX.order_line SET delivery_date = @d, ts_modif = GETDATE(), user_modif = @wie WHERE invoice_id = @nummer AND seq_nr = @seq", New With {.d = r.NieuweLeverdatum.Value, .wie = Wie, .nummer = nummer, .seq = r.SeqNr}, tx)
					End If

					' Quantity and price are only overwritten on lines that are untouched: nothing
					' delivered, no backorder, no transfer. For example, a line with
					' quantity_delivered 5 matches no row and adds 0. Dates ignore this filter.
					Dim opvraagFilter = " AND ISNULL(quantity_delivered, 0) = 0 AND ISNULL(backorder, 0) = 0 AND ISNULL(transfer_id, N'') = N'' AND ISNULL(transfer_type, 0) = 0"
					If r.NeemAantal AndAlso r.Bevestigd IsNot Nothing Then
						aantallen += Await conn.ExecuteAsync("UPDATE TALTENIX.order_line SET quantity = @a, ts_modif = GETDATE(), user_modif = @wie WHERE invoice_id = @nummer AND seq_nr = @seq" & opvraagFilter, New With {.a = r.Bevestigd.Value, .wie = Wie, .nummer = nummer, .seq = r.SeqNr}, tx)
					End If

					If r.NeemPrijs AndAlso r.BevestigdePrijs IsNot Nothing Then
						prijzen += Await conn.ExecuteAsync("UPDATE TALTENIX.order_line SET costprice = @p, ts_modif = GETDATE(), user_modif = @wie WHERE invoice_id = @nummer AND seq_nr = @seq" & opvraagFilter, New With {.p = r.BevestigdePrijs.Value, .wie = Wie, .nummer = nummer, .seq = r.SeqNr}, tx)
					End If
				Next

				' Nothing when the supplier has no row here or the column is NULL; the header
				' update then keeps the old status.
				Dim antwoord = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT status_na_bevestiging FROM TALTENIX.erp_leverancier_koppeling WHERE leverancier_id = @id", New With {.id = kop.Leverancier}, tx)

				' The header delivery date becomes the latest line date after 1900 only when some
				' line date changed. The total is always recomputed, with NULLs counted as 0.
				' Status changes only for a configured value above 0 and an answer code other than
				' 3.
				Await conn.ExecuteAsync("
UPDATE o SET
    delivery_date = CASE WHEN @datums > 0 THEN ISNULL((SELECT MAX(l.delivery_date) FROM TALTENIX.order_line AS l WHERE l.invoice_id = o.id AND l.delivery_date > '19000101'), o.delivery_date) ELSE o.delivery_date END,
    total_price = ISNULL((SELECT SUM(ISNULL(l.quantity, 0) * ISNULL(l.costprice, 0)) FROM TALTENIX.order_line AS l WHERE l.invoice_id = o.id), 0),
    status = CASE WHEN ISNULL(@status, 0) > 0 AND @antwoord <> 3 THEN @status ELSE o.status END,
    ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.[order] AS o WHERE o.id = @nummer", New With {.datums = datums, .status = antwoord, .antwoord = CInt(b.Antwoord), .wie = Wie, .nummer = nummer}, tx)

				Dim samenvatting = Samenvat(b, alleRijen, datums, aantallen, prijzen)

				' Max over nullable dates skips Nothing and yields Nothing when no row supplied a
				' date, hence the fallback below.
				Dim leverdatum = alleRijen.Where(
					Function(r) r.NeemDatum AndAlso r.NieuweLeverdatum IsNot Nothing
				).Select(
					Function(r) r.NieuweLeverdatum
				).Max
				If leverdatum Is Nothing Then leverdatum = b.Leverdatum

				' Left cuts text to the column sizes. A file larger than 20971520 bytes (20 MiB)
				' is stored as NULL.
				Await conn.ExecuteAsync("
INSERT INTO TALTENIX.erp_bestel_bevestiging (order_id, leverancier_id, ontvangen, soort, bestandsnaam, nummer_leverancier, antwoord, leverdatum, samenvatting, bestand, user_crea)
VALUES (@nummer, @lev, GETDATE(), @soort, @naam, @nr, @antwoord, @leverdatum, @samenvatting, @bestand, @wie)", New With {
					.nummer = nummer,
					.lev = kop.Leverancier,
					.soort = Left(b.Soort, 10),
					.naam = Left(b.Bestandsnaam, 260),
					.nr = Left(b.NummerLeverancier, 100),
					.antwoord = CInt(b.Antwoord),
					.leverdatum = leverdatum,
					.samenvatting = Left(samenvatting, 2000),
					.bestand = If(inhoud IsNot Nothing AndAlso inhoud.Length <= 20971520, inhoud, Nothing),
					.wie = Wie
				}, tx)

				' Any exception before this point disposes the uncommitted transaction, which
				' rolls back all updates above.
				tx.Commit()
				Return samenvatting
			End Using
		End Using
	End Function

	''' <summary>
	''' True when a user table with this name exists, using OBJECT_ID with type U.
	''' </summary>
	Private Shared Async Function BestaatAsync(conn As SqlConnection) As Task(Of Boolean)
		Return 1 = Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_leverancier_koppeling', N'U') IS NULL THEN 0 ELSE 1 END")
	End Function
End Class
End Namespace
