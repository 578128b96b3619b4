' Turns one planned maintenance-contract invoice, identified by contract id and planned date, into
' a real invoice inside a single database transaction. It validates the planned row and the
' contract, reads system, customer and index settings, computes the amount, and takes the next
' invoice number. It then inserts an invoice header and one line, recalculates the totals, and
' marks the planned row as transferred. The result tuple is (invoice number, amount excl. VAT,
' message), and an empty message means success.
Imports PrivoNix.Contract
Imports Dapper

Namespace Onderhoud

Partial Public Class SqlOnderhoud
    Implements PrivoNix.Lijsten.IWeergavebron, PrivoNix.Onderhoud.IOnderhoud

#Region "Contract facturatie"

    ''' <summary>
    ''' Every refusal returns ("", 0, reason) before the commit. When the Using block disposes the
    ''' transaction without a commit, the ADO.NET provider rolls back anything written so far.
    ''' </summary>
    Private Async Function FactuurAsync(contract As String, datum As Date) As Task(Of (String, Double, String))
        Using conn = Await _db.OpenAsync()
            Using trans = conn.BeginTransaction()

                ' UPDLOCK holds the planned row until the transaction ends, so a concurrent call
                ' for the same contract and date waits here instead of invoicing the row twice.
                ' When no row matches, the result is the default tuple (0, False).
                Dim gepland = (Await conn.QuerySingleOrDefaultAsync(Of (Double, Boolean))(
                    "SELECT ISNULL(total_price_vat_excl, 0), CAST(ISNULL(fl_transfered, 0) AS bit) FROM TALTENIX.maintenance_invoices WITH (UPDLOCK)
                         WHERE contract_id = @contract AND [date] = @datum",
                        New With {.contract = contract, .datum = datum}, trans))

                ' The count separates a missing row from a row whose amount is 0 and whose flag is
                ' false, because both give the same default tuple above.
                Dim n = Await conn.ExecuteScalarAsync(Of Integer)(
                    "SELECT COUNT(*) FROM TALTENIX.maintenance_invoices WHERE contract_id = @contract AND [date] = @datum",
                    New With {.contract = contract, .datum = datum}, trans)
                If n = 0 Then Return ("", 0, "deze geplande factuur bestaat niet (meer)")
                If gepland.Item2 Then Return ("", 0, "al gefactureerd")

                ' The contract checks run in this order: it exists, it is active, it is not
                ' blocked, it is not cancelled for this date, and it has a customer.
                Dim r = Await conn.QuerySingleOrDefaultAsync(Of KopRij)(KopSelect, New With {.id = contract}, trans)
                If r Is Nothing Then Return ("", 0, "het contract bestaat niet")
                If Not r.fl_active Then Return ("", 0, "het contract is passief")
                If r.fl_blocked Then Return ("", 0, "het contract is geblokkeerd")
                Dim opgezegd = EchteDatum(r.date_canceled)
                ' A cancellation only counts when both a cancel date and a reason are filled in.
                ' For example, with a cancellation on 15/03, a planned date of 15/03 is refused
                ' and 14/03 is still invoiced.
                If opgezegd.HasValue AndAlso Not r.cancel_reason = "" AndAlso datum >= opgezegd.Value.Date Then Return ("", 0, String.Format("het contract is opgezegd op {0:dd/MM/yyyy}", opgezegd.Value))
                If r.rel_id = 0 Then Return ("", 0, "het contract heeft geen klant")

                ' QuerySingleAsync needs the system table to return a row, otherwise it throws.
                ' Item1 makes a customer reference mandatory, Item2 turns rounding on, and Item3
                ' is the date from which rounding applies.
                Dim systeem = Await conn.QuerySingleAsync(Of (Boolean, Boolean, Date?))(
                    "SELECT TOP (1) CAST(ISNULL(fl_invoice_customerrefrequired, 0) AS bit), CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals FROM TALTENIX.[system]",
                    Nothing, trans)
                Dim verplichtKlantNr = systeem.Item1

                ' Reads the customer reference, payment-term days, reference-is-PO flag, fax and
                ' title. A missing relation gives Nothing strings, and IsNullOrWhiteSpace treats
                ' those as empty.
                Dim relatie = Await conn.QuerySingleOrDefaultAsync(Of (String, Integer, Boolean, String, String))(
                    "SELECT ISNULL(ref, N''), ISNULL(payment_term, 0), CAST(ISNULL(fl_ref_is_ponr, 0) AS bit), ISNULL(fax, N''), ISNULL(title, N'') FROM TALTENIX.relation WHERE id = @rel_id",
                    New With {.rel_id = r.rel_id}, trans)
                If verplichtKlantNr AndAlso String.IsNullOrWhiteSpace(relatie.Item1) Then
                    Return ("", 0, "de klant heeft geen klantnummer (verplicht op een factuur)")
                End If

                ' The first index row supplies the a and b values, or (0, 0) when the table is
                ' empty. The S-values are only loaded for indexed contracts.
                Dim index = Await conn.QueryFirstOrDefaultAsync(Of (Double, Double))(
                    "SELECT TOP 1 ISNULL(a, 0), ISNULL(b, 0) FROM TALTENIX.maintenance_indexes",
                    Nothing, trans)
                Dim sWaarden = If(r.fl_index, Await SWaardenAsync(conn, trans), New Dictionary(Of Date, Double))

                ' Bedrag returns no value together with a reason when indexation cannot be done.
                ' Otherwise the amount is rounded to two decimals before it is stored anywhere.
                Dim berekening = Bedrag(gepland.Item1, r.fl_index, EchteDatum(r.date), datum, index, sWaarden)
                If Not berekening.Item1.HasValue Then Return ("", 0, "indexeren kan niet: " & berekening.Item2)
                Dim bedragVExcl = Math.Round(berekening.Item1.Value, 2)

                ' Type 1 is used consistently for the number, the header, the line, the totals and
                ' the transfer mark.
                Dim soort = 1
                ' The number of code-61 rows is taken as the number of invoicing companies.
                Dim aantalBedrijven = Await conn.ExecuteScalarAsync(Of Integer)(
                    $"SELECT COUNT(*) FROM {_db.Sys}code WHERE code = 61", Nothing, trans)

                Dim bedrijf = If(r.prj_id = "", 0,
                    Await conn.ExecuteScalarAsync(Of Integer)(
                        "SELECT ISNULL(invoice_company, 0) FROM TALTENIX.project WHERE id = @prj_id",
                        New With {.prj_id = r.prj_id}, trans))
                ' With at most one company, the company is always 0. Otherwise the project's
                ' invoice company is used, or 1 when there is no project or the project has none.
                ' For example, with three companies and a project company of 0, the result is 1.
                bedrijf = If(aantalBedrijven <= 1, 0, If(bedrijf <> 0, bedrijf, 1))

                ' The number is requested per type and company on the same connection and
                ' transaction as the inserts below.
                Dim nummer = Await Documenten.SqlFacturen.VolgendNummerAsync(conn, trans, soort, bedrijf)
                Dim vandaag = Date.Today

                ' The payment-term text is the code-23 description whose value equals the term. A
                ' term of 0 or less stores NULL.
                Dim termijnTekst = If(relatie.Item2 <= 0, Nothing,
                    Await conn.ExecuteScalarAsync(Of String)(
                        $"SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 23 AND value = @t",
                        New With {.t = relatie.Item2}, trans))

                ' The fallback contact is the one linked to document 1 for the customer. Its email
                ' falls back to the relation's email when the contact has none.
                Dim relatieContact = Await conn.QuerySingleOrDefaultAsync(Of (String, String))("
SELECT TOP (1) ISNULL(c.name, N''), COALESCE(NULLIF(c.email, N''), r.email, N'')
FROM TALTENIX.contact_link AS l JOIN TALTENIX.relation_contact AS c ON c.relation_id = l.relation_id AND c.seq_nr = l.seq_nr
JOIN TALTENIX.relation AS r ON r.id = l.relation_id WHERE l.relation_id = @rel_id AND l.document_id = 1",
                    New With {.rel_id = r.rel_id}, trans)
                ' The contact name and email stored on the contract take priority over the
                ' relation's linked contact.
                Dim contactNaam = If(r.contact_name = "", If(relatieContact.Item1, ""), r.contact_name)
                Dim contactEmail = If(r.contact_email = "", If(relatieContact.Item2, ""), r.contact_email)

                ' The project address text is read and saved again through BewaarAsync, and the
                ' returned id goes on the invoice. Without a project address the id is 0, which
                ' NULLIF stores as NULL.
                Dim adres = If(r.prj_address <= 0, 0, Await Teksten.BewaarAsync(conn, trans, 0, Await Teksten.LeesAsync(conn, trans, r.prj_address), Wie))
                Dim project = If(r.prj_id = "", "",
                    Await conn.ExecuteScalarAsync(Of String)(
                        "SELECT ISNULL(descr, N'') FROM TALTENIX.project WHERE id = @prj_id",
                        New With {.prj_id = r.prj_id}, trans))
                ' Country 0 is stored as 1. The due date comes from Vervaldag when the term is
                ' positive, otherwise it is today plus 30 days. The reference text uses the
                ' customer's language, and LEFT trims the strings to their column widths.
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice (id, type, invoice_company, fl_active, fl_printoverdue, fl_printed, fl_statistics, language, relation_id, relation_ref, name, street, zipcode,
    city, country, tel, fax, title, vat, vat_type, vat_code, fl_ref_is_ponr, contact_name, contact_email, payment_term, project_id, project_name, project_address,
    project_address_seq_nr, dossier_id, [date], date_expiration, currency, customer_discount, ref, resource_1, OGM, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nummer, @soort, @bedrijf, 1, 1, 0, 1, @taal, @rel_id, @rel_ref, @naam, @straat, @zip, @gemeente, @land, @tel, @fax, @titel, @vat, @vat_type, @vat_code, @PoNr,
    LEFT(@contactNaam, 35), LEFT(@contactEmail, 200), @termijnTekst, NULLIF(@prj_id, N''), LEFT(@projectNaam, 100), NULLIF(@adres, 0), @seq, NULLIF(@dossier, N''),
    @vandaag, @verval, 1, 0, LEFT(@ref, 255), LEFT(@resource, 25), @ogm, GETDATE(), @wie, GETDATE(), @wie)",
                New With {.nummer = nummer, .soort = soort, .bedrijf = bedrijf, .taal = r.rel_language,
                          .rel_id = r.rel_id, .rel_ref = relatie.Item1, .naam = r.rel_name, .straat = r.rel_street,
                          .zip = r.rel_zipcode, .gemeente = r.rel_city, .land = If(r.rel_country = 0, 1, r.rel_country), .tel = r.rel_tel, .fax = relatie.Item4, .titel = relatie.Item5,
                          .vat = r.vat, .vat_type = r.vat_type, .vat_code = r.vat_code, .PoNr = relatie.Item3, .contactNaam = contactNaam, .contactEmail = contactEmail,
                          .termijnTekst = termijnTekst, .prj_id = r.prj_id, .projectNaam = If(project, ""), .adres = adres,
                          .seq = r.prj_address_seq_nr, .dossier = r.dossier_id, .vandaag = vandaag,
                          .verval = If(relatie.Item2 > 0, PrivoNix.Documenten.FactuurRegels.Vervaldag(vandaag, relatie.Item2), vandaag.AddDays(30)),
                          .ref = Woord(r.rel_language, "Onderhoudscontract", "Contrat d'entretien", "Maintenance contract", "Wartungsvertrag") & " " & r.id,
                          .resource = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), .ogm = PrivoNix.Documenten.FactuurRegels.Ogm(bedrijf, nummer, vandaag), .wie = Wie},
                trans)

                ' The revenue account comes from the contract, otherwise from the project's first
                ' standard cost value. An account that stays empty is stored as NULL.
                Dim rekening = r.account
                If rekening = "" AndAlso r.prj_id <> "" Then
                    rekening = If(Await conn.ExecuteScalarAsync(Of String)(
                        "SELECT TOP 1 ISNULL(account, N'') FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @prj_id",
                        New With {.prj_id = r.prj_id}, trans), "")
                End If
                ' The description parts are joined with CRLF, blank parts are skipped, and the
                ' result is cut to 255 characters.
                Dim omschrijvingen As New List(Of String) From {r.invoice_descr}
                If r.fl_contractid Then omschrijvingen.Add(Woord(r.rel_language, "Onderhoudscontract", "Contrat d'entretien", "Maintenance contract", "Wartungsvertrag") & " " & r.id)
                If r.fl_contractdate Then
                    Dim contractDatum = EchteDatum(r.date)
                    If contractDatum.HasValue Then
                        omschrijvingen.Add(Woord(r.rel_language, "Documentdatum", "Date du document", "Document date", "Belegdatum") & " " & r.date.Value.ToString("dd/MM/yyyy"))
                    End If
                End If
                If r.fl_period Then 'invoiceperiod
                    Dim periodeVanaf = Await conn.ExecuteScalarAsync(Of Date?)(
                        "SELECT MIN([date]) FROM TALTENIX.maintenance_invoices WHERE contract_id = @contract AND [date] > @datum",
                        New With {.contract = contract, .datum = datum}, trans)
                    ' The period ends the day before the next planned date. For example, 01/01
                    ' followed by 01/04 gives 01/01 - 31/03. Without a later planned date,
                    ' Volgende computes the end, and Math.Max keeps the invoice count from being 0
                    ' or negative.
                    Dim periodeTot = If(periodeVanaf, PrivoNix.Onderhoud.OnderhoudIndexatie.Volgende(datum, Math.Max(r.invoices, 0.0001))).AddDays(-1)
                    omschrijvingen.Add(Woord(r.rel_language, "Periode", "Période", "Period", "Zeitraum") & String.Format(" {0:dd/MM/yyyy} - {1:dd/MM/yyyy}", datum, periodeTot))
                End If

                Dim omschrijving = String.Join(vbCrLf, omschrijvingen.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
                ' Writes the single invoice line: quantity 1, every price field equal to the
                ' rounded amount, and no discount.
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, art_id, art_type, call_id, descr, quantity, unit, unit_price, st_sales_price, catalog_price, costprice,
    discount, reduction, vat_code, vat_type, account, transfer_id, transfer_type, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nummer, @soort, 1, 0, 0, N'', LEFT(@omschrijving, 255), 1, @unit, @bedrag, @bedrag, @bedrag, @bedrag, 0, 0, @vat_code, @vat_type, NULLIF(@rekening, N''),
    N'', 0, GETDATE(), @wie, GETDATE(), @wie)",
                    New With {.nummer = nummer, .soort = soort, .omschrijving = omschrijving, .unit = r.unit, .bedrag = bedragVExcl, .vat_code = r.vat_code, .vat_type = r.vat_type, .rekening = rekening, .wie = Wie},
                    trans)

                ' Rounding applies when the system flag is set and there is either no start date
                ' or today is on or after that start date.
                Dim afronden As Boolean = systeem.Item2 AndAlso (Not systeem.Item3.HasValue OrElse vandaag >= systeem.Item3.Value.Date)
                ' The totals are calculated from the inserted line and written back to the header,
                ' so the header never keeps its initial empty totals.
                Dim totalen = Await Documenten.SqlFacturen.TotalenAsync(conn, trans, nummer, soort, afronden)
                Await conn.ExecuteAsync("UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @nummer AND type = @soort",
                    New With {.Excl = totalen.Item1, .Incl = totalen.Item2, .nummer = nummer, .soort = soort}, trans)

                ' Marks the planned row as transferred and links it to the new invoice number,
                ' which the "already invoiced" check will see on a later call.
                Await conn.ExecuteAsync("
UPDATE TALTENIX.maintenance_invoices SET fl_transfered = 1, transfer_id = @nummer, ts_modif = GETDATE(), user_modif = @wie
WHERE contract_id = @contract AND [date] = @datum",
                    New With {.nummer = nummer, .contract = contract, .datum = datum, .wie = Wie}, trans)

                ' Nothing becomes permanent until this commit.
                trans.Commit()
                Return (nummer, bedragVExcl, "")
            End Using
        End Using
    End Function
#End Region

End Class

End Namespace
