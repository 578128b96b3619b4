' Loads order confirmation data and its choice lists from SQL Server through Dapper. Each function
' sends one batch of two SELECT statements with QueryMultipleAsync and reads the result sets in
' the order they appear in the batch. HaalAsync maps the header row, normalises its postcode,
' attaches the lines, loads pricing with a separate call and then passes the lines to
' AanvullingAsync before returning the header.
Imports PrivoNix.Data.Relaties
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Relaties

Namespace Documenten

    Partial Public Class SqlOrderbevestigingen
        Implements IOrderbevestigingen, IWeergavebron

        Public Async Function KeuzelijstenAsync() As Task(Of LeveringsbonKeuzelijsten) Implements IOrderbevestigingen.KeuzelijstenAsync

            ' Statuses come from code 51, and rows with a null or empty description are dropped.
            ' VAT codes without a percentage are returned with 0.
            Dim sql As String = $"
SELECT value AS Waarde, descr_l1 AS Tekst FROM {_db.Sys}code WHERE code = 51 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT id AS Code, ISNULL(percentage, 0) AS Percentage FROM {_db.Sys}vat_code ORDER BY id;"

            Dim resultaat As New LeveringsbonKeuzelijsten()

            'Sql uitvoeren
            Using cn = Await _db.OpenAsync
                ' ReadAsync consumes result sets in sequence, so the first read must map the
                ' status query and the second the VAT query. Swapping them would map the wrong
                ' columns.
                Using result = Await Dapper.SqlMapper.QueryMultipleAsync(cn, sql)
                    resultaat.Statussen = (Await result.ReadAsync(Of Keuze)).ToList
                    resultaat.BtwCodes = (Await result.ReadAsync(Of BtwCode)).ToList
                End Using
            End Using

            Return resultaat

        End Function

        Public Async Function HaalAsync(ByVal nummer As String) As Task(Of Orderbevestiging) Implements IOrderbevestigingen.HaalAsync

            ' The header row only comes back when the column named by Vlag is nonzero. Email falls
            ' back to the relation's email when the contact email is empty. A language, VAT type
            ' or country of 0 or null becomes 1. IsDoorgeboekt is true as soon as any line has a
            ' nonzero transfer_type. The lines query has no flag filter and relies on the header
            ' check in code.
            Dim sql As String = $"
SELECT o.id AS Nummer, CAST(o.[date] AS date) AS Datum, CAST(o.delivery_date AS date) AS Leverdatum, ISNULL(o.relation_id, 0) AS RelatieId,
       ISNULL(o.relation_ref, N'') AS Klantnummer, ISNULL(o.name, N'') AS Naam, ISNULL(o.street, N'') AS Straat, ISNULL(o.zipcode, N'') AS Postcode,
       ISNULL(o.city, N'') AS Gemeente, ISNULL(o.vat, N'') AS Btw, ISNULL(o.project_address_seq_nr, 0) AS LeveringsadresVolgnr,
       ISNULL(o.contact_name, N'') AS Contactpersoon,
       COALESCE(NULLIF(o.contact_email, N''), (SELECT NULLIF(r.email, N'') FROM TALTENIX.relation AS r WHERE r.id = o.relation_id), N'') AS Email,
       ISNULL(o.ref_cust, N'') AS ReferentieKlant, ISNULL(o.ref, N'') AS Referentie, ISNULL(o.remark1, N'') AS Opmerking1, ISNULL(o.remark2, N'') AS Opmerking2,
       ISNULL(o.state, 0) AS Status, CAST(ISNULL(o.fl_finished, 0) AS bit) AS IsAfgewerkt, CAST(ISNULL(o.fl_cancelled, 0) AS bit) AS IsGeannuleerd,
       ISNULL(o.customer_discount, 0) AS KlantkortingPct, ISNULL(o.project_id, N'') AS ProjectId, ISNULL(o.project_name, N'') AS ProjectNaam, ISNULL(o.dossier_id, N'') AS DossierId,
       CAST(CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.order_line_customer AS l WHERE l.invoice_id = o.id AND ISNULL(l.transfer_type, 0) <> 0) THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt,
       CAST(ISNULL(o.fl_jobpreparation, 0) AS bit) AS IsWerkvoorbereiding, ISNULL(NULLIF(o.language, 0), 1) AS Taal, ISNULL(NULLIF(o.vat_type, 0), 1) AS BtwType,
       ISNULL(o.total_price_vat_excl, 0) AS TotaalExcl, ISNULL(o.total_price, 0) AS TotaalIncl,
       CAST(ISNULL(o.fl_active, 1) AS bit) AS IsActief,
       o.ts_modif AS GewijzigdOp, ISNULL(o.user_modif, N'') AS GewijzigdDoor, ISNULL(o.user_crea, N'') AS AangemaaktDoor,
       ISNULL(lc.descr_l1, N'') AS Landcode
FROM TALTENIX.order_customer AS o
LEFT JOIN {_db.Sys}code AS lc ON lc.code = 9 AND lc.value = ISNULL(NULLIF(o.country, 0), 1)
WHERE o.id = @nummer AND ISNULL(o.{ Me.Vlag }, 0) <> 0;
SELECT seq_nr AS Volgnr, ISNULL(art_id, 0) AS ArtikelId, ISNULL(art_type, 0) AS ArtikelType,
       ISNULL(call_id, N'') AS Artikelcode, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid, ISNULL(unit_price, 0) AS Eenheidsprijs, ISNULL(price_type, 0) AS Prijstype, ISNULL(reduction_group, 0) AS Kortingsgroep,
       ISNULL(reduction, 0) AS Korting, ISNULL(st_sales_price, 0) AS Standaardprijs, ISNULL(catalog_price, 0) AS Catalogusprijs, ISNULL(costprice, 0) AS Kostprijs,
       ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0) AS Bijdragen, ISNULL(vat_code, 0) AS BtwCode,
       ISNULL(vat_type, 0) AS BtwType,
       ISNULL(recupel_excl, 0) AS Recupel, ISNULL(auvibel, 0) AS Auvibel, ISNULL(bebat, 0) AS Bebat, LTRIM(RTRIM(ISNULL(account, N''))) AS Rekening, ISNULL(project_stage, 0) AS Fase, CAST(1 AS bit) AS MetDetail,
       CAST(CASE WHEN ISNULL(transfer_type, 0) <> 0 THEN 1 ELSE 0 END AS bit) AS IsDoorgeboekt, ISNULL(transfer_type, 0) AS NaarSoort, LTRIM(RTRIM(ISNULL(CAST(transfer_id AS nvarchar(30)), N''))) AS NaarNummer
FROM TALTENIX.order_line_customer WHERE invoice_id = @nummer ORDER BY seq_nr;"

            'Sql uitvoeren
            Using cn = Await _db.OpenAsync
                ' The anonymous object binds @nummer for both statements in the batch.
                Using result = Await Dapper.SqlMapper.QueryMultipleAsync(cn, sql, New With {nummer})

                    Dim kop As KopRij = (Await result.ReadAsync(Of KopRij)).FirstOrDefault
                    ' When no header matches, Nothing is returned without reading the lines result
                    ' set, even if lines exist for that number.
                    If kop Is Nothing Then Return Nothing
                    ' Landcode is selected in the header so that the postcode can be stripped of
                    ' its country part here.
                    kop.Postcode = RelatieHulp.PostcodeZonderLand(kop.Postcode, kop.Landcode)
                    ' Lines arrive ordered by seq_nr. For example, a line with Recupel 1, Auvibel
                    ' 0.5 and Bebat 0 has Bijdragen 1.5.
                    kop.Lijnen = (Await result.ReadAsync(Of DocumentLijn)).ToList
                    kop.Prijsbepaling = Await Prijsbepalingen.LeesApartAsync(_db, "order_customer", "id = @nummer", New With {nummer})

                    ' This runs after kop.Lijnen is assigned, so it works on the same list
                    ' instance that is returned with the header.
                    Await AanvullingAsync(nummer, kop.Lijnen)

                    Return kop
                End Using
            End Using

        End Function

    End Class

End Namespace
