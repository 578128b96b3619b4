' Loads one work order by its number from a single batched query that returns four result sets:
' the header, the material lines, the labour lines and the linked employee ids. The header is read
' first, and a missing row returns Nothing before any other set is touched. Material and labour
' lines end up in one Lijnen list, with the price determination read between them. Long texts are
' then fetched on the same connection once the grid reader is closed, and the appointment times
' are converted last.
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlWerkbonnen
    Implements IWerkbonnen


    ''' <summary>
    ''' Returns Nothing when no work order has this number. The result sets must be read in the
    ''' order the SELECTs appear, because Dapper's GridReader only moves forward.
    ''' </summary>
    Public Async Function HaalAsync(nummer As String) As Task(Of Werkbon) _
        Implements IWerkbonnen.HaalAsync
        ' Email takes the first non-empty of three sources: the order's own contact email, then a
        ' contact of the same relation whose name matches contact_name, then the relation's own
        ' email. If none is set it is the empty string. Taal, BtwType and the country lookup treat
        ' both 0 and NULL as 1. In the labour set, Artikelcode becomes, for example, "05/03 · name
        ' · 12.5 km". The distance part appears only when distance is non-zero and the transport
        ' type (0 or NULL counted as 4) is not 4. A distance of 12.0 prints as "12" through '0.#'.
        Dim sql As String = $"
SELECT w.id AS Nummer, CAST(w.[date] AS date) AS Datum, ISNULL(w.relation_id, 0) AS RelatieId, ISNULL(w.relation_ref, N'') AS Klantnummer,
       ISNULL(w.name, N'') AS Naam, ISNULL(w.street, N'') AS Straat, ISNULL(w.zipcode, N'') AS Postcode, ISNULL(w.city, N'') AS Gemeente,
       ISNULL(w.vat, N'') AS Btw, ISNULL(w.project_address_seq_nr, 0) AS LeveringsadresVolgnr, ISNULL(w.contact_name, N'') AS Contactpersoon,
       COALESCE(NULLIF(w.contact_email, N''), (SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.relation_contact AS c WHERE c.relation_id = w.relation_id AND c.name = w.contact_name AND ISNULL(c.email, N'') <> N''),
                (SELECT NULLIF(r.email, N'') FROM TALTENIX.relation AS r WHERE r.id = w.relation_id), N'') AS Email,
       ISNULL(w.ref_cust, N'') AS ReferentieKlant, ISNULL(w.workdescr, 0) AS WerkTxt, ISNULL(w.remark, 0) AS OpmerkingTxt,
       ISNULL(w.internal_remark, 0) AS InternTxt, ISNULL(w.ref, N'') AS OnzeReferentie,
       ISNULL(w.param1, N'') AS ExtraVeld1, ISNULL(w.param2, N'') AS ExtraVeld2, ISNULL(w.param3, N'') AS ExtraVeld3,
       CAST(ISNULL(w.fl_demand, 0) AS bit) AS InAanvraag, CAST(ISNULL(w.fl_planned, 0) AS bit) AS Gepland,
       CAST(ISNULL(w.fl_sent, 0) AS bit) AS NaarCloud, CAST(ISNULL(w.fl_continuation, 0) AS bit) AS Vervolgbon,
       CAST(ISNULL(w.fl_docin, 0) AS bit) AS BonBinnen, CAST(ISNULL(w.fl_inorder, 0) AS bit) AS InBestelling,
       CAST(ISNULL(w.fl_tobeexecuted, 0) AS bit) AS VoorUitvoering, CAST(ISNULL(w.fl_paid, 0) AS bit) AS Betaald,
       CAST(ISNULL(w.fl_prepaid, 0) AS bit) AS Voorafbetaald,
       (SELECT COUNT(*) FROM TALTENIX.workdoc_pictures AS f WHERE f.workdoc_id = w.id) AS AantalFotos,
       ISNULL(w.status, 0) AS Status, CAST(ISNULL(w.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(w.fl_canceled, 0) AS bit) AS IsGeannuleerd,
       CAST(ISNULL(w.fl_invoice, 0) AS bit) AS IsGefactureerd, CAST(ISNULL(w.fl_transfered, 0) AS bit) AS IsDoorgeboekt,
       CAST(ISNULL(w.fl_locked, 0) AS bit) AS IsGeblokkeerd, ISNULL(w.customer_discount, 0) AS KlantkortingPct,
       w.appointment_time AS Van, w.appointment_time_to AS Tot,
       ISNULL(w.distance, 0) AS Afstand, ISNULL(w.fix_transport, 0) AS Forfait, CAST(ISNULL(w.kminvoice, 0) AS bit) AS KmFactureren,
       ISNULL(NULLIF(w.language, 0), 1) AS Taal, ISNULL(NULLIF(w.vat_type, 0), 1) AS BtwType,
       ISNULL(w.total_price, 0) AS TotaalExcl, ISNULL(w.total_price, 0) AS TotaalIncl,
       CAST(ISNULL(w.fl_active, 1) AS bit) AS IsActief,
       w.ts_modif AS GewijzigdOp, ISNULL(w.user_modif, N'') AS GewijzigdDoor, ISNULL(w.user_crea, N'') AS AangemaaktDoor,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.workdoc AS w
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(w.country, 0), 1)
WHERE w.id = @nummer;
SELECT seq_nr AS Volgnr, ISNULL(art_id, 0) AS ArtikelId, ISNULL(art_type, 0) AS ArtikelType,
       COALESCE(NULLIF(call_id, N''), NULLIF(ref, N''), N'') AS Artikelcode, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid, ISNULL(unit_price, 0) AS Eenheidsprijs, ISNULL(price_type, 0) AS Prijstype, ISNULL(reduction_group, 0) AS Kortingsgroep, ISNULL(reduction, 0) AS Korting, ISNULL(st_sales_price, 0) AS Standaardprijs,
       ISNULL(catalog_price, 0) AS Catalogusprijs, ISNULL(costprice, 0) AS Kostprijs,
       ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0) AS Bijdragen, ISNULL(vat_code, 0) AS BtwCode,
       ISNULL(vat_type, 0) AS BtwType,
       ISNULL(recupel_excl, 0) AS Recupel, ISNULL(auvibel, 0) AS Auvibel, ISNULL(bebat, 0) AS Bebat, LTRIM(RTRIM(ISNULL(account, N''))) AS Rekening, ISNULL(project_stage, 0) AS Fase, CAST(1 AS bit) AS MetDetail,
       CAST(CASE WHEN ISNULL(transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt, ISNULL(transfer_type, 0) AS NaarSoort, LTRIM(RTRIM(ISNULL(CAST(transfer_id AS nvarchar(30)), N''))) AS NaarNummer, LTRIM(RTRIM(ISNULL(estimate_id, N''))) AS VanOfferte,
       CAST(CASE WHEN ISNULL(stock, 0) IN (1, 2) AND ISNULL(fl_reserved, 0) = 0 THEN 1 ELSE 0 END AS bit) AS IsAfgeboekt,
       CAST(ISNULL(fl_reserved, 0) AS bit) AS IsGereserveerd
FROM TALTENIX.workdoc_material WHERE workdoc_id = @nummer ORDER BY seq_nr;
SELECT l.seq_nr AS Volgnr, ISNULL(l.labor_id, 0) AS ArtikelId, 2 AS ArtikelType, CAST(1 AS bit) AS IsUren,
       ISNULL(l.employee_id, 0) AS WerknemerId, ISNULL(e.name, N'') AS WerknemerNaam,
       ISNULL(FORMAT(l.[date], 'dd/MM') + N' · ', N'') + ISNULL(e.name, N'')
         + CASE WHEN ISNULL(l.distance, 0) <> 0 AND ISNULL(NULLIF(l.transport_type, 0), 4) <> 4 THEN N' · ' + FORMAT(l.distance, '0.#') + N' km' ELSE N'' END AS Artikelcode,
       CAST(l.[date] AS date) AS Datum, ISNULL(l.labor_type, 0) AS Uursoort, ISNULL(l.contract_id, 0) AS ContractId,
       COALESCE(NULLIF(l.labor_descr, N''), a.descr_l1, N'Uren') AS Omschrijving,
       ISNULL(CAST(l.labor_descr_long AS nvarchar(max)), N'') AS Toelichting, CAST(ISNULL(l.fl_printlonglabordescr, 0) AS bit) AS ToelichtingOpFactuur,
       ISNULL(l.hours, 0) AS Aantal, ISNULL(NULLIF(a.unit, N''), N'u') AS Eenheid, ISNULL(l.salesprice, 0) AS Eenheidsprijs,
       ISNULL(l.vatcode, 0) AS BtwCode, ISNULL(NULLIF(l.transport_type, 0), 4) AS Vervoer, ISNULL(l.distance, 0) AS Km, ISNULL(l.km_salesprice, 0) AS KmPrijs,
       ISNULL(l.fixtransport, 0) AS Forfait, CAST(ISNULL(l.fl_kminvoice, 0) AS bit) AS KmFactureren,
       -- Van-tot: TALTENIX bewaart 30/12/1899 + uur; 00:00-00:00 = niet ingevuld.
       CASE WHEN CAST(l.h_from_1 AS time) = '00:00' AND CAST(l.h_to_1 AS time) = '00:00' THEN NULL ELSE CAST(l.h_from_1 AS time) END AS Van1,
       CASE WHEN CAST(l.h_from_1 AS time) = '00:00' AND CAST(l.h_to_1 AS time) = '00:00' THEN NULL ELSE CAST(l.h_to_1 AS time) END AS Tot1,
       CASE WHEN CAST(l.h_from_2 AS time) = '00:00' AND CAST(l.h_to_2 AS time) = '00:00' THEN NULL ELSE CAST(l.h_from_2 AS time) END AS Van2,
       CASE WHEN CAST(l.h_from_2 AS time) = '00:00' AND CAST(l.h_to_2 AS time) = '00:00' THEN NULL ELSE CAST(l.h_to_2 AS time) END AS Tot2,
       CAST(CASE WHEN ISNULL(l.transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt, ISNULL(l.transfer_type, 0) AS NaarSoort, LTRIM(RTRIM(ISNULL(CAST(l.transfer_id AS nvarchar(30)), N''))) AS NaarNummer, LTRIM(RTRIM(ISNULL(l.estimate_id, N''))) AS VanOfferte
FROM TALTENIX.workdoc_labor AS l
LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
LEFT JOIN TALTENIX.labor AS a ON a.id = l.labor_id
WHERE l.workdoc_id = @nummer ORDER BY l.[date], l.seq_nr;
SELECT employee_id FROM TALTENIX.workdoc_employee WHERE workdoc_id = @nummer ORDER BY ISNULL(seq_nr, 0), id_identity;"

        ' One connection serves both the batch and the three text lookups below.
        Using verb As SqlConnection = Await _db.OpenAsync()

            ' Declared outside the reader's Using so the filled header is still available after
            ' the reader is disposed.
            Dim hoofd As KopRij

            ' The single nummer property binds @nummer in all four SELECTs.
            Using resultaat As SqlMapper.GridReader =
                    Await verb.QueryMultipleAsync(sql, New With {.nummer = nummer})

                ' Only the first header row is used. Any further rows with the same id are
                ' ignored.
                hoofd = (Await resultaat.ReadAsync(Of KopRij)).FirstOrDefault
                ' Returning here leaves the line and employee sets unread. Both Using blocks still
                ' dispose the reader and the connection.
                If hoofd Is Nothing Then Return Nothing

                ' The postcode is cleaned with the Landcode resolved by the country join. After
                ' that, material lines are read, ordered by seq_nr. Prijsbepalingen then reads
                ' through _db rather than this grid, so it does not consume a result set. Labour
                ' lines, ordered by date then seq_nr, are appended after the material lines.
                ' Employee ids pass through Distinct, so an id linked twice appears once.
                hoofd.Postcode = RelatieHulp.PostcodeZonderLand(hoofd.Postcode, hoofd.Landcode)
                ' --- lijnen ---
                hoofd.Lijnen = (Await resultaat.ReadAsync(Of DocumentLijn)).ToList

                ' --- prijsbepaling ---
                hoofd.Prijsbepaling = Await Prijsbepalingen.LeesApartAsync(
                    _db, "workdoc", "id = @nummer", New With {.nummer = nummer})

                ' --- arbeidlijnen erbij ---
                hoofd.Lijnen.AddRange(Await resultaat.ReadAsync(Of DocumentLijn))

                ' --- ondertekenaars ---
                hoofd.Werknemers = (Await resultaat.ReadAsync(Of Integer)).Distinct.ToList

            End Using

            ' These lookups run after the GridReader is disposed, so the connection has no open
            ' reader when further commands go through it. Each text id falls back to 0 in the
            ' query when the column is NULL.
            hoofd.Opmerking1 = Await Teksten.LeesAsync(verb, hoofd.WerkTxt)
            ' Same lookup for the remark text, keyed by the remark column's id.
            hoofd.Opmerking2 = Await Teksten.LeesAsync(verb, hoofd.OpmerkingTxt)
            ' Same lookup for the internal remark, kept apart from the two remarks above.
            hoofd.InterneOpmerking = Await Teksten.LeesAsync(verb, hoofd.InternTxt)

            ' Van and Tot come straight from appointment_time and appointment_time_to without
            ' ISNULL, so Uur can receive an empty value.
            hoofd.AfspraakVan = Uur(hoofd.Van)
            hoofd.AfspraakTot = Uur(hoofd.Tot)

            ' The header object carries the lines, price determination, employees and texts, all
            ' filled on the same instance.
            Return hoofd

        End Using

    End Function


End Class

End Namespace
