' Saves a maintenance contract to TALTENIX.maintenance inside one SQL transaction. BewaarAsync
' checks the required fields and then calls VulKlantAsync to overwrite the contract's client
' fields with the current relation row. For a new contract it allocates an id under a lock. It
' then saves three linked texts through Teksten.BewaarAsync and inserts or updates the row with
' every field bound as a Dapper parameter. The contract object is changed along the way, and its
' id is returned only after commit.
Imports PrivoNix.Contract
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Onderhoud
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Onderhoud

    Partial Public Class SqlOnderhoud
        Implements Global.PrivoNix.Lijsten.IWeergavebron, IOnderhoud

        ' Vul alle klantgegevens op basis van relationumber.
        Private Shared Async Function VulKlantAsync(conn As SqlConnection, tx As SqlTransaction,
                                                   c As Onderhoudscontract, relatieId As Integer) As Task

            ' The ten columns do not fit in one value tuple, so the last three (language, vat,
            ' vat_type) land in k.Rest. ISNULL makes every column non-null when a row exists. A
            ' language that is 0 or NULL becomes 1.
            Dim k = Await conn.QuerySingleOrDefaultAsync(Of (String, String, String, String, String,
                                                                    Integer, String, Integer, String, Integer))(
                                 "
SELECT ISNULL(ref, N''), ISNULL(name, N''), ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(city, N''), ISNULL(country, 0), ISNULL(tel1, N''),
       ISNULL(NULLIF(language, 0), 1), ISNULL(vat, N''), ISNULL(vat_type, 0)
FROM TALTENIX.relation WHERE id = @relatieId", New With {.relatieId = relatieId}, tx)

            ' When no relation row matches, QuerySingleOrDefaultAsync returns the default tuple,
            ' whose Item2 is Nothing. The contract's client fields are then left as they were.
            ' Because ISNULL turns a NULL name into an empty string, Item2 is never Nothing for a
            ' found row.
            If k.Item2 IsNot Nothing Then

                c.RelatieId = relatieId
                c.Klantnummer = k.Item1
                c.Naam = k.Item2
                c.Straat = k.Item3
                c.Postcode = k.Item4
                c.Gemeente = k.Item5
                c.Land = k.Item6
                c.Telefoon = k.Item7
                ' k.Rest.Item1 is language, Rest.Item2 is vat and Rest.Item3 is vat_type.
                c.Taal = k.Rest.Item1
                c.Btw = k.Rest.Item2

                ' A vat_type of 0 (also what NULL becomes) keeps the BtwType already on the
                ' contract. This is why the check in BewaarAsync can run before this copy.
                If k.Rest.Item3 > 0 Then
                    c.BtwType = k.Rest.Item3
                End If
            End If
        End Function

        Public Async Function BewaarAsync(c As Onderhoudscontract) As Task(Of String) Implements IOnderhoud.BewaarAsync

            ' Both checks throw before any connection is opened, so invalid input never touches
            ' the database.
            If c.RelatieId = 0 Then
                Throw New InvalidOperationException("Kies eerst een klant.")
            End If

            If c.BtwCode = 0 OrElse c.BtwType = 0 Then
                Throw New InvalidOperationException("Btw-tarief en btw-type zijn verplicht.")
            End If

            Using conn = Await _db.OpenAsync()

                Dim tekstProjectId As Integer
                Dim tekstOmschrijvingId As Integer
                Dim tekstProjectAdresId As Integer

                ' Every statement below passes tx. If anything throws before Commit, disposing the
                ' transaction rolls back the id allocation, the texts and the contract row
                ' together.
                Using tx = conn.BeginTransaction
                    ' The client fields are refreshed from the relation table, so values typed on
                    ' the contract for name, address, language and vat are replaced whenever the
                    ' relation row exists.
                    Await VulKlantAsync(conn, tx, c, c.RelatieId)

                    ' The flag is captured before c.Id is assigned, so the insert-or-update choice
                    ' made here is the one used for the text lookup and the final statement.
                    Dim isNew = c.Nieuw

                    If isNew Then

                        ' UPDLOCK with HOLDLOCK keeps a lock on the table's ids until the
                        ' transaction ends. A second concurrent save waits here instead of reading
                        ' the same maximum and producing a duplicate id.
                        Dim laatsteId = Await conn.ExecuteScalarAsync(Of String)(
                                "SELECT MAX(id) FROM TALTENIX.maintenance WITH (UPDLOCK, HOLDLOCK)", Nothing, tx)
                        ' With no existing contracts the id starts the current year's series: in
                        ' 2025 this gives "2025000001". Otherwise the next number is derived from
                        ' the highest id.
                        c.Id = If(Not String.IsNullOrWhiteSpace(laatsteId),
                                  DocumentNummer.Volgende(laatsteId, Date.MinValue),
                                  Date.Today.Year.ToString() & "000001")
                    End If

                    ' A new contract gets the default tuple (0, 0, 0). An existing one gets the
                    ' text ids stored in its row, with NULL read as 0.
                    Dim tekstNrs = If(isNew, Nothing,
                                      Await conn.QuerySingleOrDefaultAsync(Of (Integer, Integer, Integer))(
                                                 "SELECT ISNULL(memo, 0), ISNULL(workdescr, 0), ISNULL(prj_address, 0) FROM TALTENIX.maintenance WHERE id = @Id",
                                                 New With {.id = c.Id}, tx))

                    ' Each text is saved with the id read from the same column its result is
                    ' written back to: Installatie goes to memo, Omschrijving to workdescr, and
                    ' the built address to prj_address.
                    tekstOmschrijvingId = Await Teksten.BewaarAsync(conn, tx, tekstNrs.Item1, c.Installatie, Wie)
                    tekstProjectId = Await Teksten.BewaarAsync(conn, tx, tekstNrs.Item2, c.Omschrijving, Wie)
                    tekstProjectAdresId = Await Teksten.BewaarAsync(conn, tx, tekstNrs.Item3, Await AdresAsync(conn, tx, c), Wie)

                    Dim p As New DynamicParameters
                    ' Dates are stripped of their time part. The amount is rounded to 2 decimals
                    ' with Math.Round's default to-even rule. A missing Opgezegd value is replaced
                    ' by GeenDatum.
                    p.AddDynamicParams(New With {
                        .Id = c.Id,
                        .contract_type = c.Type, .contract_kind = c.Soort, .Status = c.Status,
                        .prj_id = Kort(c.ProjectId, 50), .dossier_id = Kort(c.DossierId, 50),
                        .rel_id = c.RelatieId, .rel_ref = Kort(c.Klantnummer, 15), .rel_name = Kort(c.Naam, 100),
                        .rel_street = Kort(c.Straat, 255), .rel_zipcode = Kort(c.Postcode, 50), .rel_city = Kort(c.Gemeente, 50),
                        .rel_country = c.Land, .rel_tel = Kort(c.Telefoon, 50), .rel_language = c.Taal,
                        .vat = Kort(c.Btw, 20), .vat_code = c.BtwCode, .vat_type = c.BtwType,
                        .prj_address = tekstProjectAdresId, .prj_address_seq_nr = c.LeveringsadresVolgnr,
                        .contact_name = Kort(c.ContactNaam, 100), .contact_email = Kort(c.ContactEmail, 100), .contact_mobile = Kort(c.ContactGsm, 50),
                        .datum = c.Datum.Date, .date_start = c.StartUitvoering.Date,
                        .duration = c.Duurtijd, .times_a_year = c.BeurtenPerJaar, .Route = c.Route, .distance = c.Afstand,
                        .date_invoice = c.StartFacturatie.Date, .invoices = c.FacturenPerJaar, .invoice_amount = Math.Round(c.Bedrag, 2),
                        .invoice_descr = Kort(c.FactuurOmschrijving, 255), .unit = Kort(c.Eenheid, 50), .account = Kort(c.Rekening, 50),
                        .fl_contractid = c.MetContractnummer, .fl_contractdate = c.MetDatum, .fl_period = c.MetPeriode, .fl_index = c.Indexeren,
                        .fl_active = c.Actief, .fl_blocked = c.Geblokkeerd, .fl_statistic = c.Statistiek,
                        .date_canceled = If(c.Opgezegd, GeenDatum), .cancel_reason = Kort(c.RedenOpzegging, 50),
                        .resource_1 = Kort(c.Medewerker1, 25), .resource_2 = Kort(c.Medewerker2, 50),
                        .memo = tekstOmschrijvingId, .workdescr = tekstProjectId,
                        .wie = Wie
                    })

                    ' The insert writes @datum to both [date] and date_formation. It sets
                    ' fl_finished to 0 and stamps the creation and modification columns with
                    ' GETDATE() and the same user.
                    If isNew Then

                        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.maintenance (id, contract_type, contract_kind, status, prj_id, dossier_id, rel_id, rel_ref, rel_name, rel_street, rel_zipcode, rel_city, rel_country,
    rel_tel, rel_language, vat, vat_code, vat_type, prj_address, prj_address_seq_nr, contact_name, contact_email, contact_mobile, [date], date_formation, date_start, duration,
    times_a_year, route, distance, date_invoice, invoices, invoice_amount, invoice_descr, unit, account, fl_contractid, fl_contractdate, fl_period, fl_index, fl_active,
    fl_blocked, fl_statistic, fl_finished, date_canceled, cancel_reason, resource_1, resource_2, memo, workdescr, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@Id, @contract_type, @contract_kind, @Status, @prj_id, @dossier_id, @rel_id, @rel_ref, @rel_name, @rel_street, @rel_zipcode, @rel_city, @rel_country,
    @rel_tel, @rel_language, @vat, @vat_code, @vat_type, @prj_address, @prj_address_seq_nr, @contact_name, @contact_email, @contact_mobile, @datum, @datum, @date_start, @duration,
    @times_a_year, @Route, @distance, @date_invoice, @invoices, @invoice_amount, @invoice_descr, @unit, @account, @fl_contractid, @fl_contractdate, @fl_period, @fl_index, @fl_active,
    @fl_blocked, @fl_statistic, 0, @date_canceled, @cancel_reason, @resource_1, @resource_2, @memo, @workdescr, GETDATE(), @wie, GETDATE(), @wie)",
                                                      p, tx)
                    Else

                        ' The update leaves id, date_formation, fl_finished and the creation
                        ' stamps untouched. Only ts_modif and user_modif are refreshed.
                        Await conn.ExecuteAsync("
UPDATE TALTENIX.maintenance SET contract_type = @contract_type, contract_kind = @contract_kind, status = @Status, prj_id = @prj_id, dossier_id = @dossier_id,
    rel_id = @rel_id, rel_ref = @rel_ref, rel_name = @rel_name, rel_street = @rel_street, rel_zipcode = @rel_zipcode, rel_city = @rel_city, rel_country = @rel_country,
    rel_tel = @rel_tel, rel_language = @rel_language, vat = @vat, vat_code = @vat_code, vat_type = @vat_type, prj_address = @prj_address, prj_address_seq_nr = @prj_address_seq_nr,
    contact_name = @contact_name, contact_email = @contact_email, contact_mobile = @contact_mobile, [date] = @datum, date_start = @date_start, duration = @duration,
    times_a_year = @times_a_year, route = @Route, distance = @distance, date_invoice = @date_invoice, invoices = @invoices, invoice_amount = @invoice_amount,
    invoice_descr = @invoice_descr, unit = @unit, account = @account, fl_contractid = @fl_contractid, fl_contractdate = @fl_contractdate, fl_period = @fl_period,
    fl_index = @fl_index, fl_active = @fl_active, fl_blocked = @fl_blocked, fl_statistic = @fl_statistic, date_canceled = @date_canceled, cancel_reason = @cancel_reason,
    resource_1 = @resource_1, resource_2 = @resource_2, memo = @memo, workdescr = @workdescr, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @Id",
                                                      p, tx)
                    End If

                    ' The id is returned only after commit. A failure anywhere above surfaces as
                    ' an exception rather than a partially saved contract.
                    tx.Commit()

                    Return c.Id
                End Using
            End Using

        End Function

    End Class

End Namespace
