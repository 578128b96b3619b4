' Receives marked quantities of a purchase order's lines, either into warehouse stock or as
' project costs, inside one SQL transaction. OntvangAsync takes (SeqNr, Aantal) pairs and drops
' zero amounts. It locks the order header and its lines, then works out each marked line's new
' backorder and booked quantity. Each booked line goes to SqlVoorraad.BoekAsync, to a
' followup_cost row, or to both, and then its order_line is updated. Last, it flags the order as
' transferred when no line is left open. The result is the number of booked lines plus an error
' message, which is empty on success.
Imports PrivoNix.Aankoop
Imports PrivoNix.Bibliotheek
Imports PrivoNix.Bibliotheek.ActieMedewerker
Imports PrivoNix.Bibliotheek.Activiteiten
Imports PrivoNix.Bibliotheek.Afdrukken
Imports PrivoNix.Voorraad
Imports PrivoNix.Contract
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Documenten
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Aankoop
Partial Public Class SqlBestelbonnen
    Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

    ''' <summary>
    ''' Neem lijnen in uit <paramref name="lijnen"/> in voorraad en/of jobkosten
    ''' </summary>
    ''' <remarks>Aangeduid in <paramref name="lijnen"/> is een <see cref="Ontvangst"/> (lijnnr, aantal)</remarks>
    Public Async Function OntvangAsync(nummer As String, lijnen As IEnumerable(Of Ontvangst), naar As OntvangstNaar) As Task(Of (Integer, String)) Implements IBestelbonnen.OntvangAsync

        ' Init
        Dim aantallen = (From x In lijnen Where x.Aantal <> 0).ToDictionary(Function(x) x.SeqNr, Function(x) x.Aantal)
        ' Zero amounts were filtered out above, and ToDictionary throws if one SeqNr appears twice
        ' with a nonzero amount. With nothing marked, the call returns before a connection is
        ' opened.
        If aantallen.Count = 0 Then Return (0, "niets aangeduid om te ontvangen")

        Using db As SqlConnection = Await _db.OpenAsync(Nothing)
            ' Every read and write below runs in this one transaction. Each early Return leaves it
            ' uncommitted, and disposing an uncommitted SqlTransaction rolls it back. So a
            ' validation error on a later line also undoes bookings already made for earlier
            ' lines.
            Using trn = db.BeginTransaction
                ' UPDLOCK on the header and line queries holds those rows until commit or
                ' rollback.
                Try
                    ' kopgegevens ophalen en kijken als bestelbon niet meer bestaat
                    Dim bestelbon = Await db.QueryFirstOrDefaultAsync(Of (String, Integer, Integer, Date?, Double, Boolean))("SELECT ISNULL(project_id, N''), ISNULL(relation_id, 0), ISNULL(customer_id, 0), [date], ISNULL(customer_discount, 0), CAST(ISNULL(surplus_to_stock, 0) AS bit)
                             FROM TALTENIX.[order] WITH (UPDLOCK) WHERE id = @nummer", New With {nummer}, trn)
                    ' When no header row exists, QueryFirstOrDefaultAsync yields the default
                    ' tuple, in which both the string and the nullable date are Nothing.
                    If bestelbon.Item4 Is Nothing AndAlso bestelbon.Item1 Is Nothing Then Return (0, "de bestelbon bestaat niet meer")

                    ' lijnen ophalen
                    Dim lijnenIn = (Await db.QueryAsync(Of LijnRij)("
SELECT seq_nr AS SeqNr, ISNULL(art_type, 0) AS ArtType, ISNULL(art_id, 0) AS ArtId, ISNULL(call_id, N'') AS Code, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(unit, N'') AS Eenheid, ISNULL(quantity, 0) AS Besteld, ISNULL(quantity_delivered, 0) AS Geleverd, ISNULL(backorder, 0) AS Backorder,
       ISNULL(costprice, 0) AS Kostprijs, ISNULL(unit_price, 0) AS Verkoopprijs, ISNULL(price_type, 0) AS Prijstype, ISNULL(project_id, N'') AS ProjectId,
       ISNULL(project_stage, 0) AS Fase, CAST(ISNULL(invoice_materials, 0) AS bit) AS Doorrekenen, ISNULL(vat_code, 0) AS Btw, ISNULL(vat_type, 0) AS BtwType,
       ISNULL(validation_type, 0) AS Validatie, ISNULL(estimate_id, N'') AS Offerte, ISNULL(estimate_seq_nr, 0) AS OfferteLijn,
       ISNULL(recupel, N'') AS Recupel, ISNULL(recupel_excl, 0) AS RecupelExcl, ISNULL(auvibel, 0) AS Auvibel, ISNULL(bebat, 0) AS Bebat,
       ISNULL(quantity_surplus, 0) AS Overschot, ISNULL(location_id, 0) AS Locatie, ISNULL(position, N'') AS Positie,
       CAST(ISNULL(transfer_type, 0) AS int) AS Doorgeboekt
FROM TALTENIX.order_line WITH (UPDLOCK) WHERE invoice_id = @nummer ORDER BY seq_nr",
                    New With {nummer}, trn)).ToList()
                    ' Counts the lines that actually booked a non-zero quantity. This count is
                    ' returned to the caller.
                    Dim aantalGeboekt As Integer = 0

                    ' artikelen in voorraad nemen
                    Dim vandaag = Date.Now.Date
                    Dim lijn As LijnRij
                    ' Marked SeqNr values that don't match any line of this order are ignored.
                    For Each lijn In lijnenIn.Where(Function(x) aantallen.ContainsKey(x.SeqNr))
                        Dim aangeduid = aantallen(lijn.SeqNr)
                        ' The quantity still open on the line. Example: Besteld 10 and Geleverd 4
                        ' give 6.
                        Dim teOntvangen = lijn.Besteld - lijn.Geleverd
                        ' The range check is skipped for lines with a negative ordered quantity.
                        ' The small tolerance absorbs floating-point noise.
                        If lijn.Besteld >= 0 AndAlso (aangeduid < 0 OrElse aangeduid > teOntvangen + 0.000001) Then Return (0, $"lijn {lijn.SeqNr} ({lijn.Code}): je kan hoogstens {teOntvangen:0.###} ontvangen")
                        ' The part not received now stays on backorder. Example: 6 open and 5
                        ' marked give a backorder of 1, while 6 marked give 0.
                        lijn.Backorder = Math.Max(0, teOntvangen - aangeduid)

                        ' This equals the marked amount whenever it doesn't exceed the open
                        ' quantity. Example: 10 - 4 - 1 = 5.
                        Dim teBoeken = lijn.Besteld - lijn.Geleverd - lijn.Backorder
                        ' Nothing is booked, the order_line row is left untouched and the line
                        ' isn't counted.
                        If Math.Abs(teBoeken) < 0.000001 Then Continue For

                        ' The naar parameter picks one path for all lines: warehouse stock here,
                        ' project costs in the Else branch.
                        If naar = OntvangstNaar.Magazijn Then
                            ' Naar magazijn
                            If lijn.ArtType <> 1 AndAlso lijn.ArtType <> 3 Then Return (0, $"lijn {lijn.SeqNr} ({lijn.Code}): enkel materiaal en materieel kunnen in voorraad")
                            ' Te nemen magazijn en positie op lijn, standaard locatie voor product of default locatie
                            Dim voorraadPlek = Await db.QueryFirstOrDefaultAsync(Of (Integer, String))("
SELECT TOP (1) x.l, x.p FROM (
    SELECT 1 AS o, @Locatie AS l, @Positie AS p WHERE @Locatie <> 0
    UNION ALL SELECT 2, s.location_id, ISNULL(s.position, N'') FROM TALTENIX.stock_location AS s WHERE s.art_id = @ArtId AND s.art_type = @ArtType AND ISNULL(s.fl_default, 0) <> 0
    UNION ALL SELECT 3, id, N'' FROM TALTENIX.location WHERE ISNULL(fl_default, 0) <> 0) AS x ORDER BY x.o",
                new With {lijn.Locatie, lijn.Positie, lijn.ArtId, lijn.ArtType}, trn)
                            ' The query above tries three sources in order: the line's own
                            ' location and position (if nonzero), then the article's default stock
                            ' location, then the default warehouse. An Item1 of 0 means the
                            ' default tuple came back because none was found.
                            If voorraadPlek.Item1 = 0 Then Return (0, "er is in TALTENIX geen standaardlocatie voor de voorraad")
                            ' Books teBoeken at the line's cost price and passes the supplier from
                            ' the header. The flag tells whether the line is now fully received
                            ' (Backorder = 0). The update below then sets quantity_delivered to
                            ' quantity minus backorder and marks transfer_type 6.
                            Await SqlVoorraad.BoekAsync(db, trn, lijn.ArtId, lijn.ArtType, voorraadPlek.Item1, voorraadPlek.Item2, 2, nummer, 0S, lijn.Kostprijs, teBoeken, Login, bestelbon.Item2, lijn.Backorder = 0, Nothing, Nothing, "", "")

                            ' document bijwerken
                            Await db.ExecuteAsync("
UPDATE TALTENIX.order_line SET backorder = @Backorder, quantity_last_delivery = @aantal, quantity_delivered = ISNULL(quantity, 0) - @Backorder,
       quantity_current_delivery = 0, transfer_type = 6, transfer_id = N'0', ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @SeqNr",
                                    New With {.Backorder = lijn.Backorder, .aantal = teBoeken, nummer, lijn.SeqNr, .wie = Login}, trn)
                        Else
                            ' Naar project

                            ' Project op de lijn (feitelijk is deze al jobproject), zoniet heading-project
                            Dim project = If(lijn.ProjectId <> "", lijn.ProjectId, bestelbon.Item1)
                            ' The line's own project wins over the header project.
                            If project = "" Then Return (0, $"lijn {lijn.SeqNr} ({lijn.Code}): geen project op de lijn of op de bestelbon")

                            ' hoeveel naar voorraad opnemen vermits project-based stock en het totaal niet overschreden wordt
                            Dim naarProjectNetto = teBoeken, naarVoorraadNetto As Double = 0

                            ' als het totaal van de bestellingen strikt kleiner is dan het besteld aantal, dan mag op projectvoorraad
                            If lijn.Overschot > 0 AndAlso bestelbon.Item6 Then
                                ' Overschot is the ordered surplus meant for stock. Example:
                                ' Besteld 10 with Overschot 3 allows at most 7 to go to the
                                ' project.
                                Dim maxNaarProject = lijn.Besteld - lijn.Overschot     ' maximum dat op project mag boeken
                                ' This split only happens when the line has a surplus and the
                                ' header's surplus_to_stock flag is set. Otherwise everything goes
                                ' to the project.
                                If lijn.Geleverd >= maxNaarProject Then
                                    ' er werd reeds het max aantal naar project genomen, nu alles op voorraad nemen
                                    naarProjectNetto = 0
                                    ' Example: max 7, already delivered 7, receiving 2, so all 2
                                    ' go to stock.
                                    naarVoorraadNetto = teBoeken
                                ElseIf lijn.Geleverd + teBoeken <= maxNaarProject Then
                                    ' geleverde + hetgeen we willen leveren geeft niet te veel aan project: naar project
                                Else
                                    ' er is voorraad dus het aangeduide aantal boeken op project is niet langer nodig, minder nemen
                                    naarProjectNetto = maxNaarProject - lijn.Geleverd
                                    ' Example: max 7, delivered 5, receiving 4, so 2 go to the
                                    ' project and 2 to stock.
                                    naarVoorraadNetto = teBoeken - naarProjectNetto
                                End If

                                ' Only article types 1 and 3 are put in stock. The location lookup
                                ' skips the line's own location and uses only the article default
                                ' and the warehouse default.
                                If naarVoorraadNetto > 0 AndAlso (lijn.ArtType = 1 OrElse lijn.ArtType = 3) Then
                                    ' Artikelen in voorraad opnemen. 
                                    ' Te nemen magazijn en positie op lijn, standaard locatie voor product of default locatie
                                    Dim voorraadPlek = Await db.QueryFirstOrDefaultAsync(Of (Integer, String))("
SELECT TOP (1) x.l, x.p FROM (
    SELECT 2 AS o, s.location_id AS l, ISNULL(s.position, N'') AS p FROM TALTENIX.stock_location AS s WHERE s.art_id = @ArtId AND s.art_type = @ArtType AND ISNULL(s.fl_default, 0) <> 0
    UNION ALL SELECT 3, id, N'' FROM TALTENIX.location WHERE ISNULL(fl_default, 0) <> 0) AS x ORDER BY x.o",
                    New With {lijn.ArtId, lijn.ArtType}, trn)
                                    ' When neither query finds a location, no stock booking is
                                    ' made and processing goes on with the project part.
                                    If voorraadPlek.Item1 <> 0 Then _
                                    Await SqlVoorraad.BoekAsync(db, trn, lijn.ArtId, lijn.ArtType, voorraadPlek.Item1, voorraadPlek.Item2, 2, nummer, bestelbon.Item3, lijn.Kostprijs, naarVoorraadNetto, Login, bestelbon.Item2, lijn.Backorder = 0, Nothing, Nothing, "", "")
                                End If
                            End If

                            ' Kosten in jobkosten nemen
                            ' artikeltype:
                            Dim artType As Integer = lijn.ArtType
                            ' A line without an article type takes the highest type found in the
                            ' project's standard cost values, or 0 when there are none.
                            If artType = 0 Then _
                                artType = Await db.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(MAX(art_type), 0) FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @project", New With {.project = project}, trn)

                            ' Applies the header's customer discount percentage. Example: a cost
                            ' price of 100 with a discount of 10 gives 90.
                            Dim kostNaarProject = lijn.Kostprijs * (1 - bestelbon.Item5 / 100)
                            ' allen op stock of volledig op project
                            If lijn.Besteld - lijn.Overschot <> 0 OrElse lijn.Overschot = 0 Then
                                ' The enclosing condition leaves out the cost row only when the
                                ' whole ordered quantity is surplus (Overschot equals Besteld and
                                ' is nonzero). In every other case a row is written, even when
                                ' naarProjectNetto is 0. The id comes from the followup_cost
                                ' counter inside the same transaction.
                                Dim id = Await Nummering.VolgendeTellerAsync(db, trn, "followup_cost", Login)
                                ' Totals are computed in SQL as unit price times quantity.
                                ' document_date takes the order's date, and the estimate reference
                                ' is stored only for validation types 1 and 2.
                                Await db.ExecuteAsync("
INSERT INTO TALTENIX.followup_cost (id, project_id, art_id, art_type, call_id, descr, quantity, costprice, total_costprice, salesprice, price_type, total_salesprice,
    unit, vat_code, vat_type, [date], document_date, document_id, document_seq_nr, invoice, project_date, project_stage, source, supplier_id,
    recupel, recupel_excl, auvibel, bebat, validation_type, estimate_id, estimate_seq_nr, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @project, @ArtId, @artType, @Code, @Omschrijving, @naarProject, @kost, @kost * @naarProject, @Verkoopprijs, @Prijstype, @Verkoopprijs * @naarProject,
    @Eenheid, @Btw, @BtwType, GETDATE(), @datum, @nummer, @SeqNr, @Doorrekenen, CAST(GETDATE() AS date), @Fase, 2, @leverancier,
    @Recupel, @RecupelExcl, @Auvibel, @Bebat, @Validatie, CASE WHEN @Validatie IN (1, 2) THEN @Offerte END, CASE WHEN @Validatie IN (1, 2) THEN @OfferteLijn END,
    GETDATE(), @wie, GETDATE(), @wie)",
                                New With {
                    id,
                    project,
                    lijn.ArtId,
                    artType,
                    lijn.Code,
                    lijn.Omschrijving,
                    .naarProject = naarProjectNetto,
                    .kost = kostNaarProject,
                    lijn.Verkoopprijs,
                    lijn.Prijstype,
                    lijn.Eenheid,
                    lijn.Btw,
                    lijn.BtwType,
                    .datum = bestelbon.Item4,
                    .nummer = nummer,
                    lijn.SeqNr,
                    lijn.Doorrekenen,
                    lijn.Fase,
                    .leverancier = bestelbon.Item2,
                    lijn.Recupel, lijn.RecupelExcl,
                    lijn.Auvibel,
                    lijn.Bebat,
                    lijn.Validatie,
                    lijn.Offerte, lijn.OfferteLijn,
                    .wie = Login},
                                    trn)
                            End If

                            ' document bijwerken
                            Await db.ExecuteAsync("
UPDATE TALTENIX.order_line SET backorder = @Backorder, quantity_last_delivery = @naarProject, quantity_delivered = ISNULL(quantity, 0) - @Backorder,
       quantity_current_delivery = 0, transfer_type = 5, transfer_id = @project, ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @SeqNr",
                                New With {.Backorder = lijn.Backorder, .naarProject = naarProjectNetto, project, nummer, lijn.SeqNr, .wie = Login}, trn)
                        End If
                        ' In both branches the order_line has already been updated:
                        ' quantity_delivered is set to quantity minus the new backorder, and
                        ' transfer_type is 6 for stock or 5 for project.
                        aantalGeboekt += 1
                    Next

                    ' Verwerking eenmaal geboekt of al verwerkt, overdrachtsstatus bijwerken
                    Dim openstaand = Await db.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.order_line WHERE invoice_id = @nummer AND ((ISNULL(transfer_type, 0) = 0 AND ISNULL(quantity, 0) <> 0) OR ISNULL(backorder, 0) <> 0)", New With {nummer}, trn)
                    ' A line is still open when it has a nonzero quantity that was never
                    ' transferred, or when it has a backorder.
                    Dim licentieKlant = Await db.ExecuteScalarAsync(Of String)($"SELECT TOP (1) ISNULL(license_name, N'') FROM {_db.Sys}[system]", Nothing, trn)
                    ' The header flag is set only when no line is open and the system's license
                    ' name differs from the one compared here, ignoring case.
                    If openstaand = 0 AndAlso Not String.Equals(licentieKlant, "VELRORO_TECHNICS", StringComparison.OrdinalIgnoreCase) Then _
                    Await db.ExecuteAsync("UPDATE TALTENIX.[order] SET fl_transfered = 1, ts_modif = GETDATE(), user_modif = @wie WHERE id = @nummer", New With {nummer, .wie = Login}, trn)

                    ' commit transactie
                    trn.Commit()
                    ' The commit above makes all stock, cost and order updates visible together.
                    Return (aantalGeboekt, "")

                Catch ex As SqlException
                    ' Only SqlException is caught here. Other exceptions propagate, and disposing
                    ' the transaction rolls back their work.
                    trn.Rollback()
                    ' On a database error the count is 0 and the message is passed back to the
                    ' caller as the error text.
                    Return (0, ex.Message)
                End Try
            End Using
        End Using
    End Function


End Class
End Namespace
