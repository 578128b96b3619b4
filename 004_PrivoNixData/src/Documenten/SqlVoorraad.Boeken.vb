' Posts stock movements for document lines and articles inside a caller-supplied connection and
' transaction. TerugInVoorraadAsync reads one document line and its header and passes the article,
' location, cost price and signed quantity to BoekAsync. BoekAsync first calls
' NieuwInVoorraadAsync so a stock row exists, then writes a stock_history entry and adjusts the
' stock_location quantity. The locking hints hold the rows they read until the transaction ends,
' so callers must commit or roll back the same transaction.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix

Namespace Documenten

    Partial Public Class SqlVoorraad
        Implements Global.PrivoNix.Documenten.IVoorraad

        ''' <summary>
        ''' Only the "delivery" header table supplies a return flag; for any other header the last
        ''' column is 0, so the line quantity is booked as stored.
        ''' </summary>
        Friend Shared Async Function TerugInVoorraadAsync(conn As SqlConnection, tx As SqlTransaction, lijnTabel As String, sleutel As String, kopTabel As String, nummer As String, volgnr As Integer, bron As Integer, gebruiker As String) As Task
            Dim row = Await Dapper.SqlMapper.QuerySingleOrDefaultAsync(Of (Integer, Integer, Double, Integer, String, Double, Integer, retour As Integer))(conn, $"
SELECT ISNULL(l.art_id, 0), ISNULL(l.art_type, 0), ISNULL(l.quantity, 0), ISNULL(l.location_id, 0), ISNULL(l.position, N''), ISNULL(l.costprice, 0), ISNULL(k.relation_id, 0), {If(kopTabel = "delivery", "CAST(ISNULL(k.fl_returnmentdoc, 0) AS int)", "0")}
FROM TALTENIX.{lijnTabel} AS l INNER JOIN TALTENIX.{kopTabel} AS k ON k.id = l.{sleutel}
WHERE l.{sleutel} = @nummer AND l.seq_nr = @volgnr", New With {.nummer = nummer, .Volgnr = volgnr}, tx)
            ' Lines with no article or no location are skipped silently; this includes the case
            ' where no line matches, because the tuple is then all zeros.
            If row.Item1 = 0 OrElse row.Item4 = 0 Then Return
            ' For a return delivery the line quantity is negated, so a line of 4 books -4 instead
            ' of 4.
            Await SqlVoorraad.BoekAsync(conn, tx, row.Item1, row.Item2, row.Item4, row.Item5,
                bron, nummer, row.Item7, row.Item6, If(row.retour = 1, -row.Item3, row.Item3), gebruiker)
        End Function

        Friend Shared Async Function BoekAsync(conn As SqlConnection, tx As SqlTransaction, artId As Integer, artType As Integer, locatie As Integer, positie As String, bron As Integer, document As String, relatie As Integer, kostprijs As Double, aantal As Double, gebruiker As String, Optional leverancier As Integer = 0, Optional besteldAf As Boolean = False, Optional datum As Date? = Nothing, Optional documentDatum As Date? = Nothing, Optional projectVan As String = "", Optional projectNaar As String = "") As Task
            ' A zero quantity or a missing article exits before any stock row, history entry or
            ' lock is created.
            If artId = 0 OrElse artType = 0 OrElse aantal = 0 Then Exit Function
            ' A Nothing position becomes an empty string, and any text longer than 20 characters
            ' is cut to 20.
            positie = Left(If(positie, ""), 20)
            ' The result is True only when this call created the stock row, and it decides the
            ' default flags and the final call further down.
            Dim eerste = Await NieuwInVoorraadAsync(conn, tx, artId, artType, leverancier, gebruiker)
            ' An empty position sums every position of the location, while a non-empty one sums
            ' only that position; UPDLOCK holds these rows until the transaction ends.
            Dim totaal = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Double)(conn, "
SELECT ISNULL(SUM(ISNULL(qty_on_stock, 0)), 0) FROM TALTENIX.stock_location WITH (UPDLOCK)
WHERE art_id = @artId AND art_type = @artType AND location_id = @locatie AND (@positie = N'' OR ISNULL(position, N'') = @positie)", New With {artId, artType, locatie, positie}, tx)
            ' The balance after the movement is stored as current_quantity, for example 5 on hand
            ' plus -2 gives 3.
            Dim na = totaal + aantal
            ' The next history id is the highest id plus 1, or 1 on an empty table; HOLDLOCK
            ' blocks other transactions from taking the same number until commit.
            Dim id = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(conn, "SELECT ISNULL(MAX(id), 0) + 1 FROM TALTENIX.stock_history WITH (UPDLOCK, HOLDLOCK)", Nothing, tx)
            ' The parameter counter is only raised to id + 1 when it is not already higher, so it
            ' never moves backwards. Missing dates default to the server time.
            Await Dapper.SqlMapper.ExecuteAsync(conn, "
INSERT INTO TALTENIX.stock_history (id, art_id, art_type, costprice, current_quantity, [date], document_date, document_id, location_id, position,
    project_id_source, project_id_target, quantity, relation_id, source, supplier_id, [user], ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @artId, @artType, @kostprijs, @na, ISNULL(@datum, GETDATE()), ISNULL(@documentDatum, GETDATE()), @document, @locatie, @positie,
    @projectVan, @projectNaar, @aantal, @relatie, @bron, @leverancier, @gebruiker, GETDATE(), @gebruiker, GETDATE(), @gebruiker);
UPDATE TALTENIX.parameter SET value_lng = @id + 1 WHERE [key] = N'stock_history' AND ISNULL(value_lng, 0) <= @id;",
                New With {id, artId, artType, kostprijs, na, document, locatie, positie, aantal, relatie, bron, gebruiker, leverancier,
                    datum, documentDatum, .projectVan = If(projectVan, ""), .projectNaar = If(projectNaar, "")}, tx)
            ' The ordered mark is cleared only on an existing stock row, because a row created
            ' just now already starts with ordered = 0.
            If besteldAf AndAlso Not eerste Then
                Await Dapper.SqlMapper.ExecuteAsync(conn, "UPDATE TALTENIX.stock SET ordered = 0, ordered_doc = N'' WHERE art_id = @artId AND art_type = @artType",
                    New With {artId, artType}, tx)
            End If

            ' When no stock_location row has exactly this position (with NULL read as empty), zero
            ' rows are updated and a new row is inserted.
            If Await Dapper.SqlMapper.ExecuteAsync(conn, "
UPDATE TALTENIX.stock_location SET qty_on_stock = ISNULL(qty_on_stock, 0) + @aantal, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE art_id = @artId AND art_type = @artType AND location_id = @locatie AND ISNULL(position, N'') = @positie",
                New With {aantal, gebruiker, artId, artType, locatie, positie}, tx) = 0 Then
                ' A location row for a brand-new stock article is marked both default and
                ' preferred; otherwise both flags are 0.
                Await Dapper.SqlMapper.ExecuteAsync(conn, "
INSERT INTO TALTENIX.stock_location (art_id, art_type, location_id, position, qty_on_stock, qty_on_reservation, fl_default, fl_prefered, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@artId, @artType, @locatie, @positie, @aantal, 0, @eerste, @eerste, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                    New With {artId, artType, locatie, positie, aantal, eerste, gebruiker}, tx)
            End If
            If eerste Then Await SqlVoorraad.ZorgStockLocAsync(conn, tx, artId, artType, locatie)
        End Function

        Friend Shared Async Function NieuwInVoorraadAsync(conn As SqlConnection, tx As SqlTransaction, artId As Integer, artType As Integer, leverancier As Integer, gebruiker As String) As Task(Of Boolean)
            ' The count takes an update lock that is held until commit, so two transactions cannot
            ' both find the row missing and insert it twice.
            If Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(conn,
                "SELECT COUNT(*) FROM TALTENIX.stock WITH (UPDLOCK, HOLDLOCK) WHERE art_id = @artId AND art_type = @artType",
                New With {artId, artType}, tx) > 0 Then
                Return False
            End If
            Dim result = 0
            Select Case artType
                ' Material rows always store art_type 1, and the material itself is flagged as
                ' stocked in the same batch.
                Case ArtikelSoort.iMat
                    result = Await Dapper.SqlMapper.ExecuteAsync(conn, "
INSERT INTO TALTENIX.stock (art_id, art_type, material_id, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ref, group_id, costprice, unit,
    minimum, maximum, reorder_qty, ordered, supplier_id, supp_ref, catalog_id, catalog_price, discount, vendor_id, fl_active, ts_crea, user_crea, ts_modif, user_modif)
SELECT m.id, 1, m.id, m.call_id, m.descr_l1, m.descr_l2, m.descr_l3, m.descr_l4, m.ref, m.group_id, m.costprice, m.unit,
    0, 0, ISNULL(m.unitpack, 0), 0, m.supplier_id,
    (SELECT TOP (1) ms.supp_ref FROM TALTENIX.mat_supplier AS ms WHERE ms.mat_id = m.id AND ms.supplier_id = m.supplier_id),
    m.catalog_id, m.catalog_price, m.discount, m.vendor_id, 1, GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM TALTENIX.material AS m WHERE m.id = @artId;
UPDATE TALTENIX.material SET fl_stock = 1 WHERE id = @artId;",
                        New With {artId, gebruiker}, tx)
                Case ArtikelSoort.iEqmt, ArtikelSoort.iSubc, ArtikelSoort.iElmt
                    ' Equipment, subcontract and element share one insert that differs only in the
                    ' source table. Their supplier comes from the caller, not from the library
                    ' row.
                    Dim tabel = If(artType = ArtikelSoort.iEqmt, "equipment", If(artType = ArtikelSoort.iSubc, "subcontract", "element"))
                    result = Await Dapper.SqlMapper.ExecuteAsync(conn, $"
INSERT INTO TALTENIX.stock (art_id, art_type, call_id, descr_l1, descr_l2, descr_l3, descr_l4, ref, group_id, costprice, unit,
    minimum, maximum, reorder_qty, ordered, supplier_id, fl_active, ts_crea, user_crea, ts_modif, user_modif)
SELECT a.id, @artType, a.call_id, CAST(a.descr_l1 AS nvarchar(255)), CAST(a.descr_l2 AS nvarchar(255)), CAST(a.descr_l3 AS nvarchar(255)),
    CAST(a.descr_l4 AS nvarchar(255)), a.ref, a.group_id, a.costprice, CAST(a.unit AS nvarchar(20)),
    0, 0, 0, 0, @leverancier, 1, GETDATE(), @gebruiker, GETDATE(), @gebruiker
FROM TALTENIX.{tabel} AS a WHERE a.id = @artId;",
                        New With {artId, artType, leverancier, gebruiker}, tx)
            End Select
            ' Zero affected rows means the source row was not found, or the article type matched
            ' no case, so nothing was created and the transaction should not continue.
            If result = 0 Then
                Throw New InvalidOperationException($"Artikel {artId} (soort {artType}) bestaat niet (meer) in de bibliotheek: niets geboekt.")
            End If
            Return True
        End Function

    End Class

End Namespace
