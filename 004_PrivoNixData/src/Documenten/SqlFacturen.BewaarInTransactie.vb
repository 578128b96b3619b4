' Saves a sales invoice or credit note and its lines on a connection and transaction passed in by
' the caller. It first checks the customer, the VAT number, the payment term and the billing
' company. It then inserts a new header under a newly assigned number, or updates an existing one
' only if its ts_modif still matches the value that was loaded. After the header it stores the
' price settings and the lines, may round line prices to two decimals, and writes the recalculated
' totals back. Validation and concurrency failures come back as a DocumentResultaat with a message
' instead of an exception.
Imports PrivoNix.Documenten
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Relaties

Namespace Documenten
Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    ''' <summary>
    ''' Bewaart een nieuwe of bestaande factuur met haar lijnen en totalen.
    ''' </summary>
    Private Async Function BewaarInTransactieAsync(conn As SqlConnection, tx As SqlTransaction,
                                                   f As Factuur) As Task(Of DocumentResultaat)

        ' The resolver holds the invoice so that its GetChangedFlag can be handed out as a
        ' delegate when the flag parameters are built.
        Dim context As New ChangedFlagResolver With {.Factuur = f}
        Dim ingevenGebruiker = _db.Gebruiker
        ' An empty number marks a document that has never been saved; the insert branch below
        ' gives it a number.
        Dim nieuw = f.Nummer = ""
        Dim soort = CInt(f.Soort)

        ' Relatiegegevens
        Dim rel = Await SqlLeveringsbonnen.LeesRelatieAsync(conn, tx, f.RelatieId)
        ' A missing relation stops the save before anything is written.
        If rel Is Nothing Then Return Fout(f, "Deze klant bestaat niet meer.")

        ' Bepaal btw-type en btw-code: die van de relatie tenzij ze niet bestaan
        Dim defaults = Await conn.QuerySingleAsync(Of (Integer, Integer))(
            $"SELECT ISNULL(NULLIF(vat_code, 0), 1), ISNULL(NULLIF(currency, 0), 1) FROM {_db.Sys}[system]", transaction:=tx)

        ' Afrondingsinstellingen
        Dim afronding = Await conn.QuerySingleOrDefaultAsync(Of (Boolean?, Date?))(
            "SELECT TOP (1) CAST(fl_invoice_roundTo2Decimals AS bit), dt_invoice_roundTo2Decimals " &
            "FROM TALTENIX.[system]", transaction:=tx)

        ' A relation VAT type of 0 falls back to 1. A VAT code of 0 falls back to the system
        ' vat_code, which the query already turns into 1 when it is 0 or NULL. For example,
        ' relation code 0 and system code 0 give 1.
        Dim btw_type = If(rel.vat_type <> 0, rel.vat_type, 1)
        Dim btw_code = If(rel.vat_code <> 0, rel.vat_code, defaults.Item1)

        ' Controleer verplicht btw-nummer
        If btw_type = 2 OrElse btw_type = 3 Then
            ' The result is nullable, so a missing system row counts as not required through
            ' GetValueOrDefault.
            Dim btwVerplicht = Await conn.ExecuteScalarAsync(Of Boolean?)(
                "SELECT TOP (1) CAST(ISNULL(fl_invoice_vatrequired, 0) AS bit) FROM TALTENIX.[system]", transaction:=tx)
            ' A non-blank VAT number on the invoice wins over the relation's, and the result is
            ' trimmed. If both are empty or missing, it becomes "" with length 0.
            Dim btwnr = If(Not String.IsNullOrWhiteSpace(f.Btw), f.Btw, If(rel.vat, "")).Trim
            ' Two characters or fewer, such as a bare country prefix, counts as no VAT number.
            If btwVerplicht.GetValueOrDefault() AndAlso btwnr.Length <= 2 Then
                Return Fout(f,
                    $"Het btw-nummer van {If(f.Naam <> "", f.Naam, "de klant")} ontbreekt. Het bedrijf " &
                    "zette ‘Btw-nummer verplicht’ aan: vul het in op de klantfiche (of op de factuur), " &
                    "of zet het btw-type van de klant op particulier.")
            End If
        End If

        ' Betalingstermijn
        Dim betalingstermijn As String
        ' With a code, the description comes from code table 23. If no row matches,
        ' ExecuteScalarAsync yields Nothing and the free text typed on the invoice is used
        ' instead.
        If f.BetalingstermijnCode <> 0 Then
            betalingstermijn =
                If(Await conn.ExecuteScalarAsync(Of String)(
                    $"SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 23 AND value = @t",
                        New With {.t = f.BetalingstermijnCode}, transaction:=tx),
                   f.Betalingstermijn)
        Else
            betalingstermijn = f.Betalingstermijn
        End If

        ' Beheer invoice_company
        Dim aantalBedrijven = Await conn.ExecuteScalarAsync(Of Integer)(
            $"SELECT COUNT(*) FROM {_db.Sys}code WHERE code = 61", transaction:=tx)
        ' With zero or one company rows the company is forced to 0. With more rows the user must
        ' pick one, so three rows and a choice of 0 return an error.
        Dim facturatiebedrijf = If(aantalBedrijven <= 1, 0, f.Facturatiebedrijf)
        If aantalBedrijven > 1 AndAlso facturatiebedrijf = 0 Then _
            Return Fout(f, "Kies het facturatiebedrijf.")

        ' Adrestekst
        Dim adres = Await SqlLeveringsbonnen.AdrestekstAsync(conn, tx, f, rel)

        ' Factuur bewaren
        Dim kolommen As New DynamicParameters
        ' Text values pass through RelatieHulp.Kort with a length per column. vorige carries the
        ' GewijzigdOp timestamp loaded with the invoice and drives the concurrency check in the
        ' update.
        kolommen.AddDynamicParams(New With {.soort = soort,
            .datum = f.Datum.Date, .verval = f.Vervaldag.Date,
            .relatie = f.RelatieId, .relref = rel.ref, .name = RelatieHulp.Kort(rel.name, 100),
            .title = RelatieHulp.Kort(rel.title, 20), .street = RelatieHulp.Kort(rel.street, 255), .zipcode = rel.zipcode,
            .city = RelatieHulp.Kort(rel.city, 35), .country = rel.country, .currency = rel.currency,
            .vat = If(Not String.IsNullOrWhiteSpace(f.Btw), f.Btw.Trim(), rel.vat),
            .tel = rel.tel1, .fax = rel.fax, .vat_type = btw_type, .vat_code = btw_code,
            .language = Documenttaal.Kies(f.Taal, rel.language), .taal = f.Taal,
            .payment_term = RelatieHulp.Kort(betalingstermijn, 50), .payment_discount = rel.cash_discount,
            .resource_1 = RelatieHulp.Kort(GebruikerNaam, 25), .resource_2 = RelatieHulp.Kort(rel.resource_2, 25),
            .price_type = rel.price_type, .seqnr = f.LeveringsadresVolgnr,
            .contact = RelatieHulp.Kort(f.Contactpersoon, 35),
            .email = RelatieHulp.Kort(If(f.Email, "").Trim(), 200),
            .ref_cust = RelatieHulp.Kort(f.ReferentieKlant, 50),
            .remark1 = RelatieHulp.Kort(f.Opmerking1, 100),
            .remark2 = RelatieHulp.Kort(f.Opmerking2, 100), .status = f.Status,
            .bedrijf = facturatiebedrijf, .gebruiker = ingevenGebruiker, .vorige = f.GewijzigdOp
        })

        ' Each zet parameter is 1 only for flags named in GewijzigdeVinkjes. The update then
        ' leaves the stored value of every untouched flag alone, and the insert ignores them.
        Dim gewijzigd As Func(Of String, Integer) = AddressOf context.GetChangedFlag
        kolommen.AddDynamicParams(New With {
            .actief = f.IsActief, .afgewerkt = f.IsAfgewerkt, .aanmanen = f.Aanmanen,
            .betaald = f.IsBetaald, .afgedrukt = f.IsAfgedrukt, .verstuurd = f.IsVerstuurd,
            .zetActief = gewijzigd("actief"), .zetAfgewerkt = gewijzigd("afgewerkt"), .zetAanmanen = gewijzigd("aanmanen"),
            .zetBetaald = gewijzigd("betaald"), .zetAfgedrukt = gewijzigd("afgedrukt"), .zetVerstuurd = gewijzigd("verstuurd"),
            .voorschot = f.Voorschot,
            .param1 = RelatieHulp.Kort(f.ExtraVeld1, 255), .param2 = RelatieHulp.Kort(f.ExtraVeld2, 255), .param3 = RelatieHulp.Kort(f.ExtraVeld3, 255)
        })


        Dim nummer = f.Nummer
        If nieuw Then

            ' A chosen number is allowed for administrators only. It is checked against the
            ' credit-note or invoice series and the billing company, and the checked number is
            ' used.
            If f.GekozenNummer <> "" Then
                If Not Await Documentnummers.IsAdministratorAsync(_db, conn, tx) Then
                    Return Fout(f, $"Enkel een administrator kan zelf een {If(soort = FactuurSoort.Creditnota, "creditnota", "factuur")}nummer kiezen. " &
                        $"Bewaar zonder gekozen nummer: dan krijgt ze het volgende.")
                End If
                Dim controle = Await Documentnummers.ControleerAsync(_db, conn, tx, If(soort = FactuurSoort.Creditnota, Nummerreeks.CreditnotaVerkoop, Nummerreeks.FactuurVerkoop),
                    f.GekozenNummer, facturatiebedrijf)
                If controle.Fout <> "" Then Return Fout(f, controle.Fout)
                nummer = controle.Nummer
            Else
                ' Without a chosen number, the next number of the series is taken for this type
                ' and company.
                nummer = Await VolgendNummerAsync(conn, tx, soort, facturatiebedrijf)
            End If

            kolommen.Add("nummer", nummer)
            ' A given OGM is kept; otherwise it is built from the company, the number and the
            ' invoice date.
            kolommen.Add("ogm", If(f.Ogm <> "", f.Ogm, FactuurRegels.Ogm(facturatiebedrijf, nummer, f.Datum)))
            ' Text id 0 is passed for a new invoice. The returned id is stored in project_address,
            ' and the memo id goes in the same way.
            kolommen.Add("adres", Await Teksten.BewaarAsync(conn, tx, 0, adres, ingevenGebruiker))
            kolommen.Add("memo", Await Teksten.BewaarAsync(conn, tx, 0, If(f.Memo, ""), ingevenGebruiker))

            ' Columns this screen does not edit get fixed zeros or empty strings. ts_crea and
            ' ts_modif both take the server time.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice (
    id, type, [date], date_expiration, relation_id, relation_ref, name, title, street, zipcode, city, country, currency, vat, tel, fax,
    vat_type, vat_code, language, payment_term, payment_discount, customer_discount, delay,
    fl_show_payment_discount, project_id, project_name, project_address, project_address_seq_nr, dossier_id, ref, ref_cust,
    contact_name, contact_email, contact_mobile, title_contact, remark1, remark2, status,
    fl_statistics, fl_sent, fl_paid, total_paid, fl_approved, fl_finished, fl_transfered, fl_active, fl_printed, fl_printoverdue, fl_ref_is_ponr,
    resource_1, resource_2, param1, param2, param3, advance, book_remark, activity_id, invoice_company, OGM,
    addition_cp, addition_sp, addition_group, addition_factor_material, addition_factor_labor, addition_factor_equipment,
    addition_factor_subcontract, price_type, reduction_group, memo, total_price, total_price_vat_excl,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (
    @nummer, @soort, @datum, @verval, @relatie, @relref, @name, @title, @street, @zipcode, @city, @country, @currency, @vat, @tel, @fax,
    @vat_type, @vat_code, @language, @payment_term, @payment_discount, 0, 0,
    0, N'', N'', @adres, @seqnr, N'', N'', @ref_cust,
    @contact, @email, N'', N'', @remark1, @remark2, @status,
    1, @verstuurd, @betaald, 0, 0, @afgewerkt, 0, @actief, @afgedrukt, @aanmanen, 0,
    @resource_1, @resource_2, @param1, @param2, @param3, @voorschot, N'', 0, @bedrijf, @ogm,
    0, 0, 0, 0, 0, 0,
    0, @price_type, 0, @memo, 0, 0,
    GETDATE(), @gebruiker, GETDATE(), @gebruiker)", kolommen, tx)

        Else  'Bestaande factuur

            ' The existing text ids are read so the address and memo texts are rewritten under
            ' those ids. If no row is found, the tuple stays empty and both ids become 0.
            Dim ids = Await conn.QueryFirstOrDefaultAsync(Of (Integer?, Integer?))(
                "SELECT project_address, memo FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort",
                New With {.nummer = nummer, .soort = soort}, transaction:=tx)

            kolommen.Add("nummer", nummer)
            kolommen.Add("adres", Await Teksten.BewaarAsync(conn, tx, ids.Item1.GetValueOrDefault(), adres, ingevenGebruiker))

            ' The memo text is only saved again when it differs from the stored text, so an
            ' unchanged memo keeps its id untouched.
            Dim memoId = ids.Item2.GetValueOrDefault()
            Dim memoTekst = If(f.Memo, "")
            Dim opgeslagen = Await Teksten.LeesAsync(conn, tx, memoId)
            If memoTekst <> opgeslagen Then
                memoId = Await Teksten.BewaarAsync(conn, tx, memoId, If(f.Memo, ""), ingevenGebruiker)
            End If
            kolommen.Add("memo", memoId)
            ' The OGM is computed every time, but the update writes it only when the stored OGM is
            ' empty.
            kolommen.Add("ogm", If(f.Ogm <> "", f.Ogm, FactuurRegels.Ogm(facturatiebedrijf, nummer, f.Datum)))

            ' Only a row that is not booked and whose ts_modif equals the loaded value is updated,
            ' with NULL matching NULL. The language changes only for a @taal from 1 to 4.
            Dim aantal = Await conn.ExecuteAsync("
UPDATE TALTENIX.invoice SET
    [date] = @datum, date_expiration = @verval, payment_term = @payment_term, ref_cust = @ref_cust, contact_name = @contact, contact_email = @email,
    remark1 = @remark1, remark2 = @remark2, status = @status, project_address = @adres, project_address_seq_nr = @seqnr,
    OGM = CASE WHEN ISNULL(OGM, N'') = N'' THEN @ogm ELSE OGM END,
    language = CASE WHEN @taal BETWEEN 1 AND 4 THEN @taal ELSE language END,
    fl_active = CASE WHEN @zetActief = 1 THEN @actief ELSE fl_active END,
    fl_finished = CASE WHEN @zetAfgewerkt = 1 THEN @afgewerkt ELSE fl_finished END,
    fl_printoverdue = CASE WHEN @zetAanmanen = 1 THEN @aanmanen ELSE fl_printoverdue END,
    fl_paid = CASE WHEN @zetBetaald = 1 THEN @betaald ELSE fl_paid END,
    fl_printed = CASE WHEN @zetAfgedrukt = 1 THEN @afgedrukt ELSE fl_printed END,
    fl_sent = CASE WHEN @zetVerstuurd = 1 THEN @verstuurd ELSE fl_sent END,
    advance = @voorschot, param1 = @param1, param2 = @param2, param3 = @param3, memo = @memo,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @nummer AND type = @soort AND ISNULL(fl_booked_in_cubic, 0) = 0
  AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))", kolommen, tx)
            ' Zero rows means the invoice was deleted, booked or changed by someone else.
            If aantal <> 1 Then
                ' A missing row leaves the tuple empty, so Item1 is Nothing and the "no longer
                ' exists" message is chosen. An existing row reports the last user and time.
                Dim audit = Await conn.QueryFirstOrDefaultAsync(Of (String, Date?))(
                    "SELECT ISNULL(user_modif, N''), ts_modif FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort",
                    New With {.nummer = nummer, .soort = soort}, transaction:=tx)
                Return New DocumentResultaat With {.Nummer = nummer, .Fout = If(audit.Item1 Is Nothing, "Deze factuur bestaat niet meer.",
                    $"Deze factuur werd intussen gewijzigd door {audit.Item1} om {audit.Item2:dd/MM/yyyy HH:mm}, of doorgeboekt. " &
                    $"Open ze opnieuw.")}
            End If
        End If

        'Prijsbepalingen bewaren
        Await Prijsbepalingen.BewaarAsync(conn, tx, "invoice", "id = @nummer AND type = @soort", New With {.nummer = nummer, .soort = soort},
            f.Prijsbepaling)

        ' Lijnen bewaren
        Dim lijnenFout = Await BewaarLijnenAsync(conn, tx, nummer, soort, f, btw_type, btw_code)
        ' The error result carries f.Nummer, which is still empty for a new invoice, not the
        ' number assigned above.
        If lijnenFout <> "" Then
            Return New DocumentResultaat With {.Nummer = f.Nummer, .Fout = lijnenFout}
        End If

        ' Afronden op 2 decimalen geldt vanaf de ingestelde datum
        Dim aangemaakt = Await conn.ExecuteScalarAsync(Of Date)(
                "SELECT ts_crea FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort", New With {.nummer = nummer, .soort = soort},
                 transaction:=tx)
        ' Rounding applies when the setting is on and there is no start date, or the invoice was
        ' created on or after it. With a start on day 10 and creation on day 9, nothing is
        ' rounded.
        Dim afronden =
            afronding.Item1.GetValueOrDefault() AndAlso
            (Not afronding.Item2.HasValue OrElse
             aangemaakt.Date >= afronding.Item2.Value.Date)

        ' Line prices are rounded before the totals are computed, so the totals use the rounded
        ' prices.
        If afronden Then
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.invoice_line " &
                "SET unit_price = ROUND(unit_price, 2), st_sales_price = ROUND(st_sales_price, 2) " &
                "WHERE invoice_id = @nummer AND type = @soort",
                New With {.nummer = nummer, .soort = soort}, tx)
        End If

        ' TotalenAsync receives the same rounding choice; Item1 is stored as the total excluding
        ' VAT and Item2 as the total including VAT.
        Dim totalen = Await TotalenAsync(conn, tx, nummer, soort, afronden)
        Await conn.ExecuteAsync(
                "UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl " &
                "WHERE id = @nummer AND type = @soort",
                 New With {.Excl = totalen.Item1, .Incl = totalen.Item2, .nummer = nummer, .soort = soort}, tx)

        ' The result carries the final number, whether it was newly assigned or already existed.
        Return New DocumentResultaat With {.Nummer = nummer}
    End Function

    ''' <summary>Geeft 1 voor een vinkje dat de gebruiker in deze editie wijzigde, anders 0.</summary>
    Private Class ChangedFlagResolver
        ''' <summary>
        ''' This is the invoice being saved; it must be set before GetChangedFlag is called.
        ''' </summary>
        Public Property Factuur As Factuur

        ''' <summary>
        ''' The name must match the names used in GewijzigdeVinkjes, such as "actief" or "betaald".
        ''' </summary>
        Public Function GetChangedFlag(naam As String) As Integer
            ' When GewijzigdeVinkjes is Nothing, the null-conditional gives Nothing, which If
            ' treats as false, so the result is 0.
            Return If(Factuur.GewijzigdeVinkjes?.Contains(naam), 1, 0)
        End Function
    End Class

End Class
End Namespace
