' Reads maintenance contracts from the database and builds blank ones for data entry. HaalAsync
' opens one connection and reads the header row with KopSelect. It copies that row onto an
' Onderhoudscontract. It then loads the linked texts, invoices, services and components over the
' same connection before the connection is disposed. NieuwAsync only reaches the database when a
' relation is given, and passes the record to VulKlantAsync to fill in the customer.
Imports PrivoNix.Contact
Imports PrivoNix.Dossier
Imports PrivoNix.Filters
Imports PrivoNix.Lijsten
Imports PrivoNix.Onderhoud
Imports PrivoNix.Openstaande
Imports PrivoNix.Relatie
Imports Dapper

Namespace Onderhoud
Partial Public Class SqlOnderhoud
    Implements IWeergavebron, IOnderhoud

    Public Async Function HaalAsync(id As String) As Task(Of Onderhoudscontract) Implements IOnderhoud.HaalAsync
        ' The connection stays open for the whole method, because the text lookups and the three
        ' child queries below all reuse db.
        Using db = Await _db.OpenAsync
            Dim kop = Await db.QuerySingleOrDefaultAsync(Of KopRij)(KopSelect, New With {.id = id})
            ' When no header row matches the id, the caller gets Nothing instead of an empty
            ' contract.
            If kop Is Nothing Then Return Nothing
            Dim record As New Onderhoudscontract With {
                .Id = kop.id,
                .IdCloud = kop.id_cloud,
                .Type = kop.contract_type
                }
            ' Kinds outside 1 to 4 are coerced to 4. For example, 0 or 7 becomes 4, while 2 stays
            ' 2.
            record.Soort = If(kop.contract_kind >= 1 AndAlso kop.contract_kind <= 4, kop.contract_kind, 4)
            record.Status = kop.status
            record.ProjectId = kop.prj_id
            record.DossierId = kop.dossier_id
            record.RelatieId = kop.rel_id
            record.Klantnummer = kop.rel_ref
            record.Naam = kop.rel_name
            record.Straat = kop.rel_street
            record.Postcode = kop.rel_zipcode
            record.Gemeente = kop.rel_city
            record.Land = kop.rel_country
            record.Telefoon = kop.rel_tel
            record.Taal = kop.rel_language
            record.Btw = kop.vat
            record.BtwCode = kop.vat_code
            record.BtwType = kop.vat_type
            record.LeveringsadresVolgnr = kop.prj_address_seq_nr
            record.ContactNaam = kop.contact_name
            record.ContactEmail = kop.contact_email
            record.ContactGsm = kop.contact_mobile
            ' When EchteDatum yields Nothing, the binary If substitutes today's date, so Datum is
            ' always set.
            record.Datum = If(EchteDatum(kop.date), Today)
            record.StartUitvoering = If(EchteDatum(kop.date_start), Today)
            record.Duurtijd = kop.duration
            record.BeurtenPerJaar = kop.times_a_year
            record.Route = kop.route
            record.Afstand = kop.distance
            record.StartFacturatie = If(EchteDatum(kop.date_invoice), Today)
            record.FacturenPerJaar = kop.invoices
            record.Bedrag = kop.invoice_amount
            record.FactuurOmschrijving = kop.invoice_descr
            record.Eenheid = kop.unit
            record.Rekening = kop.account
            record.MetContractnummer = kop.fl_contractid
            record.MetDatum = kop.fl_contractdate
            record.MetPeriode = kop.fl_period
            record.Indexeren = kop.fl_index
            record.Actief = kop.fl_active
            record.Geblokkeerd = kop.fl_blocked
            record.Statistiek = kop.fl_statistic
            ' Unlike the dates above, a cancellation date gets no fallback to Today, so it keeps
            ' whatever EchteDatum returns.
            record.Opgezegd = EchteDatum(kop.date_canceled)
            record.RedenOpzegging = kop.cancel_reason
            record.Medewerker1 = kop.resource_1
            record.Medewerker2 = kop.resource_2
            record.AangemaaktDoor = kop.user_crea
            record.GewijzigdOp = kop.ts_modif
            ' A reference of 0 or less means no linked text, so the field becomes an empty string
            ' and no extra query runs.
            record.Installatie = If(kop.memo > 0, Await Teksten.LeesAsync(db, kop.memo), "")
            record.Omschrijving = If(kop.workdescr > 0, Await Teksten.LeesAsync(db, kop.workdescr), "")
            record.Projectadres = If(kop.prj_address > 0, Await Teksten.LeesAsync(db, kop.prj_address), "")
            ' ISNULL and CAST turn missing amounts and flags into 0 or False, and missing invoice
            ' numbers into empty strings, so the mapped objects never receive NULL for these
            ' columns.
            record.Facturen = (Await db.QueryAsync(Of OnderhoudFactuur)("
SELECT contract_id AS ContractId, [date] AS Datum, ISNULL(total_price_vat_excl, 0) AS Bedrag, CAST(ISNULL(fl_transfered, 0) AS bit) AS Gefactureerd,
       ISNULL(transfer_id, N'') AS Factuur
FROM TALTENIX.maintenance_invoices WHERE contract_id = @id ORDER BY [date]", New With {.id = id})).ToList
            ' The LEFT JOIN keeps services that have no work order. Afgewerkt then comes out as
            ' False, and Werkbon as an empty string.
            record.Beurten = (Await db.QueryAsync(Of OnderhoudBeurt)("
SELECT s.[date] AS Datum, ISNULL(s.workdoc_id, N'') AS Werkbon, CAST(ISNULL(w.fl_finished, 0) AS bit) AS Afgewerkt
FROM TALTENIX.maintenance_services AS s LEFT JOIN TALTENIX.workdoc AS w ON w.id = s.workdoc_id
WHERE s.contract_id = @id ORDER BY s.[date]", New With {.id = id})).ToList
            ' Rows without ordernr sort as 0, so they come first. Ties are ordered by seqnr.
            ' Missing VAT code and type default to 5 and 2.
            record.Componenten = (Await db.QueryAsync(Of OnderhoudComponent)("
SELECT seqnr AS Volgnr, element_id AS ElementId, LTRIM(RTRIM(ISNULL(call_id_element, N''))) AS ElementCode, ISNULL(descr_element, N'') AS ElementOmschrijving,
       child_id AS ChildId, type AS Type, LTRIM(RTRIM(ISNULL(call_id_child, N''))) AS Code, ISNULL(descr_child, N'') AS Omschrijving,
       ISNULL(ordernr, 0) AS Volgorde, ISNULL(quantity, 0) AS Aantal, ISNULL(costprice, 0) AS Kostprijs, ISNULL(salesprice, 0) AS Verkoopprijs,
       ISNULL(vat_code, 5) AS BtwCode, ISNULL(vat_type, 2) AS BtwType, date_purchase AS Aankoopdatum, date_check AS Nazicht, replace_date AS VervangenOp,
       ISNULL(replace_frequency, 0) AS Frequentie, ISNULL(replace_buffer, 0) AS Buffer, ISNULL(guarantee, 0) AS Garantie,
       ISNULL(serial_number, N'') AS Serienummer, ISNULL(identification, N'') AS Erkenningsnummer, ISNULL(remark, N'') AS Opmerking,
       CAST(ISNULL(workdoc, 0) AS bit) AS Werkbon, CAST(ISNULL(fl_component, 0) AS bit) AS Wisselstuk
FROM TALTENIX.maintenance_content WHERE contract_id = @id ORDER BY ISNULL(ordernr, 0), seqnr", New With {.id = id})).ToList

            ' This loop keeps the loaded ElementId, ChildId and Type in the Oud fields, so they
            ' stay available after the editable fields change. It also passes the three component
            ' dates through EchteDatum.
            For Each c In record.Componenten
                c.OudElementId = c.ElementId
                c.OudChildId = c.ChildId
                c.OudType = c.Type
                c.Aankoopdatum = EchteDatum(c.Aankoopdatum)
                c.Nazicht = EchteDatum(c.Nazicht)
                c.VervangenOp = EchteDatum(c.VervangenOp)
            Next
            Return record
        End Using
    End Function

    Public Async Function NieuwAsync(relatieId As Integer) As Task(Of Onderhoudscontract) Implements IOnderhoud.NieuwAsync
        ' The first employee defaults to GebruikerNaam. When that is empty, it uses the user
        ' reported by _db.
        Dim record = New Onderhoudscontract With {.Medewerker1 = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker)}

        ' A relatieId of 0 returns the bare record without opening a connection.
        If relatieId <> 0 Then
            Using db = Await _db.OpenAsync
                Await VulKlantAsync(db, Nothing, record, relatieId)
            End Using
        End If

        Return record
    End Function
End Class
End Namespace
