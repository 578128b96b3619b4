' Reads a stored document of a given type together with its lines, pricing and memo, and builds a
' new, unsaved one prefilled from a relation. HaalAsync sends one batch with two SELECTs: the
' header first, then the lines ordered by seq_nr, and reads them back in that order. Both methods
' strip the country code from the postcode using system code 9. Both return Nothing when the key
' row is absent. NieuwAsync only fills in fields and never writes to the database.
Imports System.Data.Common
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Relaties
Imports Dapper

Namespace Documenten

Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

#Region "Documenten"

    ''' <summary>
    ''' Numeric and text columns are defaulted with ISNULL, and language and VAT type fall back to 1
    ''' when null or 0. The email is the first non-empty of three sources: the document's own
    ''' contact email, the email of the relation contact whose name equals contact_name, and the
    ''' relation's email. For example, an empty contact_email plus a matching contact with an email
    ''' yields that contact's address. The payment-term code comes from matching the trimmed
    ''' description in code 23, and the lowest value wins. IsNaarPeppol is set when the flag is
    ''' non-zero or a Peppol status text exists.
    ''' </summary>
    Public Async Function HaalAsync(nummer As String, soort As FactuurSoort) As Task(Of Factuur) Implements IFacturen.HaalAsync

        'Q:
        Dim q =
            $"
SELECT f.id AS Nummer, f.type AS Soort, CAST(f.[date] AS date) AS Datum, CAST(ISNULL(f.date_expiration, f.[date]) AS date) AS Vervaldag,
       ISNULL(f.relation_id, 0) AS RelatieId, ISNULL(f.relation_ref, N'') AS Klantnummer,
       ISNULL(f.name, N'') AS Naam, ISNULL(f.street, N'') AS Straat, ISNULL(f.zipcode, N'') AS Postcode, ISNULL(f.city, N'') AS Gemeente,
       ISNULL(f.vat, N'') AS Btw, ISNULL(f.project_address_seq_nr, 0) AS LeveringsadresVolgnr, ISNULL(f.contact_name, N'') AS Contactpersoon, 
       -- Het adres waarnaar versturen gaat (zelfde volgorde als SqlVersturen.VoorstelAsync): document, contactpersoon, relatie.
       COALESCE(NULLIF(f.contact_email, N''), (SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.relation_contact AS c WHERE c.relation_id = f.relation_id AND c.name = f.contact_name AND ISNULL(c.email, N'') <> N''),
                (SELECT NULLIF(r.email, N'') FROM TALTENIX.relation AS r WHERE r.id = f.relation_id), N'') AS Email,
       ISNULL(f.ref_cust, N'') AS ReferentieKlant, ISNULL(f.remark1, N'') AS Opmerking1, ISNULL(f.remark2, N'') AS Opmerking2,
       ISNULL(f.status, 0) AS Status, ISNULL(f.customer_discount, 0) AS KlantkortingPct,
       ISNULL(f.payment_term, N'') AS Betalingstermijn, ISNULL(t.value, 0) AS BetalingstermijnCode,
       ISNULL(f.OGM, N'') AS Ogm, ISNULL(f.invoice_company, 0) AS Facturatiebedrijf, ISNULL(NULLIF(f.language, 0), 1) AS Taal, ISNULL(NULLIF(f.vat_type, 0), 1) AS BtwType,
       CAST(ISNULL(f.fl_booked_in_cubic, 0) AS bit) AS IsGeboekt, CAST(ISNULL(f.fl_sent, 0) AS bit) AS IsVerstuurd, CAST(ISNULL(f.fl_printed, 0) AS bit) AS IsAfgedrukt,
       CAST(CASE WHEN ISNULL(f.fl_sent_to_peppol, 0) <> 0 OR ISNULL(f.peppol_status, N'') <> N'' THEN 1 ELSE 0 END AS bit) AS IsNaarPeppol,
       CAST(ISNULL(f.fl_paid, 0) AS bit) AS IsBetaald, ISNULL(f.total_paid, 0) AS Betaald,
       CAST(ISNULL(f.fl_active, 1) AS bit) AS IsActief, CAST(ISNULL(f.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(f.fl_printoverdue, 1) AS bit) AS Aanmanen,
       ISNULL(f.advance, 0) AS Voorschot, ISNULL(f.memo, 0) AS MemoId,
       ISNULL(f.param1, N'') AS ExtraVeld1, ISNULL(f.param2, N'') AS ExtraVeld2, ISNULL(f.param3, N'') AS ExtraVeld3,
       ISNULL(f.total_price_vat_excl, 0) AS TotaalExcl, ISNULL(f.total_price, 0) AS TotaalIncl,
       f.ts_modif AS GewijzigdOp, ISNULL(f.user_modif, N'') AS GewijzigdDoor, ISNULL(f.user_crea, N'') AS AangemaaktDoor,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.invoice AS f
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(f.country, 0), 1)
OUTER APPLY (SELECT TOP (1) value FROM {_db.Sys}code WHERE code = 23 AND LTRIM(RTRIM(descr_l1)) = LTRIM(RTRIM(f.payment_term)) ORDER BY value) AS t
WHERE f.id = @nummer AND f.type = @soort;
SELECT seq_nr AS Volgnr, ISNULL(art_id, 0) AS ArtikelId, ISNULL(art_type, 0) AS ArtikelType,
       ISNULL(call_id, N'') AS Artikelcode, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid, ISNULL(unit_price, 0) AS Eenheidsprijs, ISNULL(price_type, 0) AS Prijstype, ISNULL(reduction_group, 0) AS Kortingsgroep, ISNULL(reduction, 0) AS Korting, ISNULL(st_sales_price, 0) AS Standaardprijs,
       ISNULL(catalog_price, 0) AS Catalogusprijs, ISNULL(costprice, 0) AS Kostprijs,
       ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0) AS Bijdragen, ISNULL(vat_code, 0) AS BtwCode,
       ISNULL(vat_type, 0) AS BtwType,
       ISNULL(recupel_excl, 0) AS Recupel, ISNULL(auvibel, 0) AS Auvibel, ISNULL(bebat, 0) AS Bebat, LTRIM(RTRIM(ISNULL(account, N''))) AS Rekening, ISNULL(project_stage, 0) AS Fase, CAST(1 AS bit) AS MetDetail,
       ISNULL(lotnumber, N'') AS Lotnummer, ISNULL(serialnumber, N'') AS Serienummer,
       CAST(CASE WHEN ISNULL(transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt, ISNULL(transfer_type, 0) AS NaarSoort, LTRIM(RTRIM(ISNULL(CAST(transfer_id AS nvarchar(30)), N''))) AS NaarNummer
FROM TALTENIX.invoice_line WHERE invoice_id = @nummer AND type = @soort ORDER BY seq_nr;"

        'Uitvoeren:
        Using cnn = Await _db.OpenAsync()

            'Uitvoeren en omzetten:
            Using lezer = Await cnn.QueryMultipleAsync(q, New With {.nummer = nummer, .soort = CType(soort, Integer)})
                ' The header set must be read before the lines set. FirstOrDefault gives Nothing
                ' when no row matches both number and type.
                Dim kop As KopRij = (Await lezer.ReadAsync(Of KopRij)()).FirstOrDefault
                ' Nothing tells the caller that this number/type combination does not exist.
                If kop Is Nothing Then Return Nothing

                ' Postcode netjes formatteren (landcode niet tonen).
                kop.Postcode = RelatieHulp.PostcodeZonderLand(kop.Postcode, kop.Landcode)

                ' Pricing is read by a separate helper using the same id/type filter on the
                ' invoice table.
                With kop
                    ' Each line has MetDetail forced true. Bijdragen is the sum of recupel,
                    ' auvibel and bebat, for example 0.50 + 0.10 + 0.20 = 0.80.
                    .Lijnen = (Await lezer.ReadAsync(Of DocumentLijn)()).ToList

                    ' prijsbepaling
                    .Prijsbepaling = Await Prijsbepalingen.LeesApartAsync(_db, "invoice", "id = @nummer AND type = @soort", New With {.nummer = nummer, .soort = CInt(soort)})
                End With

                ' MemoId defaults to 0 through ISNULL, and 0 means there is no memo text to load.
                If kop.MemoId <> 0 Then
                    ' A second connection is opened while the outer one still holds the open
                    ' multi-result reader.
                    Using cn As SqlConnection = Await _db.OpenAsync()
                        kop.Memo = Await Teksten.LeesAsync(cn, kop.MemoId)
                    End Using
                End If

                ' The returned header carries its lines, pricing and, when present, the memo.
                Return kop
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The email prefers a relation contact linked through contact_link with document_id 1, then
    ''' the relation's own email, then empty. The payment-term text is looked up in code 23 by the
    ''' relation's payment_term value.
    ''' </summary>
    Public Async Function NieuwAsync(relatieId As Int32, soort As FactuurSoort) As Task(Of Factuur) Implements IFacturen.NieuwAsync

        ' Een nieuw Document aanmaken. 

        ' Q:
        Dim q As String = $"
SELECT r.id AS RelatieId, ISNULL(r.ref, N'') AS Klantnummer, ISNULL(r.name, N'') AS Naam, ISNULL(r.street, N'') AS Straat,
       ISNULL(r.zipcode, N'') AS Postcode, ISNULL(r.city, N'') AS Gemeente, ISNULL(r.vat, N'') AS Btw,
       COALESCE((SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.contact_link AS k INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
                 WHERE k.relation_id = r.id AND k.document_id = 1), NULLIF(r.email, N''), N'') AS Email,
       ISNULL(r.payment_term, 0) AS BetalingstermijnCode, ISNULL(LTRIM(RTRIM(t.descr_l1)), N'') AS Betalingstermijn,
       ISNULL(r.cash_discount, 0) AS KlantkortingPct, ISNULL(NULLIF(r.language, 0), 1) AS Taal, ISNULL(NULLIF(r.vat_type, 0), 1) AS BtwType,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.relation AS r
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(r.country, 0), 1)
LEFT JOIN {_db.Sys}code AS t ON t.code = 23 AND t.value = r.payment_term
WHERE r.id = @relatieId"

        'Uitvoeren:
        Using cnn = Await _db.OpenAsync()

            ' Maak een nieuw document en vul de velden in die al ingevuld kunnen zijn op basis van 
            ' documenttype en relatie:
            Dim factuur = Await cnn.QuerySingleOrDefaultAsync(Of KopRij)(q, New With {.relatieId = relatieId})
            ' An unknown relation id yields Nothing instead of an empty document.
            If factuur Is Nothing Then Return Nothing

            ' Postcode netjes formatteren (landcode niet tonen).
            factuur.Postcode = RelatieHulp.PostcodeZonderLand(factuur.Postcode, factuur.Landcode)
            ' The relation query returns no document type, so the requested type is set here.
            factuur.Soort = soort
            ' Today's date is used. Vervaldag below depends on it, so this assignment must come
            ' first.
            factuur.Datum = Today
            ' The cash_discount value read from the relation is overwritten, so a new document
            ' starts with a discount of 0.
            factuur.KlantkortingPct = 0
            ' The due date is derived from the document date and the relation's payment-term code.
            factuur.Vervaldag = FactuurRegels.Vervaldag(factuur.Datum, factuur.BetalingstermijnCode)

            ' Prijsbepaling: de standaard prijsbepaling van de relatie.
            With factuur
                ' The relation's standard pricing is loaded on the same open connection, with
                ' Nothing and an empty string as the remaining arguments.
                .Prijsbepaling = Await SqlArtikelen.StandaardPrijsbepalingAsync(cnn, Nothing, relatieId, "")
            End With

            ' The object is returned unsaved, and storing it is left to the caller.
            Return factuur
        End Using
    End Function

#End Region

End Class

End Namespace
