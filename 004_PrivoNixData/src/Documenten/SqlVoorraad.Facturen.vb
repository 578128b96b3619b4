' Brings a posted invoice's lines into stock and keeps one ledger row per invoice line in
' erp_factuur_voorraad. All of it runs in one transaction. The function reads the invoice, its
' previous bookings and its stock-relevant lines, then decides per article whether the line may be
' booked. Bookings whose line is gone or whose article changed are reversed and deleted. It then
' books only the difference between each line's quantity and what was booked before, through
' BoekAsync. It returns the number of bookings made, or 0 with the error message.
Imports PrivoNix.Documenten
Imports Dapper

Namespace Documenten
Partial Class SqlVoorraad
    Implements IVoorraad

#Region "FACTUREREN"

    '''<summary>Na boeken van een factuur deze verwerken in de voorraad: de voorraadboekingen per factuurlijn worden bijgehouden in erp_factuur_voorraad.
    ''' Geboekte regels waarvan de factuurlijn verdwenen is worden teruggeboekt en verwijderd; gewijzigde lijnen worden (bij)geboekt.</summary>
    ''' <param name="soort">In de regel factuur. Deze kan echter ook 2=retour zijn in welk geval de lijnen met omgekeerd teken worden geboekt</param>
    ''' <param name="nieuweLijnen">Ook lijnen verwerken die nog niet geboekt werden</param>
    Async Function FactuurVoorraadAsync(nummer As String, soort As FactuurSoort, nieuweLijnen As Boolean) As Task(Of (Integer, String)) Implements IVoorraad.FactuurVoorraadAsync
        ' The enum is passed as an integer so it can be compared with the integer type column in
        ' every query.
        Dim soortNr As Integer = soort
        ' A sale removes stock and a return adds it: a sale line of 5 is booked as -5, a return
        ' line of 5 as +5.
        Dim teken As Integer = If(soort = FactuurSoort.retour, 1, -1)   'vermenigvuldiger op basis van soort factuur: retour = +1, anders -1
        Dim geboekt As List(Of Geboekt)

        ' Bookings, deletions and ledger writes share this transaction, so either all of them are
        ' kept or none.
        Using dbc = Await _db.OpenAsync,
              trn = dbc.BeginTransaction
            Try
                Dim lijnen As List(Of FactuurLijn)
                Dim lijnplaats As Dictionary(Of Integer, (loc As Integer, pos As String))

                ' UPDLOCK holds the invoice row until commit, so two runs on the same invoice wait
                ' for each other. A missing relation gives 0, while a missing invoice gives
                ' Nothing.
                Dim relatieId = Await dbc.ExecuteScalarAsync(Of Integer?)("SELECT ISNULL(relation_id, 0) FROM TALTENIX.invoice WITH (UPDLOCK) WHERE id = @nummer AND type = @s", New With {.nummer = nummer, .s = soortNr}, trn)
                If Not relatieId.HasValue Then Return (0, "de factuur bestaat niet")

                ' The ledger table may not exist yet; it is created further down on the first
                ' booking.
                Dim bestaat As Boolean = Await dbc.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_factuur_voorraad') IS NULL THEN 0 ELSE 1 END", , trn) = 1
                If bestaat Then
                    Dim bestaand = Await dbc.QueryAsync(Of Geboekt)("SELECT seq_nr, art_id, location_id, position, quantity FROM TALTENIX.erp_factuur_voorraad WHERE invoice_id = @nummer AND type = @s", New With {.nummer = nummer, .s = soortNr}, trn)
                    geboekt = bestaand.ToList
                Else
                    geboekt = New List(Of Geboekt)
                End If
                ' Without a ledger table nothing was booked before, so there is nothing to adjust
                ' unless new lines must be booked.
                If Not bestaat AndAlso Not nieuweLijnen Then Return (0, "")

                ' Only lines with art_type 1 and a nonzero article are read; a null quantity or
                ' cost price counts as 0.
                lijnen = (Await dbc.QueryAsync(Of FactuurLijn)("SELECT seq_nr, art_id, ISNULL(quantity, 0) AS quantity, ISNULL(costprice, 0) AS costprice FROM TALTENIX.invoice_line
                             WHERE invoice_id = @nummer AND type = @s AND ISNULL(art_type, 0) = 1 AND ISNULL(art_id, 0) <> 0", New With {.nummer = nummer, .s = soortNr}, trn)).ToList
                lijnplaats = New Dictionary(Of Integer, (loc As Integer, pos As String))
                Dim credit As Func(Of Integer, Boolean)
                ' For a return, locations come from ledger rows of type-1 invoices that have lines
                ' with transfer_type 21 pointing at this number. When an article appears more than
                ' once, the last row read wins. Only articles found there can be booked as new.
                If soort = FactuurSoort.retour Then   'credit: plaatsen overnemen van de onderliggende geboekte factuurlijnen
                    Dim tegen As List(Of Geboekt)
                    If bestaat Then
                        Dim onderliggende = Await dbc.QueryAsync(Of Geboekt)("
SELECT v.seq_nr, v.art_id, v.location_id, v.position, v.quantity FROM TALTENIX.erp_factuur_voorraad AS v
WHERE v.type = 1 AND v.invoice_id IN (SELECT invoice_id FROM TALTENIX.invoice_line WHERE type = 1 AND transfer_type = 21 AND transfer_id = @nummer)", New With {.nummer = nummer}, trn)
                        tegen = onderliggende.ToList
                    Else
                        tegen = New List(Of Geboekt)
                    End If

                    For Each ruil In tegen
                        lijnplaats(ruil.art_id) = (ruil.location_id, ruil.position)
                    Next
                    credit = Function(artId) lijnplaats.ContainsKey(artId)
                Else                'artikels die al via levering of werkbon uitgeboekt werden niet opnieuw boeken
                    ' Articles already moved through delivery lines or workdoc material with
                    ' transfer_type 3 pointing at this invoice are not booked again.
                    Dim levertransacties = (Await dbc.QueryAsync(Of Integer)("
SELECT art_id FROM TALTENIX.delivery_line WHERE transfer_type = 3 AND transfer_id = @nummer AND art_id IS NOT NULL
UNION SELECT art_id FROM TALTENIX.workdoc_material WHERE transfer_type = 3 AND transfer_id = @nummer AND art_id IS NOT NULL", New With {.nummer = nummer}, trn)).ToHashSet
                    credit = Function(artId) Not levertransacties.Contains(artId)
                End If

                ' Counts every reversal and every booking, not the number of lines.
                Dim verwerkt As Integer = 0

                'geboekte regels waarvan de factuurlijn niet meer bestaat terugboeken en verwijderen
                For Each v In geboekt.Where(Function(g) Not lijnen.Any(Function(li) li.seq_nr = g.seq_nr)).ToList
                    ' The loop walks a copy of the list, because entries are removed from it
                    ' inside the loop. Negating the original sign undoes the booking: a sale row
                    ' of quantity 5 was booked -5 and is now booked +5.
                    Await BoekAsync(dbc, trn, v.art_id, ArtikelSoort.iMat, v.location_id, v.position, BronFactuur, nummer,
                                    relatieId.Value, 0, -teken * v.quantity, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
                    Await dbc.ExecuteAsync("DELETE FROM TALTENIX.erp_factuur_voorraad WHERE invoice_id = @nummer AND type = @s AND seq_nr = @seq_nr", New With {.nummer = nummer, .s = soortNr, .seq_nr = v.seq_nr}, trn)
                    geboekt.Remove(v)
                    verwerkt += 1
                Next

                For Each lijn In lijnen
                    ' Ledger rows and invoice lines are matched on seq_nr.
                    Dim v = geboekt.FirstOrDefault(Function(g) g.seq_nr = lijn.seq_nr)
                    ' Article changed on a booked line: reverse the old booking and treat the line as new.
                    If v IsNot Nothing AndAlso v.art_id <> lijn.art_id Then
                        Await BoekAsync(dbc, trn, v.art_id, ArtikelSoort.iMat, v.location_id, v.position, BronFactuur, nummer,
                                        relatieId.Value, 0, -teken * v.quantity, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
                        Await dbc.ExecuteAsync("DELETE FROM TALTENIX.erp_factuur_voorraad WHERE invoice_id = @nummer AND type = @s AND seq_nr = @seq_nr", New With {.nummer = nummer, .s = soortNr, .seq_nr = v.seq_nr}, trn)
                        geboekt.Remove(v)
                        v = Nothing
                        verwerkt += 1
                    End If
                    ' A line that already has a booking is always adjusted. A line without one is
                    ' booked only when new lines are asked for and the credit test allows the
                    ' article.
                    If v Is Nothing AndAlso (Not nieuweLijnen OrElse Not credit(lijn.art_id)) Then Continue For
                    Dim aantal As Double = If(v Is Nothing, 0, v.quantity)
                    ' Only the change is booked: if 3 was booked and the line now says 5, the
                    ' delta is 2, which is -2 in stock on a sale.
                    Dim delta As Double = lijn.quantity - aantal

                    ' The tolerance keeps floating-point noise from producing tiny bookings.
                    If Math.Abs(delta) >= 0.000001 Then
                        Dim loc As (loc As Integer, pos As String)

                        ' A booked line keeps its first place, so later corrections land on the
                        ' same location.
                        If v IsNot Nothing Then
                            loc = (v.location_id, v.position)
                        ElseIf Not lijnplaats.TryGetValue(lijn.art_id, loc) Then   'eerste geschikte plaats zoeken
                            loc = Await dbc.QueryFirstOrDefaultAsync(Of (loc As Integer, pos As String))("
SELECT TOP (1) x.l, x.p FROM (
    SELECT 1 AS o, s.location_id AS l, ISNULL(s.position, N'') AS p FROM TALTENIX.stock_location AS s
    WHERE s.art_id = @art_id AND s.art_type = 1 AND (ISNULL(s.fl_default, 0) <> 0 OR ISNULL(s.fl_prefered, 0) <> 0) AND ISNULL(s.qty_on_stock, 0) > 0
    UNION ALL
    SELECT * FROM (SELECT TOP (1) 2 AS o, s.location_id AS l, ISNULL(s.position, N'') AS p FROM TALTENIX.stock_location AS s
                   WHERE s.art_id = @art_id AND s.art_type = 1 AND ISNULL(s.qty_on_stock, 0) > 0 ORDER BY s.qty_on_stock DESC) AS meest
    UNION ALL
    SELECT 3, s.location_id, ISNULL(s.position, N'') FROM TALTENIX.stock_location AS s
    WHERE s.art_id = @art_id AND s.art_type = 1 AND (ISNULL(s.fl_default, 0) <> 0 OR ISNULL(s.fl_prefered, 0) <> 0)
    UNION ALL SELECT 4, id, N'' FROM TALTENIX.location WHERE ISNULL(fl_default, 0) <> 0 AND @credit = 1) AS x ORDER BY x.o", New With {.art_id = lijn.art_id, .credit = If(soort = FactuurSoort.retour, 1, 0)}, trn)
                        End If
                        ' With no place found the line is skipped without a ledger row, so a later
                        ' run tries it again.
                        If loc.loc = 0 Then Continue For

                        'voorraad boeken met kostprijs lijn
                        Await BoekAsync(dbc, trn, lijn.art_id, ArtikelSoort.iMat, loc.loc, loc.pos, BronFactuur, nummer,
                                        relatieId.Value, lijn.costprice, teken * delta, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")

                        If Not bestaat Then
                            Await dbc.ExecuteAsync("
IF OBJECT_ID(N'TALTENIX.erp_factuur_voorraad') IS NULL
CREATE TABLE TALTENIX.erp_factuur_voorraad (
    invoice_id nvarchar(20) NOT NULL, type int NOT NULL, seq_nr int NOT NULL,
    art_id int NOT NULL, location_id int NOT NULL, position nvarchar(20) NOT NULL, quantity float NOT NULL,
    ts_modif datetime NOT NULL, user_modif nvarchar(50) NOT NULL,
    CONSTRAINT PK_erp_factuur_voorraad PRIMARY KEY (invoice_id, type, seq_nr))", , trn)
                            ' Marked as existing so later lines do not check or create the table
                            ' again.
                            bestaat = True
                        End If

                        'voorraad bijwerken lijn
                        Await dbc.ExecuteAsync("
UPDATE TALTENIX.erp_factuur_voorraad SET quantity = @q, ts_modif = GETDATE(), user_modif = @wie WHERE invoice_id = @nummer AND type = @s AND seq_nr = @seq_nr;
IF @@ROWCOUNT = 0
    INSERT INTO TALTENIX.erp_factuur_voorraad (invoice_id, type, seq_nr, art_id, location_id, position, quantity, ts_modif, user_modif)
    VALUES (@nummer, @s, @seq_nr, @art_id, @loc, LEFT(@pos, 20), @q, GETDATE(), @wie);",
                            New With {.nummer = nummer, .s = soortNr, .seq_nr = lijn.seq_nr, .art_id = lijn.art_id, .loc = loc.loc, .pos = loc.pos, .q = lijn.quantity,
                           .wie = Left(_db.Gebruiker, 50)}, trn)
                        ' The upsert above stores the full line quantity, not the delta, so the
                        ' next run measures its difference against it. It keeps the original
                        ' location and article.
                        verwerkt += 1
                    End If
                Next
                ' Commit happens only after every line is processed.
                trn.Commit()
                Return (verwerkt, "")
            Catch ex As Exception
                ' Any failure undoes all bookings and ledger changes, and the caller receives 0
                ' with the error text.
                trn.Rollback()
                Return (0, ex.Message)
            End Try
        End Using
    End Function

#End Region

End Class
End Namespace
