' Loads delivery notes and a customer's delivery addresses from the TALTENIX tables using Dapper
' over connections opened by _db. HaalAsync runs one two-statement batch, with the header first
' and then the lines. It reads the header before the lines, and if the header is missing it
' returns early without reading the lines. It then adds the price determination through a separate
' call. AfleveradressenAsync merges the relation's own address with its active extra delivery
' addresses into one ordered list.
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

   Partial Public Class SqlLeveringsbonnen
      Implements ILeveringsbonnen, IWeergavebron

      ''' <summary>
      ''' Haalt een leveringsbon volledig op (kop + lijnen + prijsbepaling), of Nothing indien niet gevonden.
      ''' </summary>
      Public Async Function HaalAsync(nummer As String) As Task(Of Leveringsbon) Implements ILeveringsbonnen.HaalAsync

         Dim sql As String
         ' The {0} placeholder puts _db.Sys in front of the code table name. The country lookup
         ' uses code 9, and a null or 0 country falls back to value 1, as language and vat_type
         ' also do. HeeftBoekingen becomes 1 when any line has stock 1 or 2 or a non-zero
         ' transfer_type.
         sql = String.Format("
SELECT d.id AS Nummer, CAST(d.[date] AS date) AS Datum, ISNULL(d.relation_id, 0) AS RelatieId, ISNULL(d.relation_ref, N'') AS Klantnummer,
       ISNULL(d.name, N'') AS Naam, ISNULL(d.street, N'') AS Straat, ISNULL(d.zipcode, N'') AS Postcode, ISNULL(d.city, N'') AS Gemeente,
       ISNULL(d.vat, N'') AS Btw, ISNULL(d.project_address_seq_nr, 0) AS LeveringsadresVolgnr, ISNULL(d.contact_name, N'') AS Contactpersoon, 
       -- Het adres waarnaar versturen gaat (zelfde volgorde als SqlVersturen.VoorstelAsync): document, contactpersoon, relatie.
       COALESCE(NULLIF(d.contact_email, N''), (SELECT TOP (1) NULLIF(c.email, N'') FROM TALTENIX.relation_contact AS c WHERE c.relation_id = d.relation_id AND c.name = d.contact_name AND ISNULL(c.email, N'') <> N''),
                (SELECT NULLIF(r.email, N'') FROM TALTENIX.relation AS r WHERE r.id = d.relation_id), N'') AS Email,
       ISNULL(d.ref_cust, N'') AS ReferentieKlant, ISNULL(d.remark1, N'') AS Opmerking1, ISNULL(d.remark2, N'') AS Opmerking2,
       ISNULL(d.status, 0) AS Status, CAST(ISNULL(d.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(d.fl_cancelled, 0) AS bit) AS IsGeannuleerd,
       CAST(ISNULL(d.fl_transfered, 0) AS bit) AS IsDoorgeboekt, ISNULL(d.customer_discount, 0) AS KlantkortingPct,
       CAST(ISNULL(d.fl_returnmentDoc, 0) AS bit) AS IsTerugname, ISNULL(d.returning_costs, 0) AS TerugnameKosten, ISNULL(d.carrier_id, 0) AS TransporteurId,
       ISNULL(NULLIF(d.language, 0), 1) AS Taal, ISNULL(NULLIF(d.vat_type, 0), 1) AS BtwType,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.delivery_line AS b WHERE b.invoice_id = d.id AND (ISNULL(b.stock, 0) IN (1, 2) OR ISNULL(b.transfer_type, 0) <> 0)) THEN 1 ELSE 0 END AS bit) AS HeeftBoekingen,
       ISNULL(d.total_price_vat_excl, 0) AS TotaalExcl, ISNULL(d.total_price, 0) AS TotaalIncl,
       CAST(ISNULL(d.fl_active, 1) AS bit) AS IsActief,
       d.ts_modif AS GewijzigdOp, ISNULL(d.user_modif, N'') AS GewijzigdDoor, ISNULL(d.user_crea, N'') AS AangemaaktDoor,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.delivery AS d
LEFT JOIN {0}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(d.country, 0), 1)
WHERE d.id = @nummer;
SELECT seq_nr AS Volgnr, ISNULL(art_id, 0) AS ArtikelId, ISNULL(art_type, 0) AS ArtikelType,
       COALESCE(NULLIF(call_id, N''), NULLIF(ref, N''), N'') AS Artikelcode, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid, ISNULL(unit_price, 0) AS Eenheidsprijs, ISNULL(price_type, 0) AS Prijstype, ISNULL(reduction_group, 0) AS Kortingsgroep, ISNULL(reduction, 0) AS Korting, ISNULL(st_sales_price, 0) AS Standaardprijs,
       ISNULL(catalog_price, 0) AS Catalogusprijs, ISNULL(costprice, 0) AS Kostprijs,
       ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0) AS Bijdragen, ISNULL(vat_code, 0) AS BtwCode,
       ISNULL(vat_type, 0) AS BtwType,
       ISNULL(recupel_excl, 0) AS Recupel, ISNULL(auvibel, 0) AS Auvibel, ISNULL(bebat, 0) AS Bebat, LTRIM(RTRIM(ISNULL(account, N''))) AS Rekening, ISNULL(project_stage, 0) AS Fase, CAST(1 AS bit) AS MetDetail,
       ISNULL(lotnumber, N'') AS Lotnummer, ISNULL(serialnumber, N'') AS Serienummer,
       CAST(CASE WHEN ISNULL(transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt, ISNULL(transfer_type, 0) AS NaarSoort, LTRIM(RTRIM(ISNULL(CAST(transfer_id AS nvarchar(30)), N''))) AS NaarNummer, LTRIM(RTRIM(ISNULL(estimate_id, N''))) AS VanOfferte,
       CAST(CASE WHEN ISNULL(stock, 0) IN (1, 2) THEN 1 ELSE 0 END AS bit) AS IsAfgeboekt
FROM TALTENIX.delivery_line WHERE invoice_id = @nummer ORDER BY seq_nr;", _db.Sys)

         ' The connection stays open for the whole grid read, because both result sets come from
         ' the one batch.
         Using cn As SqlConnection = Await _db.OpenAsync
            ' The anonymous object supplies @nummer, which both statements in the batch use.
            Using meerdere As SqlMapper.GridReader = Await cn.QueryMultipleAsync(sql, New With {nummer})

               ' FirstOrDefault turns an empty first result set into Nothing, so an unknown number
               ' produces no exception.
               Dim kop As DeliveryNoteHeaderRow = (Await meerdere.ReadAsync(Of DeliveryNoteHeaderRow)).FirstOrDefault
               ' Returning here leaves the line result set unread, and disposing the grid discards
               ' it.
               If kop Is Nothing Then Return Nothing
               ' The postcode is rewritten with the country description (Landcode) from the LEFT
               ' JOIN. If no code row matches, that description is an empty string.
               kop.Postcode = PrivoNix.Data.Relaties.RelatieHulp.PostcodeZonderLand(kop.Postcode, kop.Landcode)
               ' This second ReadAsync has to follow the header read, because GridReader yields
               ' result sets in batch order. The lines arrive sorted by seq_nr.
               kop.Lijnen = (Await meerdere.ReadAsync(Of DocumentLijn)).ToList
               ' The price determination comes from a separate query on the delivery table. It
               ' receives _db and not cn, together with the same filter and parameter as the
               ' header.
               kop.Prijsbepaling = Await PrivoNix.Data.Documenten.Prijsbepalingen.LeesApartAsync(_db, "delivery", "id = @nummer", New With {nummer})
               Return kop
            End Using
         End Using

      End Function

      ''' <summary>
      ''' Haalt afleveradressen op: adres van de klant op de relatiekaart (volgnummer 0) en de actieve
      ''' extra afleveradressen (relation_delivery) van de relatie. Het adres wordt
      ''' op de leveringsbon opgebouwd uit straat, postcode en gemeente.
      ''' </summary>
      Public Async Function AfleveradressenAsync(relatieId As Integer) As Task(Of List(Of Afleveradres)) Implements ILeveringsbonnen.AfleveradressenAsync
         ' The customer's own address is row 0 and is prefixed "Adres van de klant: ", while extra
         ' addresses show the name, a dash, then street and city. Only extra addresses with a
         ' non-null, non-zero fl_active are included. ORDER BY 1 sorts on Volgnr. For example,
         ' active seq_nr 2 and 1 plus an inactive 3 yield 0, 1, 2. An unknown relatieId yields no
         ' row 0.
         Dim sql As String = "
SELECT 0 AS Volgnr, N'Adres van de klant: ' + ISNULL(street, N'') + N', ' + ISNULL(city, N'') AS Tekst,
       ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode, ISNULL(city, N'') AS Gemeente
FROM TALTENIX.relation WHERE id = @relatieId
UNION ALL
SELECT seq_nr, ISNULL(name, N'') + N' — ' + ISNULL(street, N'') + N', ' + ISNULL(city, N''),
       ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(city, N'')
FROM TALTENIX.relation_delivery WHERE relation_id = @relatieId AND ISNULL(fl_active, 0) <> 0
ORDER BY 1"

         Using cn As SqlConnection = Await _db.OpenAsync
            ' ToList materialises the rows before the connection is disposed.
            Return (Await cn.QueryAsync(Of Afleveradres)(sql, New With {relatieId})).ToList
         End Using
      End Function

   End Class

End Namespace
