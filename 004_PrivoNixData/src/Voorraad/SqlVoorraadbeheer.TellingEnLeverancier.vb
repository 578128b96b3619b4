' Applies stock counts to per-location stock rows and logs each one in the stock history, inside a
' connection and transaction the caller supplies, and chooses a supplier for order-proposal rows.
' For each count, CountContext first tries to overwrite the quantity of the matching location row,
' inserts that row when none matched, and then appends a history record with the next free id.
' SupplierPicker pairs a proposal row with either its preferred supplier or the row's own
' supplier.
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Voorraad
    Partial Public Class SqlVoorraadbeheer
        Implements IBeginvoorraad, IBibliotheekMatch, IVoorraadActies, IVoorraadbeheer

        Partial Friend NotInheritable Class CountContext

            ''' <summary>
            ''' Must be set before UpdateStocksAsync runs, because the user name written to every
            ''' row comes from its _db.Gebruiker.
            ''' </summary>
            Public Owner As SqlVoorraadbeheer
            Public Tellingen As IEnumerable(Of VoorraadTelling)

            ''' <summary> Verwerkt de tellingen in de voorraad per locatie en journaliseert ze in de historiek. </summary>
            ''' <param name="conn">Open SQL connectie.</param>
            ''' <param name="tx">SQL transactie.</param>
            Friend Async Function UpdateStocksAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
                Dim UserName = Owner._db.Gebruiker

                For Each CurrentItem As VoorraadTelling In Tellingen
                    ' A missing place becomes an empty string and is cut to 20 characters, so it
                    ' matches the ISNULL(position, N'') comparison below; a 25-character place
                    ' keeps only its first 20.
                    Dim Position = Left(If(CurrentItem.Plaats, ""), 20)
                    ' Read before any write for this item, and used as both the default and
                    ' preferred flags when a new location row is inserted.
                    Dim IsNew = Await SqlVoorraad.NieuwInVoorraadAsync(conn, tx, CurrentItem.ArtId, CurrentItem.ArtType, 0, UserName)
                    Dim prijs = Await KostprijsAsync(conn, tx, CurrentItem.ArtId, CurrentItem.ArtType)

                    ' werk de getelde voorraad op de locatie bij
                    Dim UpdatedRows = Await conn.ExecuteAsync("
UPDATE TALTENIX.stock_location SET qty_on_stock = @Geteld, ts_modif = GETDATE(), user_modif = @wie
WHERE art_id = @ArtId AND art_type = @ArtType AND location_id = @LocatieId AND ISNULL(position, N'') = @plaats",
                        New With {CurrentItem.Geteld, .wie = UserName, CurrentItem.ArtId, CurrentItem.ArtType, CurrentItem.LocatieId, .plaats = Position}, tx)

                    ' maak de locatie aan als ze nog niet bestaat
                    If UpdatedRows = 0 Then
                        ' Reached only when no existing row matched; the new location starts with
                        ' zero reserved.
                        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.stock_location (art_id, art_type, location_id, position, qty_on_stock, qty_on_reservation, fl_default, fl_prefered, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@ArtId, @ArtType, @LocatieId, @plaats, @Geteld, 0, @nieuw, @nieuw, GETDATE(), @wie, GETDATE(), @wie)",
                            New With {CurrentItem.ArtId, CurrentItem.ArtType, CurrentItem.LocatieId, .plaats = Position, CurrentItem.Geteld, .nieuw = IsNew, .wie = UserName}, tx)
                        ' Called only after a location row was inserted, not after an update.
                        Await SqlVoorraad.ZorgStockLocAsync(conn, tx, CurrentItem.ArtId, CurrentItem.ArtType, CurrentItem.LocatieId)
                    End If

                    ' journaliseer de telling in de historiek
                    Dim id = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.stock_history WITH (UPDLOCK, HOLDLOCK)", Nothing, tx)
                    ' The id comes from MAX+1 read under UPDLOCK and HOLDLOCK, so concurrent
                    ' counts wait on each other instead of taking the same id. The parameter
                    ' update only ever raises value_lng. A newly created location records the full
                    ' count with source 1, while an existing one records quantity 0 with source
                    ' 11; a count of 7 therefore logs 7/1 or 0/11.
                    Await conn.ExecuteAsync("
INSERT INTO TALTENIX.stock_history (id, art_id, art_type, costprice, current_quantity, [date], document_date, document_id, location_id, position,
    project_id_source, project_id_target, quantity, relation_id, source, supplier_id, [user], ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @ArtId, @ArtType, @prijs, @Geteld, GETDATE(), GETDATE(), N'', @LocatieId, @plaats,
    N'', N'', @aantal, 0, @bron, 0, @wie, GETDATE(), @wie, GETDATE(), @wie);
UPDATE TALTENIX.parameter SET value_lng = @id + 1 WHERE [key] = N'stock_history' AND ISNULL(value_lng, 0) <= @id;",
                        New With {id, CurrentItem.ArtId, CurrentItem.ArtType, prijs, CurrentItem.Geteld, CurrentItem.LocatieId, .plaats = Position,
                                  .aantal = If(UpdatedRows = 0, CurrentItem.Geteld, 0.0), .bron = If(UpdatedRows = 0, 1, 11), .wie = UserName}, tx)
                Next

                ' Every path that completes returns an empty string.
                Return ""
            End Function
        End Class

        Friend NotInheritable Class SupplierPicker
            Public PreferredSupplierId As Integer

            ''' <summary>
            ''' Copying from Nothing leaves PreferredSupplierId at 0, the value that means no
            ''' preference.
            ''' </summary>
            Public Sub New(other As SupplierPicker)
                If other IsNot Nothing Then
                    PreferredSupplierId = other.PreferredSupplierId
                End If
            End Sub

            ''' <summary> Kiest de leverancier voor een bestelvoorstel, de voorkeursleverancier indien opgegeven. </summary>
            Friend Function PickSupplier(r As BestelvoorstelRij) As (BestelvoorstelRij, Integer)
                ' A non-zero preference wins over the row's own supplier: with preference 12 the
                ' result is (r, 12), and with 0 and LeverancierId 5 it is (r, 5). The row is
                ' returned unchanged.
                Return (r, If(PreferredSupplierId <> 0, PreferredSupplierId, r.LeverancierId))
            End Function
        End Class

    End Class
End Namespace
