' Reserves warehouse stock automatically for a work order's material lines, and lists reserved
' lines that still need picking. AutomatischReserverenAsync runs in one transaction. It locks the
' work order, skips lines that are already handled, and then either reserves each remaining line
' through ReserveerLijnAsync or flags it for ordering. ReserveerLijnAsync reuses the caller's
' connection and transaction, so its writes commit or roll back with the whole batch.
' PicklijstAsync reads without a transaction and only sees reservations that have been committed.
Imports PrivoNix.Documenten
Imports System.Collections.Generic
Imports System.Linq
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlVoorraad
    Implements IVoorraad

    ''' <summary>
    ''' Returns (lines reserved, lines flagged to order). Sequence numbers in bekend are skipped,
    ''' and a Nothing value is treated as an empty set.
    ''' </summary>
    Public Async Function AutomatischReserverenAsync(werkbon As String, bekend As IEnumerable(Of Integer)) As Task(Of (Integer, Integer)) Implements IVoorraad.AutomatischReserverenAsync
        Dim bekendZet As New HashSet(Of Integer)(If(bekend, Enumerable.Empty(Of Integer)()))

        Using conn = Await _db.OpenAsync(), tx = conn.BeginTransaction()
            ' UPDLOCK holds the work order row until commit, so concurrent runs for the same work
            ' order queue instead of reserving the same lines twice. A missing row gives Nothing,
            ' while a NULL relation becomes 0.
            Dim relatieId = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT ISNULL(relation_id, 0) FROM TALTENIX.workdoc WITH (UPDLOCK) WHERE id = @werkbon",
                                                                       New With {.werkbon = werkbon}, tx)
            ' Leaving the Using without a commit disposes the transaction, which rolls it back, so
            ' nothing has been written at this point.
            If Not relatieId.HasValue Then Return (0, 0)

            ' Lines already flagged to order, already reserved, or with an order quantity are
            ' skipped, which makes repeated runs only pick up new lines.
            Dim bereikt = (Await conn.QueryAsync(Of Integer)("SELECT seq_nr FROM TALTENIX.workdoc_material WHERE workdoc_id = @werkbon AND (ISNULL([order], 0) <> 0 OR ISNULL(fl_reserved, 0) <> 0 OR ISNULL(quantity_to_order, 0) <> 0)",
                                                             New With {.werkbon = werkbon}, tx)).ToHashSet

            Dim lijnen = (Await conn.QueryAsync(Of VoorraadLijn)(VoorstelSql(VoorraadDocument.Werkbon, True, False),
                                                                 New With {.nummer = werkbon}, tx)).
                Where(Function(l) Not bereikt.Contains(l.Volgnr) AndAlso Not bekendZet.Contains(l.Volgnr)).
                ToList

            Dim gereserveerd = 0
            Dim moetBestellen = 0
            For Each l In lijnen
                ' Free stock must strictly exceed the quantity. For example, available 10 and
                ' reserved 4 leaves 6 free: a quantity of 5 is reserved, while 6 goes to ordering.
                ' Lines without a location always go to ordering.
                If l.LocatieId <> 0 AndAlso l.Beschikbaar - l.Gereserveerd > l.Aantal Then
                    Await ReserveerLijnAsync(conn, tx, werkbon, relatieId.Value, l)
                    gereserveerd += 1
                Else
                    ' The line's own quantity column is copied into quantity_to_order, not the
                    ' proposal's Aantal.
                    Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc_material SET [order] = 1, quantity_to_order = quantity, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE workdoc_id = @werkbon AND seq_nr = @Volgnr",
                                            New With {.werkbon = werkbon, .Volgnr = l.Volgnr, .gebruiker = _db.Gebruiker}, tx)
                    moetBestellen += 1
                End If
            Next

            ' A single commit covers every line, so a failure partway through leaves no partial
            ' reservations.
            tx.Commit()

            Return (gereserveerd, moetBestellen)
        End Using
    End Function

    Private Async Function ReserveerLijnAsync(conn As SqlConnection, tx As SqlTransaction, werkbon As String, relatieId As Integer, l As VoorraadLijn) As Task
        Dim artId = Await conn.ExecuteScalarAsync(Of Integer)("SELECT art_id FROM TALTENIX.workdoc_material WHERE workdoc_id = @werkbon AND seq_nr = @Volgnr",
                                                               New With {.werkbon = werkbon, .Volgnr = l.Volgnr}, tx)

        Dim param = New With {.art = artId, .werkbon = werkbon, .doc = DocWerkbon, .LocatieId = l.LocatieId, .positie = Left(l.Positie, 20),
                          .relatie = relatieId, .Aantal = l.Aantal, .tot = Date.Today.AddDays(ReservatieDagen), .gebruiker = _db.Gebruiker}

        ' Update-then-insert upsert: an existing reservation with the same article, document,
        ' location, position, empty project and relation has the quantity added to it and its end
        ' date moved to today plus ReservatieDagen. A new row is created only when no row matched.
        If Await conn.ExecuteAsync("
UPDATE TALTENIX.stock_reservation SET qty_reserved = ISNULL(qty_reserved, 0) + @Aantal, date_to = @tot, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE art_id = @art AND art_type = 1 AND doc_id = @werkbon AND doc_type = @doc AND location_id = @LocatieId AND ISNULL(position, N'') = @positie
  AND ISNULL(projectnr, N'') = N'' AND relation_id = @relatie",
                                   param, tx) = 0 Then
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.stock_reservation (art_id, art_type, date_from, date_to, doc_id, doc_type, location_id, position, projectnr, qty_reserved, relation_id,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (@art, 1, CAST(GETDATE() AS date), @tot, @werkbon, @doc, @LocatieId, @positie, N'', @Aantal, @relatie, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                                    param, tx)
        End If

        ' Marks the material line as reserved, sets quantity_to_reserve and resets quantity_picked
        ' to 0, so the pick list shows the full reserved quantity as open.
        Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc_material SET stock = 1, fl_reserved = 1, quantity_to_reserve = @Aantal, quantity_picked = 0,
    location_id = @LocatieId, position = @positie, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE workdoc_id = @werkbon AND seq_nr = @Volgnr",
                                New With {.Aantal = l.Aantal, .LocatieId = l.LocatieId, .positie = Left(l.Positie, 20), .werkbon = werkbon, .Volgnr = l.Volgnr,
                                          .gebruiker = _db.Gebruiker}, tx)
    End Function

    Public Async Function PicklijstAsync() As Task(Of List(Of PickLijn)) Implements IVoorraad.PicklijstAsync
        Using conn = Await _db.OpenAsync()
            ' Lines with an open quantity above 0.0001 are returned, which ignores rounding
            ' leftovers. They are sorted by location and position to give a walking order. The
            ' article code falls back from call_id to ref to empty.
            Dim lijnen = Await conn.QueryAsync(Of PickLijn)("
SELECT m.workdoc_id AS Werkbon, CAST(w.[date] AS date) AS Datum, ISNULL(w.name, N'') AS Klant, m.seq_nr AS Volgnr,
       COALESCE(NULLIF(m.call_id, N''), NULLIF(m.ref, N''), N'') AS Artikelcode, LEFT(ISNULL(CAST(m.descr AS nvarchar(max)), N''), 200) AS Omschrijving,
       ISNULL(m.unit, N'') AS Eenheid, ISNULL(l.location, N'') AS Locatie, ISNULL(m.position, N'') AS Positie,
       ISNULL(m.quantity_to_reserve, 0) AS Gereserveerd, ISNULL(m.quantity_picked, 0) AS Gepickt
FROM TALTENIX.workdoc_material AS m
INNER JOIN TALTENIX.workdoc AS w ON w.id = m.workdoc_id
LEFT JOIN TALTENIX.location AS l ON l.id = m.location_id
WHERE ISNULL(m.fl_reserved, 0) <> 0 AND ISNULL(m.quantity_to_reserve, 0) - ISNULL(m.quantity_picked, 0) > 0.0001 AND ISNULL(w.fl_canceled, 0) = 0
ORDER BY ISNULL(l.location, N''), ISNULL(m.position, N''), Artikelcode, w.[date], m.workdoc_id")

            Return lijnen.ToList
        End Using
    End Function

End Class
End Namespace
