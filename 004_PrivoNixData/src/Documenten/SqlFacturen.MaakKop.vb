' Creates an invoice header inside the caller's transaction by copying a source document row into
' TALTENIX.invoice and then overwriting its dates, term, flags, status, reference and contact from
' the relation's data. MaakKopAsync first asks GedeeldeKolommenAsync which columns both tables
' share and runs one INSERT…SELECT with them. It then reads the relation, term text and contact,
' and applies a single UPDATE. Finally it duplicates linked text records and sets OGM. Every later
' statement finds the header by id and type, so the insert must run first, and all statements use
' the caller's connection and transaction.
Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

Partial Public Class SqlFacturen
    Implements IFacturen, IWeergavebron

    Private Async Function MaakKopAsync(conn As SqlConnection, tx As SqlTransaction,
                                        bronTabel As String, bon As String, nummer As String, soort As Integer,
                                        bedrijf As Integer, relatie As Integer, referentie As String, refVerplicht As Boolean,
                                        statusKopie As Boolean, meerdere As Boolean, gebruiker As String) As Task
        ' Columns the insert sets itself are excluded, so none is named twice in the column list;
        ' OGM is excluded so the source's value is never copied.
        Dim kolommen = Await SqlFacturen.GedeeldeKolommenAsync(conn, tx, "invoice", bronTabel,
                                                              {"id", "type", "invoice_company", "OGM",
                                                               "fl_printoverdue", "fl_printed",
                                                               "ts_crea", "user_crea", "ts_modif", "user_modif"})
        ' If no source row has id @bon, nothing is inserted and every later update matches zero
        ' rows.
        Await conn.ExecuteAsync(
            String.Format("
INSERT INTO TALTENIX.invoice (id, type, invoice_company, fl_printoverdue, fl_printed, ts_crea, user_crea, ts_modif, user_modif, {0})
SELECT @nummer, @soort, @bedrijf, 1, 0, GETDATE(), @gebruiker, GETDATE(), @gebruiker, {1}
FROM TALTENIX.{2} AS d WHERE d.id = @bon",
                           String.Join(", ", kolommen.Select(Function(k) $"[{k}]")),
                           String.Join(", ", kolommen.Select(Function(k) $"d.[{k}]")),
                           bronTabel),
            New With {.nummer = nummer, .soort = soort, .bedrijf = bedrijf, .bon = bon, .gebruiker = gebruiker},
            tx)
        ' With no matching relation the default tuple (0, Nothing, False) is used, giving a zero
        ' term and a Nothing customer number.
        Dim relatieGegevens = Await conn.QuerySingleOrDefaultAsync(Of (Integer, String, Boolean))(
            "SELECT ISNULL(payment_term, 0), ISNULL(ref, N''), CAST(ISNULL(fl_ref_is_ponr, 0) AS bit) FROM TALTENIX.relation WHERE id = @relatie",
            New With {.relatie = relatie}, tx)
        Dim vandaag = DateTime.Today
        Dim termijnTekst As String = Nothing
        ' A term of 0 leaves termijnTekst Nothing, so the update keeps the payment_term copied
        ' from the source.
        If relatieGegevens.Item1 > 0 Then termijnTekst = Await conn.ExecuteScalarAsync(Of String)(
            $"SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 23 AND value = @t",
            New With {.t = relatieGegevens.Item1}, tx)
        ' Only the first contact linked with document_id 1 is taken; an empty contact email falls
        ' back to the relation's email.
        Dim contact = Await conn.QuerySingleOrDefaultAsync(Of (String, String))(
            "
SELECT TOP (1) ISNULL(c.name, N''), COALESCE(NULLIF(c.email, N''), r.email, N'')
FROM TALTENIX.contact_link AS k
INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
INNER JOIN TALTENIX.relation AS r ON r.id = k.relation_id
WHERE k.relation_id = @relatie AND k.document_id = 1",
            New With {.relatie = relatie}, tx)
        ' Expiry is FactuurRegels.Vervaldag for a positive term, otherwise today plus 30 days.
        ' relation_ref is replaced only when it is empty or '0', a reference is required and a
        ' customer number exists; a NULL number compares unknown and keeps the old value. With
        ' statusKopie the source status is mapped to the code 54 entry whose trimmed description
        ' matches its code 55 entry, else 0. A found name with an empty email sets contact_email
        ' to ''.
        Await conn.ExecuteAsync(
            String.Format("
UPDATE f SET
    [date] = @vandaag,
    date_expiration = @verval,
    payment_term = CASE WHEN @termijn IS NULL THEN f.payment_term ELSE @termijn END,
    fl_ref_is_ponr = @PoNr,
    relation_ref = CASE WHEN ISNULL(f.relation_ref, N'') IN (N'', N'0') AND @refVerplicht = 1 AND @klantnr <> N'' THEN @klantnr ELSE f.relation_ref END,
    resource_1 = LEFT(@naam, 25), fl_active = 1, fl_finished = 0, fl_transfered = 0, fl_sent = 0, fl_paid = 0, total_paid = 0,
    customer_discount = CASE WHEN @meerdere = 1 THEN 0 ELSE f.customer_discount END,
    status = CASE WHEN @statusKopie = 1 THEN ISNULL((SELECT TOP (1) i.value FROM {0}code AS i
                                                     INNER JOIN {1}code AS b ON b.code = 55 AND b.value = f.status AND LTRIM(RTRIM(i.descr_l1)) = LTRIM(RTRIM(b.descr_l1))
                                                     WHERE i.code = 54), 0) ELSE 0 END,
    ref = LEFT(@referentie, 255),
    contact_name = CASE WHEN @contactNaam <> N'' THEN LEFT(@contactNaam, 35) ELSE f.contact_name END,
    contact_email = CASE WHEN @contactNaam <> N'' OR @contactEmail <> N'' THEN LEFT(@contactEmail, 200) ELSE f.contact_email END
FROM TALTENIX.invoice AS f WHERE f.id = @nummer AND f.type = @soort", _db.Sys, _db.Sys),
            New With {.vandaag = vandaag,
                      .verval = If(relatieGegevens.Item1 > 0, FactuurRegels.Vervaldag(vandaag, relatieGegevens.Item1), vandaag.AddDays(30)),
                      .termijn = termijnTekst, .PoNr = relatieGegevens.Item3, .refVerplicht = refVerplicht,
                      .klantnr = relatieGegevens.Item2, .naam = GebruikerNaam, .meerdere = meerdere, .statusKopie = statusKopie,
                      .referentie = referentie, .contactNaam = If(contact.Item1, ""), .contactEmail = If(contact.Item2, ""),
                      .nummer = nummer, .soort = soort},
            tx)
        ' Eventueel teksten dupliceren
        For Each kopieVeld In {"project_address", "memo"}
            ' kopieVeld comes only from the fixed list above, so the interpolated column name is
            ' one of those two.
            Dim tekstId = Await conn.ExecuteScalarAsync(Of Integer?)(
                $"SELECT {kopieVeld} FROM TALTENIX.invoice WHERE id = @nummer AND type = @soort",
                New With {.nummer = nummer, .soort = soort}, tx)
            ' Both NULL and 0 mean no linked text, and the field is left as is.
            If tekstId.GetValueOrDefault() > 0 Then
                Dim inhoud = Await Teksten.LeesAsync(conn, tx, tekstId.Value)
                ' The returned id replaces the reference copied from the source row.
                Dim kopieId = Await Teksten.BewaarAsync(conn, tx, 0, inhoud, gebruiker)
                Await conn.ExecuteAsync(
                    $"UPDATE TALTENIX.invoice SET {kopieVeld} = @kopie WHERE id = @nummer AND type = @soort",
                    New With {.kopie = kopieId, .nummer = nummer, .soort = soort},
                    tx)
            End If
        Next
        ' FactuurRegels.Ogm derives the value from company, invoice number and today's date.
        Await conn.ExecuteAsync(
            "UPDATE TALTENIX.invoice SET OGM = @ogm WHERE id = @nummer AND type = @soort",
            New With {.ogm = FactuurRegels.Ogm(bedrijf, nummer, vandaag), .nummer = nummer, .soort = soort}, tx)
    End Function

    ''' <summary>
    ''' Returns target column names that also exist in the source, skipping computed and timestamp
    ''' columns, which cannot be inserted. An unknown table gives OBJECT_ID NULL and so an empty
    ''' list.
    ''' </summary>
    Private Shared Async Function GedeeldeKolommenAsync(conn As SqlConnection, tx As SqlTransaction,
                                                        doel As String, bron As String,
                                                        ParamArray behalve As String()) As Task(Of List(Of String))
        Dim kolommen = Await conn.QueryAsync(Of String)(
            "
SELECT d.name FROM sys.columns AS d
INNER JOIN sys.columns AS b ON b.object_id = OBJECT_ID(@bron) AND b.name = d.name
WHERE d.object_id = OBJECT_ID(@doel) AND d.is_computed = 0 AND TYPE_NAME(d.user_type_id) <> N'timestamp'",
            New With {.doel = $"TALTENIX.{doel}", .bron = $"TALTENIX.{bron}"}, tx)
        ' Exclusion uses case-sensitive string equality, so "ID" would not match "id".
        Return kolommen.Where(Function(k) Not behalve.Contains(k)).ToList()
    End Function

End Class
End Namespace
