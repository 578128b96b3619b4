' Brings the stored lines of one purchase order in line with a Bestelbon, inside the caller's
' transaction. Existing rows are read once under update locks and keyed by sequence number. That
' map decides which rows are deleted, updated or refused. Rows with a transfer type, delivered
' quantity or backorder count as processed and are never changed or removed. New lines take VAT
' from the order header and follow-up defaults from their project.
Imports PrivoNix.Aankoop
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Aankoop

    Partial Public Class SqlBestelbonnen
        Implements IBestelbonnen, IPrijsaanvragen, IWeergavebron

        ''' <summary>
        ''' Returns an empty string when every line is saved, otherwise a message. Deletes or writes
        ''' already executed before a message remain pending in tx.
        ''' </summary>
        Private Async Function BewaarLijnenAsync(ByVal conn As Microsoft.Data.SqlClient.SqlConnection, ByVal tx As Microsoft.Data.SqlClient.SqlTransaction, ByVal nummer As String, ByVal b As Bestelbon, ByVal kopProject As String) As Task(Of String)

            ' 1. Verwijder de lijnen die de gebruiker verwijderd heeft (of hernoemd)
            Dim rijnummers = (Await conn.QueryAsync(Of (Integer, Integer, Double, Double, String))(
                "SELECT seq_nr, CAST(ISNULL(transfer_type, 0) AS int), ISNULL(quantity_delivered, 0), ISNULL(backorder, 0), ISNULL(call_id, N'')
                 FROM TALTENIX.order_line WITH (UPDLOCK) WHERE invoice_id = @nummer", New With {.nummer = nummer}, tx)).ToDictionary(Function(x) x.Item1)

            ' Lines with SeqNr 0 are new and can never match a stored row, so only nonzero numbers
            ' mark rows to keep.
            Dim behouden = b.Lijnen.Where(Function(x) x.SeqNr <> 0).Select(Function(x) x.SeqNr).ToHashSet

            For Each r In rijnummers.Values.Where(Function(x) Not behouden.Contains(x.Item1))
                ' A processed row the user dropped aborts the whole save. For example, a row with
                ' quantity_delivered 2 that has no matching line returns here before later rows
                ' are examined.
                If r.Item2 <> 0 OrElse r.Item3 <> 0 OrElse r.Item4 <> 0 Then
                    Return $"lijn {r.Item1} ({r.Item5}) is al (deels) ontvangen en kan niet weg"
                End If

                Await conn.ExecuteAsync("DELETE FROM TALTENIX.order_line WHERE invoice_id = @nummer AND seq_nr = @SeqNr",
                                        New With {.nummer = nummer, .SeqNr = r.Item1}, tx)
            Next

            ' QueryFirstAsync throws when no order row has this id, so the header must exist
            ' before its lines are saved.
            Dim btw = Await conn.QueryFirstAsync(Of (Integer, Integer))("SELECT ISNULL(vat_code, 0), ISNULL(vat_type, 0) FROM TALTENIX.[order] WHERE id = @nummer", New With {.nummer = nummer}, tx)
            ' Caches follow-up defaults per project, ignoring case, so each project is queried at
            ' most once per call. A Nothing result is cached as well.
            Dim standaardwaarden As New Dictionary(Of String, StandaardRij)(StringComparer.OrdinalIgnoreCase)

            ' 2. Vervang of voeg de lijnen in die de gebruiker heeft behouden of aangepast
            For Each r In b.Lijnen

                ' Doel 3 forces no project. Otherwise a non-blank trimmed line project wins over
                ' the header project. For example, Doel 1, ProjectId " " and kopProject "P7" gives
                ' "P7".
                Dim lijnProject As String =
                    If(r.Doel = 3, "",
                    If(If(r.ProjectId, "").Trim <> "", r.ProjectId.Trim, kopProject))

                ' The stored target is derived from the project rather than copied from r.Doel.
                ' Any line left without a project becomes target 3.
                Dim lijnDoel As Integer =
                    If(lijnProject <> "", 1, 3)

                ' Falls back to the order's delivery date and drops the time part. It stays
                ' Nothing when neither date is set.
                Dim lijnLeverdatum? As Date = If(r.Leverdatum, b.Leverdatum)?.Date

                ' Texts are cut to 50, 255, 10 and 20 characters. artType is 0 without an article
                ' and 1 when the article carries no type. Location and position survive only for
                ' target 3.
                Dim parameters As New DynamicParameters(New With {.nummer = nummer,
                                                 .SeqNr = r.SeqNr,
                                                 .ArtId = r.ArtId,
                                                 .artType = If(r.ArtId <> 0, If(r.ArtType <> 0, r.ArtType, 1), 0),
                                                 .code = RelatieHulp.Kort(r.Code, 50),
                                                 .descr = RelatieHulp.Kort(r.Omschrijving, 255),
                                                 .aantal = r.Besteld,
                                                 .eenheid = RelatieHulp.Kort(r.Eenheid, 10),
                                                 .catalogus = r.Catalogusprijs,
                                                 .korting = r.Korting,
                                                 .kost = r.Aankoopprijs,
                                                 .opmerking = RelatieHulp.Kort(r.Opmerking, 255),
                                                 .leverdatum = lijnLeverdatum,
                                                 .refLev = RelatieHulp.Kort(r.RefLeverancier, 50),
                                                 .project = lijnProject,
                                                 .doel = lijnDoel,
                                                 .wie = Login,
                                                 .locatie = If(lijnDoel = 3, r.Locatie, 0),
                                                 .positie = If(lijnDoel <> 3, "", RelatieHulp.Kort(If(r.Positie, ""), 20))
                                                })

                If r.SeqNr <> 0 Then

                    Dim rij As (Integer, Integer, Double, Double, String) = Nothing
                    ' The row vanished from this order after the form was loaded, so saving stops
                    ' instead of recreating it.
                    If Not rijnummers.TryGetValue(r.SeqNr, rij) Then
                        Return $"lijn {r.SeqNr} ({r.Code}) bestaat niet meer; open de bestelbon opnieuw"
                    End If

                    ' Overgeslagen voor verwerkte lijnen: niet overschrijven
                    If rij.Item2 <> 0 OrElse rij.Item3 <> 0 OrElse rij.Item4 <> 0 Then Continue For

                    ' The transfer_type condition repeats the processed check in SQL. art_id and
                    ' art_type are not updated, so an existing line keeps its article.
                    Await conn.ExecuteAsync("
UPDATE TALTENIX.order_line SET call_id = @code, descr = @descr, quantity = @aantal, unit = @eenheid, catalog_price = @catalogus, discount = @korting,
       costprice = @kost, comment = @opmerking, delivery_date = @leverdatum, ref_supplier = @refLev, project_id = @project, target = @doel, location_id = @locatie, position = @positie,
       ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @nummer AND seq_nr = @SeqNr AND ISNULL(transfer_type, 0) = 0", parameters, tx)
                    Continue For
                Else

                    Dim standaardwaarde As StandaardRij = Nothing
                    If lijnProject <> "" AndAlso Not standaardwaarden.TryGetValue(lijnProject, standaardwaarde) Then
                        standaardwaarde = Await conn.QueryFirstOrDefaultAsync(Of StandaardRij)("
SELECT ISNULL(validationtype, 3) AS Validatie, CAST(ISNULL(invoice_materials, 1) AS bit) AS Materialen, CAST(ISNULL(invoice_hours, 1) AS bit) AS Uren,
       ISNULL(project_stage, 0) AS Fase, ISNULL(NULLIF(pricetype, 0), 1) AS Prijstype
FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @project", New With {.project = lijnProject}, tx)
                        standaardwaarden(lijnProject) = standaardwaarde
                    End If
                    ' Covers lines without a project and projects without a defaults row, whose
                    ' cached Nothing lands here on every lookup.
                    If standaardwaarde Is Nothing Then standaardwaarde = New StandaardRij

                    ' Header VAT and project defaults are needed only for inserts, so they are
                    ' added to the shared parameters here.
                    parameters.AddDynamicParams(New With {
                        .btwCode = btw.Item1, .btwType = btw.Item2,
                        .validatie = standaardwaarde.Validatie,
                        .materialen = standaardwaarde.Materialen, .uren = standaardwaarde.Uren,
                        .fase = standaardwaarde.Fase, .prijstype = standaardwaarde.Prijstype
                    })

                    ' seq_nr is MAX+1 computed within this statement, so an order without lines
                    ' gets 1 because MAX is NULL. The material join applies only to artType 1, so
                    ' other lines get 0 or empty price, account, levy and weight values. A nonzero
                    ' material project stage overrides the default phase.
                    Await conn.ExecuteAsync("
INSERT INTO TALTENIX.order_line (
    invoice_id, seq_nr, art_id, art_type, call_id, descr, quantity, quantity_surplus, unit, measuring_type, vat_code, vat_type,
    catalog_price, discount, discount2, unit_price, costprice, st_sales_price, backorder, quantity_delivered, quantity_current_delivery, quantity_last_delivery,
    comment, delivery_date, ref_supplier, ref_supplier_id, account, estimate_id, estimate_seq_nr, recupel, recupel_excl, auvibel, bebat,
    project_id, customer_id, target, location_id, position, workdoc_id, ref, weight, project_stage, validation_type, price_type, reduction_group, reduction,
    invoice_materials, invoice_hours, transfer_type, transfer_id, ts_crea, user_crea, ts_modif, user_modif)
SELECT @nummer, ISNULL(n.seq_nr, 0) + 1, @ArtId, @artType, @code, @descr, @aantal, 0, @eenheid, 0, @btwCode, @btwType,
    @catalogus, @korting, 0, ISNULL(m.catalog_price, 0), @kost, ISNULL(m.catalog_price, 0), 0, 0, 0, 0,
    @opmerking, @leverdatum, @refLev, 0, ISNULL(m.account_purchase, N''), N'', 0, ISNULL(m.recupel, N''), ISNULL(m.recupel_excl, 0), ISNULL(m.auvibel, 0), ISNULL(m.bebat, 0),
    @project, 0, @doel, @locatie, @positie, N'', N'', ISNULL(m.weight, 0), CASE WHEN ISNULL(m.project_stage, 0) <> 0 THEN m.project_stage ELSE @fase END, @validatie, @prijstype, 0, 0,
    @materialen, @uren, 0, N'', GETDATE(), @wie, GETDATE(), @wie
FROM (SELECT MAX(seq_nr) AS seq_nr FROM TALTENIX.order_line WHERE invoice_id = @nummer) AS n
LEFT JOIN TALTENIX.material AS m ON m.id = @ArtId AND @artType = 1", parameters, tx)
                    Continue For
                End If

            Next

            ' Reached only when every line was deleted, skipped, updated or inserted without a
            ' message.
            Return ""
        End Function

    End Class

End Namespace
