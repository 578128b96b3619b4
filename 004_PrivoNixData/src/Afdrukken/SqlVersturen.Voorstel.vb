' Builds the prefilled email for one document, given its kind and number. Price requests are
' handed to PrijsaanvraagVoorstelAsync. Every other kind reads one header row from the table that
' matches its kind into a DocRij, and a separate estimate query is used for external quotes. On
' one open connection, that row then drives the lookups for the invoicing company, the payment
' term, the recipient address, the template and the attachment. The result is a MailBericht whose
' subject and body have the row's fields filled in.
Imports System.Net.Http.Headers
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Afdrukken
Imports PrivoNix.Bdd
Imports PrivoNix.Documenten
Imports Dapper

Namespace Afdrukken

    Partial Public Class SqlVersturen
        Implements IVersturen

        Public Async Function VoorstelAsync(soort As DocumentSoort, nummer As String) As Task(Of MailBericht) Implements IVersturen.VoorstelAsync

            ' Price requests return here, so none of the table selection below applies to them.
            If soort = DocumentSoort.prijsaanvraag Then Return Await PrijsaanvraagVoorstelAsync(nummer)

            Dim factuurAchtig = soort = DocumentSoort.factuur OrElse soort = DocumentSoort.ontvangen_factuur
            Dim werkdocument = soort = DocumentSoort.werkdocument
            Dim offerteAchtig = soort = DocumentSoort.Verkoopofferte
            Dim orderAchtig = soort = DocumentSoort.order
            Dim ordercustomerAchtig = soort = DocumentSoort.ordercustomer OrElse soort = DocumentSoort.orderFactuur
            ' Picks the table from the kind; any kind not named falls through to "delivery". For
            ' example, ordercustomer and orderFactuur both read order_customer.
            Dim tabel = If(factuurAchtig, "invoice", If(werkdocument, "workdoc", If(offerteAchtig, "sales_estimate", If(orderAchtig, "[order]", If(ordercustomerAchtig, "order_customer", "delivery")))))
            TabelVan(soort)
            ' Only received invoices use type 2. The filter "AND type = @type" is added only for
            ' invoice-like kinds, which share the invoice table.
            Dim type = If(soort = DocumentSoort.ontvangen_factuur, 2, 1)
            ' Columns are aliased to DocRij's property names and NULLs become empty strings or 0.
            ' A stored language of 0 is read as 1. For quotes, the excl amount is summed from
            ' sales_estimate_line as quantity times unit price.
            Dim sqlDoc = $"
SELECT id, {If(factuurAchtig, "type", "1")} AS type, ISNULL(name, N'') AS naam, ISNULL(relation_id, 0) AS relatie, ISNULL(NULLIF(language, 0), 1) AS taal,
       ISNULL(contact_name, N'') AS contact, ISNULL(contact_email, N'') AS contact_email, [date] AS datum, date_expiration AS verval,
       {If(factuurAchtig, "ISNULL(OGM, N'')", "N''")} AS ogm, ISNULL({If(werkdocument OrElse orderAchtig, "total_price", If(offerteAchtig, "(SELECT SUM(quantity * unit_price) FROM TALTENIX.sales_estimate_line WHERE invoice_id = id)", "total_price_vat_excl"))}, 0) AS excl, ISNULL(total_price, 0) AS incl,
       ISNULL(ref, N'') AS ref, ISNULL(ref_cust, N'') AS ref_cust, ISNULL(project_id, N'') AS project_id, ISNULL(project_name, N'') AS project_name,
       ISNULL(payment_term, N'') AS termijn, ISNULL(street, N'') AS straat, ISNULL(zipcode, N'') AS postcode, ISNULL(city, N'') AS gemeente,
       ISNULL(tel, N'') AS tel, ISNULL(vat, N'') AS btw, {If(werkdocument, "N'' AS opm1, N'' AS opm2", "ISNULL(remark1, N'') AS opm1, ISNULL(remark2, N'') AS opm2")},
       ISNULL(resource_1, N'') AS res1, ISNULL(resource_2, N'') AS res2, ISNULL(relation_ref, N'') AS relref
FROM TALTENIX.{tabel} WHERE id = @nummer{If(factuurAchtig, " AND type = @type", "")}"

            ' External quotes replace the whole query. Incl is derived from total_price and the
            ' percentage of the joined VAT code, and a missing code counts as 0%. The project name
            ' comes from the project table.
            If soort = DocumentSoort.offerte_extern Then
                sqlDoc = $"
SELECT e.id, 1 AS type, ISNULL(e.name, N'') AS naam, ISNULL(e.relation_id, 0) AS relatie, ISNULL(NULLIF(e.language, 0), 1) AS taal,
       ISNULL(e.contact_name, N'') AS contact, ISNULL(e.contact_email, N'') AS contact_email, e.[date] AS datum, e.date_expiration AS verval,
       N'' AS ogm, ISNULL(e.total_price, 0) AS excl, ISNULL(e.total_price, 0) * (1 + ISNULL(v.percentage, 0) / 100) AS incl,
       ISNULL(e.ref, N'') AS ref, ISNULL(e.ref_cust, N'') AS ref_cust, ISNULL(e.project_id, N'') AS project_id, ISNULL((SELECT p.descr FROM TALTENIX.project AS p WHERE p.id = e.project_id), N'') AS project_name,
       N'' AS termijn, ISNULL(e.street, N'') AS straat, ISNULL(e.zipcode, N'') AS postcode, ISNULL(e.city, N'') AS gemeente,
       ISNULL(e.tel, N'') AS tel, ISNULL(e.vat, N'') AS btw, ISNULL(e.remark1, N'') AS opm1, ISNULL(e.remark2, N'') AS opm2,
       ISNULL(e.resource_1, N'') AS res1, ISNULL(e.resource_2, N'') AS res2, ISNULL(e.relation_ref, N'') AS relref
FROM TALTENIX.estimate AS e LEFT JOIN {_db.Sys}vat_code AS v ON v.id = e.vat_code WHERE e.id = @nummer"

            End If

            Using verb As SqlConnection = Await _db.OpenAsync()
                ' QuerySingleOrDefaultAsync yields Nothing when no row matches, and the method
                ' then returns Nothing instead of a message.
                Dim rij = Await verb.QuerySingleOrDefaultAsync(Of DocRij)(sqlDoc, New With {.nummer = nummer, .type = type})

                If rij Is Nothing Then Return Nothing
                rij.taal = Documenttaal.OfNederlands(rij.taal)

                ' Extra is replaced here, so the invoicing company entry must be added after this
                ' step or it would be lost.
                If soort = DocumentSoort.offerte_extern Then rij.Extra = Await OfferteveldenAsync(verb, nummer, rij.taal)

                Dim facturatiebedrijf = Await FacturatiebedrijfAsync(verb, soort, nummer, type, rij.project_id)
                rij.Extra.Add(("@INVOICECOMPANY", facturatiebedrijf.Item2))

                ' The company id is kept only when it is positive and several companies exist.
                ' Otherwise 0 is used, which also skips the sender lookup further down.
                Dim bedrijf = If(facturatiebedrijf.Item1 > 0 AndAlso Await MeerdereBedrijvenAsync(verb), facturatiebedrijf.Item1, 0)
                Dim taal = rij.taal
                rij.termijn = Await BetalingstermijnInTaalAsync(verb, _db.Sys, rij.termijn, taal)

                ' Fallback order for the recipient. First the document's own contact email, then
                ' the first non-empty email of the relation contact with the same name, then the
                ' relation's main email. Scalar queries that find nothing give Nothing, so the
                ' result is reset to "".
                Dim contactemail = rij.contact_email.Trim()
                If contactemail = "" AndAlso rij.relatie <> 0 AndAlso rij.contact <> "" Then
                    contactemail = Await verb.ExecuteScalarAsync(Of String)("SELECT TOP (1) email FROM TALTENIX.relation_contact WHERE relation_id = @relatie AND name = @contact AND ISNULL(email, N'') <> N''", New With {.relatie = rij.relatie, .contact = rij.contact})
                    If contactemail Is Nothing Then contactemail = ""
                End If

                If contactemail = "" AndAlso rij.relatie <> 0 Then
                    contactemail = Await verb.ExecuteScalarAsync(Of String)("SELECT email FROM TALTENIX.relation WHERE id = @relatie", New With {.relatie = rij.relatie})
                    If contactemail Is Nothing Then contactemail = ""
                End If

                ' For deliveries, the carrier's email overrides whatever was found above, even
                ' when it is empty.
                If soort = DocumentSoort.levering Then contactemail = If(Await verb.ExecuteScalarAsync(Of String)("SELECT r.email FROM TALTENIX.delivery AS d INNER JOIN TALTENIX.relation AS r ON r.id = d.carrier_id WHERE d.id = @nummer", New With {nummer}), "").Trim()

                Dim sjabloon = Await SjabloonInTaalAsync(verb, soort, taal, bedrijf)
                Dim standaard = Standaardmail(soort, taal)

                ' The built-in default mail is used only when the template body is blank and a
                ' default exists. The template subject is overwritten only when it is also blank.
                If standaard.Item2 <> "" AndAlso String.IsNullOrWhiteSpace(sjabloon.Item1.Html) Then
                    sjabloon.Item1.Html = standaard.Item2
                    If sjabloon.Item1.Onderwerp.Trim() = "" Then sjabloon.Item1.Onderwerp = standaard.Item1
                End If

                Dim pdfBijlage = Await TaltenixInstellingAsync(verb, soort, "Attachment", taal)
                Dim titel = TaltenixTitel(soort, taal)
                Dim b = New MailBericht With {.Aan = contactemail, .Cc = sjabloon.Item1.Cc, .Bcc = sjabloon.Item1.Bcc}
                ' An empty template subject becomes "{titel} {id}". Both the subject and the body
                ' go through Velden with the same row; only the last argument differs.
                b.Onderwerp = Velden(If(sjabloon.Item1.Onderwerp.Trim() = "", $"{titel} {rij.id}", sjabloon.Item1.Onderwerp.Trim()), rij, False)
                b.Html = Velden(sjabloon.Item1.Html, rij, True)
                b.Bestandsnaam = Bestandsnaam($"{rij.id}-{titel}-{rij.naam}")
                b.Taal = taal
                b.TaalMelding = sjabloon.Item2
                b.Bedrijf = bedrijf
                ' The attachment setting may hold environment variables, for example
                ' %USERPROFILE%, and they are expanded before the path is stored.
                If pdfBijlage <> "" Then b.ExtraBijlagen.Add(Environment.ExpandEnvironmentVariables(pdfBijlage))
                If bedrijf > 0 Then
                    b.Afzender = Await AfzenderAsync(verb, bedrijf)
                    ' The explanation names the invoicing company by its name, or by its number
                    ' when the name is empty.
                    If b.Afzender <> "" Then b.AfzenderUitleg = $"facturatiebedrijf {If(facturatiebedrijf.Item2 = "", bedrijf.ToString(), facturatiebedrijf.Item2)}"
                End If

                Return b
            End Using
        End Function

    End Class
End Namespace
