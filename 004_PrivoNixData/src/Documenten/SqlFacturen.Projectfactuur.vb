' Creates project invoice headers and keeps an invoice's paid state in line with its payments, all
' on the caller's connection and transaction. BetaaldBijwerkenAsync recomputes the paid total and
' paid flag from the payments with document 0. ProjectfactuurAsync reads the project under an
' update lock and takes missing VAT and term values from the customer. It then allocates an
' invoice number, copies the site address and inserts one invoice row. It returns either a
' Projectfactuur or an error text. The lock on the project row lasts until the caller's
' transaction ends.
Imports PrivoNix.Contract
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper

Namespace Documenten
Partial Public Class SqlFacturen
        Implements IFacturen, IWeergavebron

        ''' <summary>
        ''' Example: total 100.00 with payments of 60.00 and 39.995 gives a difference of 0.005, so
        ''' the last payment by seq_nr becomes 40.00 and the invoice gets total_paid 100 and fl_paid
        ''' 1. A difference of 0.01, an overpayment beyond the tolerance, or no payments at all
        ''' leaves fl_paid 0 and total_paid equal to the raw sum (0 when there are none).
        ''' </summary>
        Friend Shared Async Function BetaaldBijwerkenAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tx As Microsoft.Data.SqlClient.SqlTransaction, nummer As String, soort As Integer) As Task
            ' Zet invoice.total_paid en invoice.fl_paid volgens de geregistreerde betalingen (document = 0).
            ' Een verschil van hoogstens 0,0051 met het factuurtotaal wordt in de laatste betaling verrekend.
            Await Dapper.SqlMapper.ExecuteAsync(conn, "
DECLARE @betaald float = ISNULL((SELECT SUM(amount) FROM TALTENIX.invoice_payment WHERE invoice_id = @nummer AND type = @soort AND document = 0), 0);
DECLARE @totaal float = ISNULL((SELECT CAST(total_price AS decimal(16, 4)) FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort), 0);
DECLARE @aantal int = (SELECT COUNT(*) FROM TALTENIX.invoice_payment WHERE invoice_id = @nummer AND type = @soort AND document = 0);
IF @aantal > 0 AND ABS(@totaal - @betaald) <= 0.0051
BEGIN
    IF @totaal - @betaald <> 0
        UPDATE TALTENIX.invoice_payment SET amount = amount + (@totaal - @betaald)
        WHERE invoice_id = @nummer AND type = @soort AND document = 0
          AND seq_nr = (SELECT MAX(seq_nr) FROM TALTENIX.invoice_payment WHERE invoice_id = @nummer AND type = @soort AND document = 0);
    UPDATE TALTENIX.invoice SET total_paid = @totaal, fl_paid = 1 WHERE id = @nummer AND type = @soort;
END
ELSE
    UPDATE TALTENIX.invoice SET total_paid = @betaald, fl_paid = 0 WHERE id = @nummer AND type = @soort;",
                New With {nummer, soort}, tx)
        End Function

        ''' <summary>Stelt een projectfactuur op uit de projectgegevens (kop, BTW-code, munt, projectnaam, dossier, werfadres, contact en termijn).</summary>
        Private Async Function ProjectfactuurAsync(conn As Microsoft.Data.SqlClient.SqlConnection, tx As Microsoft.Data.SqlClient.SqlTransaction, projectId As String) As Task(Of (factuur As Projectfactuur, fout As String))
            ' Kopgegevens uit het project; zonder klant op het project wordt er niet gefactureerd.
            ' Staat er op het project geen BTW-code, dan geldt die van de klant.
            Dim kop = Await conn.QuerySingleOrDefaultAsync(Of VorderingKop)("
SELECT ISNULL(relation_id, 0) AS RelatieId, ISNULL(invoice_company, 0) AS Bedrijf, ISNULL(project_address, 0) AS Werfadres,
       ISNULL(project_address_seq_nr, 0) AS WerfadresVolgnr, ISNULL(vat_code, 0) AS BtwCode, ISNULL(vat_type, 0) AS BtwType, ISNULL(currency, 0) AS Munt,
       ISNULL(ref, N'') AS Ref, ISNULL(ref_cust, N'') AS RefKlant, ISNULL(payment_term, 0) AS Termijn, ISNULL(descr, N'') AS ProjectNaam,
       ISNULL(advance, 0) AS Voorschot,
       CAST(CASE WHEN ISNULL(fl_advance, 0) <> 0 AND ISNULL(fl_advance_transfered, 0) <> 0 AND ISNULL(fl_advance_deducted, 0) = 0 THEN 1 ELSE 0 END AS bit) AS VoorschotAftrekken
FROM TALTENIX.project WITH (UPDLOCK) WHERE id = @projectId",
                New With {projectId}, tx)
            ' The error tuple always carries Nothing as invoice, so callers must test the text. At
            ' this point no number has been drawn and no row written.
            If kop Is Nothing Then Return (Nothing, $"Project {projectId} bestaat niet.")
            If kop.RelatieId = 0 Then Return (Nothing, "Het project heeft geen klant: vul die eerst in bij het project.")

            ' Dapper returns a default tuple when the customer row is missing, so every field
            ' would be 0 or Nothing. A language of 0 or NULL in the table becomes 1.
            Dim relatieGegevens = Await conn.QuerySingleOrDefaultAsync(Of (Integer, Integer, String, Integer, Integer))(
                "SELECT ISNULL(NULLIF(language, 0), 1), ISNULL(payment_term, 0), ISNULL(ref, N''), ISNULL(vat_code, 0), ISNULL(vat_type, 0) FROM TALTENIX.relation WHERE id = @RelatieId",
                New With {kop.RelatieId}, tx)
            ' Code and type are replaced together, so a project type is never mixed with a
            ' customer code.
            If kop.BtwCode = 0 Then
                kop.BtwCode = relatieGegevens.Item4
                kop.BtwType = relatieGegevens.Item5
            End If

            ' QuerySingleAsync needs exactly one row here, so an empty settings table makes this
            ' call throw.
            Dim instellingen = Await conn.QuerySingleAsync(Of (Boolean, Boolean, Date?))("SELECT TOP (1) CAST(ISNULL(fl_invoice_customerrefrequired, 0) AS bit), CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals FROM TALTENIX.[system]", transaction:=tx)
            ' A customer reference that is blank or only whitespace counts as missing when the
            ' setting demands one.
            If instellingen.Item1 AndAlso String.IsNullOrWhiteSpace(relatieGegevens.Item3) Then Return (Nothing, "De klant heeft nog geen klantnummer; dat is verplicht op een factuur (instelling van TALTENIX).")

            ' Met meer dan één bedrijf (code 61) krijgt de factuur het bedrijf van het project, anders 0
            Dim soortNummer = 1
            Dim aantalBedrijven = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT COUNT(*) FROM {_db.Sys}code WHERE code = 61", transaction:=tx)
            ' Example: with three code-61 rows, a project company of 0 gives 1 and a company of 2
            ' gives 2. With one or no row, the result is always 0.
            Dim bedrijf = If(aantalBedrijven <= 1, 0, If(kop.Bedrijf <> 0, kop.Bedrijf, 1))
            ' The same number is used for the row id and for the structured payment reference.
            Dim nummer = Await VolgendNummerAsync(conn, tx, soortNummer, bedrijf)

            ' A term of 0 on the project falls back to the customer's term. A result of 0 means no
            ' term.
            Dim termijn = If(kop.Termijn <> 0, kop.Termijn, relatieGegevens.Item2)
            Dim termijnTekst As String = Nothing
            ' The invoice stores this description text, not the numeric term. The text stays
            ' Nothing when there is no term or no matching code 23 row.
            If termijn > 0 Then termijnTekst = Await conn.ExecuteScalarAsync(Of String)($"SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 23 AND value = @termijn", New With {termijn}, tx)

            ' Read once, so the invoice date, due date and payment reference all use the same day.
            Dim vandaag = Date.Today
            ' 0 means no site address; the insert turns it into NULL through NULLIF.
            Dim werfadresId = 0
            ' Het werfadres wordt als nieuwe tekst gekopieerd, zodat latere wijzigingen deze factuur niet raken
            If kop.Werfadres > 0 Then werfadresId = Await Teksten.BewaarAsync(conn, tx, 0, Await Teksten.LeesAsync(conn, tx, kop.Werfadres), _db.Gebruiker)

            ' Naam en e-mail van het contact dat bij de klant aan facturen (document 1) gekoppeld is
            Dim dossier = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(dossier, N'') FROM TALTENIX.project WHERE id = @projectId", New With {projectId}, tx)
            ' The e-mail falls back to the customer's own address when the contact's is empty.
            ' With no linked contact, the tuple holds Nothing values, which become empty strings
            ' in the insert.
            Dim contact = Await conn.QuerySingleOrDefaultAsync(Of (String, String))("
SELECT TOP (1) ISNULL(c.name, N''), COALESCE(NULLIF(c.email, N''), r.email, N'')
FROM TALTENIX.contact_link AS k
INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
INNER JOIN TALTENIX.relation AS r ON r.id = k.relation_id
WHERE k.relation_id = @RelatieId AND k.document_id = 1",
                New With {kop.RelatieId}, tx)

            ' Name and address are copied from the customer row at this moment. The due date falls
            ' back to today plus 30 days without a term, and currency 0 becomes 1. Texts are cut
            ' to the column widths, and resource_1 takes the user's display name when one is set,
            ' else the login.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice (id, type, invoice_company, fl_active, fl_printoverdue, fl_printed, fl_statistics, language, relation_id, name, street, zipcode, city, country,
    tel, fax, title, vat, relation_ref, fl_ref_is_ponr, contact_name, contact_email, payment_term, vat_type, vat_code, project_id, project_name, project_address,
    project_address_seq_nr, [date], date_expiration, currency, customer_discount, dossier_id, ref, ref_cust, resource_1, OGM,
    ts_crea, user_crea, ts_modif, user_modif)
SELECT @nummer, @soort, @bedrijf, 1, 1, 0, 1, ISNULL(NULLIF(r.language, 0), 1), r.id, r.name, r.street, r.zipcode, r.city, r.country,
    r.tel1, r.fax, r.title, r.vat, r.ref, ISNULL(r.fl_ref_is_ponr, 0), LEFT(@contactNaam, 35), LEFT(@contactEmail, 200), @termijnTekst, @BtwType, @BtwCode,
    @projectId, LEFT(@ProjectNaam, 100), NULLIF(@werfadres, 0), @WerfadresVolgnr, @vandaag, @verval, @munt, 0, NULLIF(@dossier, N''), LEFT(@Ref, 255), LEFT(@RefKlant, 255),
    LEFT(@naam, 25), @ogm, GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.relation AS r WHERE r.id = @RelatieId",
        New With {.nummer = nummer, .soort = soortNummer, .bedrijf = bedrijf,
            .contactNaam = If(contact.Item1, ""), .contactEmail = If(contact.Item2, ""),
            .termijnTekst = termijnTekst, .BtwType = kop.BtwType, .BtwCode = kop.BtwCode, .projectId = projectId,
            .ProjectNaam = kop.ProjectNaam, .werfadres = werfadresId, kop.WerfadresVolgnr, .vandaag = vandaag, .verval = If(termijn > 0, FactuurRegels.Vervaldag(vandaag, termijn), vandaag.AddDays(30)),
            .munt = If(kop.Munt = 0, 1, kop.Munt), .dossier = If(dossier, ""), kop.Ref, kop.RefKlant, .naam = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker),
            .ogm = FactuurRegels.Ogm(bedrijf, nummer, vandaag), .wie = _db.Gebruiker, kop.RelatieId},
        tx)

            ' Kop carries the VAT code possibly replaced from the customer. Taal is the customer's
            ' language read earlier, not the value stored in the row.
            Dim factuur = New Projectfactuur With {.Nummer = nummer, .Soort = soortNummer, .Kop = kop, .Taal = relatieGegevens.Item1, .Datum = vandaag}
            ' An empty error text signals success.
            Return (factuur, "")
        End Function

End Class
End Namespace
