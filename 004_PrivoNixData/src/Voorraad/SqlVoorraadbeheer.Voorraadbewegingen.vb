' Moves, adds and tidies an article's stock rows in TALTENIX.stock_location. Each public method
' builds a lambda that _db.TransactieAsync runs with one connection and transaction. Quantity
' changes go through Documenten.SqlVoorraad.BoekAsync, priced with KostprijsAsync, so a move is
' booked as a negative movement at the source and an equal positive one at the target at the same
' price. The methods return a Dutch message when they refuse and an empty string when the work is
' done, and they treat quantities within 0.0000001 of zero as zero.
Imports PrivoNix.Contract
Imports PrivoNix.Dto
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Voorraad
    Partial Public Class SqlVoorraadbeheer
        Implements IVoorraadbeheer,
               IBeginvoorraad,
               IVoorraadActies,
               IBibliotheekMatch

        ''' <summary>
        ''' Moves the whole row of an article from position van to position naar within one
        ''' location. When stock is present it books the quantity across; when it is not, it renames
        ''' or merges the row. Reservations on the source block the move.
        ''' </summary>
        Public Function PositieVerplaats(locatieId As Integer, artType As Integer, artId As Integer,
                                         van As String, naar As String) As Task(Of String)
            Dim werk = Async Function(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)

                              ' One anonymous object serves as Dapper parameters for several
                              ' queries, so its property names must match @artId, @artType,
                              ' @locatieId, @van and @naar.
                              Dim key = New With {artId, artType, locatieId, van, naar}

                              ' UPDLOCK keeps the source row locked until the transaction ends, so
                              ' a concurrent move of the same row waits here. The nullable tuple
                              ' yields Nothing when no row matches, and a NULL position is
                              ' compared as an empty text.
                              Dim stock = Await conn.QuerySingleOrDefaultAsync(Of (qty As Double, reserved As Double, isDefault As Boolean, isPreferred As Boolean)?)(
                                  "
SELECT ISNULL(qty_on_stock, 0), ISNULL(qty_on_reservation, 0), CAST(ISNULL(fl_default, 0) AS bit), CAST(ISNULL(fl_prefered, 0) AS bit)
FROM TALTENIX.stock_location WITH (UPDLOCK) WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @van",
                                  key, tx)
                              If Not stock.HasValue Then Return "Dit artikel ligt niet (meer) op deze plaats."

                              Dim reservaties = Await conn.ExecuteScalarAsync(Of Integer)(
                                  "
SELECT COUNT(*) FROM TALTENIX.stock_reservation WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @van",
                                  key, tx)
                              ' Refuses when either a stock_reservation row exists or
                              ' qty_on_reservation is above the tolerance, so a leftover reserved
                              ' quantity without reservation rows still blocks the move.
                              If reservaties > 0 OrElse stock.Value.reserved > 0.0000001 Then
                                  Return "Er is iets gereserveerd op deze plaats. Geef de reservatie eerst vrij, of verplaats een deel met Verplaatsen…"
                              End If

                              ' Positions that differ only in letter case are the same place, so
                              ' the text is rewritten in place without any booking.
                              If String.Equals(van, naar, StringComparison.OrdinalIgnoreCase) Then
                                  Await conn.ExecuteAsync(
                                      "UPDATE TALTENIX.stock_location SET [position] = @naar, ts_modif = GETDATE(), user_modif = @wie
WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @van",
                                      New With {artId, artType, locatieId, van, naar, .wie = Left(If(_db.Gebruiker, ""), 15)}, tx)
                                  Return ""
                              End If

                              ' Math.Abs makes negative stock move too. For example, qty -3 books
                              ' +3 at van and -3 at naar.
                              If Math.Abs(stock.Value.qty) > 0.0000001 Then

                                  Dim prijs = Await KostprijsAsync(conn, tx, artId, artType)
                                  Await Documenten.SqlVoorraad.BoekAsync(conn, tx, artId, artType, locatieId, van, 1, "", 0, prijs, -stock.Value.qty, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
                                  Await Documenten.SqlVoorraad.BoekAsync(conn, tx, artId, artType, locatieId, naar, 1, "", 0, prijs, stock.Value.qty, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")

                              Else
                                  ' With no quantity to book, the source row is simply renamed
                                  ' when naar has no row yet. Otherwise control falls through to
                                  ' the merge below.
                                  Dim exists = Await conn.ExecuteScalarAsync(Of Integer)(
                                      "SELECT COUNT(*) FROM TALTENIX.stock_location WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @naar",
                                      key, tx)
                                  If exists = 0 Then
                                      Await conn.ExecuteAsync(
                                          "UPDATE TALTENIX.stock_location SET [position] = @naar, ts_modif = GETDATE(), user_modif = @wie
WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @van",
                                          New With {artId, artType, locatieId, van, naar, .wie = Left(If(_db.Gebruiker, ""), 15)}, tx)
                                      Return ""
                                  End If

                              End If

                              ' Merges into the target row: it inherits the default and preferred
                              ' flags when the source had them, but existing flags are never
                              ' cleared. The source row is then deleted.
                              Await conn.ExecuteAsync(
                                  "
UPDATE TALTENIX.stock_location SET fl_default = CASE WHEN @Standaard = 1 THEN 1 ELSE fl_default END, fl_prefered = CASE WHEN @Voorkeur = 1 THEN 1 ELSE fl_prefered END
WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @naar;
DELETE FROM TALTENIX.stock_location WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @van;",
                                  New With {.Standaard = stock.Value.isDefault, .Voorkeur = stock.Value.isPreferred, artId, artType, locatieId, van, naar}, tx)

                              Return ""

                          End Function

            Return _db.TransactieAsync(werk)

        End Function

        Public Function VoorraadStort(mutatie As VoorraadMutatie) As Task(Of String)

            Dim werk = Async Function(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)

                            ' VB's If operator evaluates its second operand only when Kostprijs is
                            ' Nothing, so the cost-price lookup runs only without a supplied
                            ' price.
                            Dim prijs = If(mutatie.Kostprijs, Await KostprijsAsync(conn, tx, mutatie.ArtId, mutatie.ArtType))
                            ' Books one movement of mutatie.Aantal; the argument after Plaats
                            ' carries mutatie.Bron, where the move methods pass 1.
                            Await Documenten.SqlVoorraad.BoekAsync(conn, tx, mutatie.ArtId, mutatie.ArtType, mutatie.LocatieId, mutatie.Plaats, mutatie.Bron, If(mutatie.Document, ""), 0, prijs, mutatie.Aantal, _db.Gebruiker, mutatie.LeverancierId, False, Nothing, mutatie.DocumentDatum, "", "")

                            Return ""

                        End Function

            Return _db.TransactieAsync(werk)

        End Function

        Public Function VoorraadVerplaats(locatieId As Integer, artType As Integer, artId As Integer, aantal As Double, van As String, naarLocatieId As Integer, naar As String, document As String) As Task(Of String)

            ' Negative amounts are rejected, and amounts below the tolerance succeed at once
            ' without opening a transaction.
            If aantal < 0 Then Return Task.FromResult("Positieve waarde verwacht.")
            If aantal < 0.0000001 Then Return Task.FromResult("")

            Dim werk = Async Function(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)

                            ' One price for both bookings keeps the outgoing and incoming value
                            ' equal. Source and target may lie in different locations, and unlike
                            ' PositieVerplaats no reservation check is made.
                            Dim prijs = Await KostprijsAsync(conn, tx, artId, artType)
                            Await Documenten.SqlVoorraad.BoekAsync(conn, tx, artId, artType, locatieId, van, 1, If(document, ""), 0, prijs, -aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
                            Await Documenten.SqlVoorraad.BoekAsync(conn, tx, artId, artType, naarLocatieId, naar, 1, If(document, ""), 0, prijs, aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")

                            Return ""

                        End Function

            Return _db.TransactieAsync(werk)

        End Function

        Public Function VoorraadTellingBewaar(telling As List(Of VoorraadTelling)) As Task(Of String)

            Dim werk = Async Function(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)

                            ' Only ArtId and ArtType of each counted entry are read by the
                            ' statements below. An empty list runs nothing and still returns an
                            ' empty string.
                            For Each x In telling
                                ' Clears pending supply across every location of the article where
                                ' it does not exceed the stock. For example, pending 5 with stock
                                ' 8 becomes 0, while pending 5 with stock 3 stays.
                                Await conn.ExecuteAsync("update taltenix.stock_location set qty_supply_pending = 0 where coalesce(qty_supply_pending, 0) > 0.0000001 and qty_supply_pending <= qty_on_stock and art_id = @artId and art_type = @artType", x, tx)
                                ' Runs after the clearing so rows whose pending supply was just
                                ' zeroed can qualify. A row is removed only when stock, pending
                                ' supply and reservation are all zero.
                                Await conn.ExecuteAsync("delete from taltenix.stock_location where abs(coalesce(qty_on_stock, 0)) < 0.0000001 and coalesce(qty_supply_pending, 0) = 0 and coalesce(qty_on_reservation, 0) = 0 and art_id = @artId and art_type = @artType", x, tx)
                            Next

                            Return ""

                        End Function

            Return _db.TransactieAsync(werk)

        End Function
    End Class
End Namespace
