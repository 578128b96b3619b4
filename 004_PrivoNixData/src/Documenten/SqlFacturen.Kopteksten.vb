' Builds header texts and delivery notes for invoicing, running every query on the caller's open
' connection and transaction. KopTekstAsync writes a Dutch or French work-order heading. It reads
' the work order and its project only when an option beyond the number and start date asks for
' more, and each such extra becomes its own line. MaakLeveringsbonKopAsync inserts a delivery row
' numbered after the highest existing id and copies the columns it shares with a source table. It
' then sets dates, flags and contact, and gives the site address its own text copy.
Imports PrivoNix.Documenten
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports PrivoNix.Meldingen

Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten

Partial Public Class SqlFacturen

#Region "IFacturen — kopteksten en genereren"

    ''' <summary>
    ''' The heading stays one line unless an extra option is set. Dates use the d/MM/yyyy pattern,
    ''' where "/" becomes the current culture's date separator.
    ''' </summary>
    Private Shared Async Function KopTekstAsync(conn As SqlConnection, tx As SqlTransaction, wb As String, datum As Date, frans As Boolean, o As WerkbonFactuurOpties) As Task(Of String)

        Dim kop As String
        If Not frans Then
            kop = "Werkbon" & If(o.KopWerkbonnummer, " " & wb, "") & If(o.KopStartdatum, String.Format(" van {0:d/MM/yyyy}", datum), "")
        Else
            kop = "Bon de travail N°" & If(o.KopWerkbonnummer, " " & wb, "") & If(o.KopStartdatum, String.Format(" du {0:d/MM/yyyy}", datum), "")
        End If

        ' Haal extra info gekozen uit voorkeursopties
        If o.KopEinddatum OrElse o.KopProject OrElse o.KopOnderhoudscontract OrElse
                o.KopProjectadres OrElse o.KopOnzeReferentie OrElse o.KopUwReferentie OrElse o.KopWerkomschrijving OrElse
                Not String.IsNullOrWhiteSpace(o.KopEigenTekst) Then

            ' QuerySingleAsync throws if no work order has this id. ISNULL and COALESCE turn nulls
            ' into empty strings or 0, so the later Trim calls never meet null. The project text
            ' falls back from the work order's own name, to the project description, to the
            ' project name.
            Dim gegevens = Await conn.QuerySingleAsync(Of (Einddatum As Date?, ProjectId As String, ProjectOmschrijving As String, Onderhoudscontract As String,
                        Adres As Integer, OnzeRef As String, UwRef As String, Werkomschrijving As Integer))(
                        "
SELECT w.date_end, ISNULL(w.project_id, N''), COALESCE(NULLIF(w.project_name, N''), NULLIF(p.descr, N''), p.name, N''),
       ISNULL(CAST(w.maintenance_id AS nvarchar(30)), N''), ISNULL(w.project_address, 0), ISNULL(w.ref, N''), ISNULL(w.ref_cust, N''), ISNULL(w.workdescr, 0)
FROM TALTENIX.workdoc AS w LEFT JOIN TALTENIX.project AS p ON p.id = w.project_id WHERE w.id = @wb", New With {.wb = wb}, tx)

            ' The end date is appended only when it is present and its year is after 1900.
            If o.KopEinddatum AndAlso gegevens.Einddatum.HasValue AndAlso gegevens.Einddatum.Value.Year > 1900 Then
                kop &= String.Format(" - {0:d/MM/yyyy}", gegevens.Einddatum.Value)
            End If

            ' The first element is the heading built so far, and each later element becomes a
            ' separate line.
            Dim delen As New List(Of String) From {kop}
            If o.KopProject AndAlso (gegevens.ProjectId.Trim() <> "" OrElse gegevens.ProjectOmschrijving.Trim() <> "") Then
                ' TrimEnd drops the trailing space when there is no description, so "Project P1 "
                ' becomes "Project P1".
                delen.Add(String.Format("{0} {1} {2}", If(frans, "Projet", "Project"), gegevens.ProjectId.Trim(), gegevens.ProjectOmschrijving.Trim()).TrimEnd)
            End If
            ' The contract id arrives as text, and both empty and "0" mean there is no contract.
            If o.KopOnderhoudscontract AndAlso gegevens.Onderhoudscontract.Trim <> "" AndAlso gegevens.Onderhoudscontract.Trim <> "0" Then
                delen.Add(String.Format("{0} {1}", If(frans, "Contrat d'entretien", "Onderhoudscontract"), gegevens.Onderhoudscontract.Trim()))
            End If

            If o.KopProjectadres AndAlso gegevens.Adres <> 0 Then
                ' Adres holds a text id resolved by Teksten.LeesAsync, and a null result counts as
                ' empty.
                Dim werfadres = If(Await Teksten.LeesAsync(conn, tx, gegevens.Adres), "").Trim()
                ' CRLF is replaced before LF so a Windows line break yields one ", " rather than
                ' two.
                If werfadres <> "" Then delen.Add(String.Format("{0} {1}", If(frans, "Adresse du chantier", "Werfadres"), werfadres.Replace(vbCrLf, ", ").Replace(vbLf, ", ")))
            End If

            If o.KopOnzeReferentie AndAlso gegevens.OnzeRef.Trim <> "" Then delen.Add(String.Format("{0} {1}", If(frans, "Notre référence", "Onze referentie"), gegevens.OnzeRef.Trim()))
            If o.KopUwReferentie AndAlso gegevens.UwRef.Trim <> "" Then delen.Add(String.Format("{0} {1}", If(frans, "Votre référence", "Uw referentie"), gegevens.UwRef.Trim()))

            ' The own text always comes after the references and before the work description.
            If Not String.IsNullOrWhiteSpace(o.KopEigenTekst) Then delen.Add(o.KopEigenTekst.Trim())

            If o.KopWerkomschrijving AndAlso gegevens.Werkomschrijving <> 0 Then
                Dim tekst = If(Await Teksten.LeesAsync(conn, tx, gegevens.Werkomschrijving), "").Trim()
                If tekst <> "" Then delen.Add(tekst)
            End If

            kop = String.Join(vbCrLf, delen)
        End If

        Return kop

    End Function

    ''' <summary>
    ''' Returns the new delivery number. If no source row matches wb, the insert adds nothing and
    ''' the later updates touch no row.
    ''' </summary>
    Friend Async Function MaakLeveringsbonKopAsync(conn As SqlConnection, tx As SqlTransaction, wb As String, relatie As Integer, referentie As String, gebruiker As String, Optional bronTabel As String = "workdoc") As Task(Of String)

        ' UPDLOCK with HOLDLOCK keeps the range locked until the transaction ends, so concurrent
        ' callers cannot derive the same next number. On an empty table MAX yields null.
        Dim laatste = Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.delivery WITH (UPDLOCK, HOLDLOCK)", Nothing, tx)
        Dim nummer = DocumentNummer.Volgende(laatste, Date.MinValue)

        ' Kopieer de kolommen die bron en leveringsbon gemeen hebben
        Dim kolommen = Await GedeeldeKolommenAsync(conn, tx, "delivery", bronTabel, {"id", "transfer_id", "total_price", "ts_crea", "user_crea", "ts_modif", "user_modif"})
        ' Audit columns are written explicitly, so they are excluded from the shared set. The
        ' table name is bracket-quoted with "]" doubled.
        Await conn.ExecuteAsync(String.Format("
INSERT INTO TALTENIX.delivery (id, ts_crea, user_crea, ts_modif, user_modif, {0})
SELECT @nummer, GETDATE(), @gebruiker, GETDATE(), @gebruiker, {1}
FROM TALTENIX.{2} AS w WHERE w.id = @wb",
            String.Join(", ", kolommen.Select(Function(k) "[" & k & "]")),
            String.Join(", ", kolommen.Select(Function(k) "w.[" & k & "]")),
            "[" & bronTabel.Replace("]", "]]") & "]"), New With {.nummer = nummer, .wb = wb, .gebruiker = gebruiker}, tx)

        ' With no matching relation this gives (0, 0), and a term of 0 leads to an expiry 30 days
        ' after today.
        Dim betaling = Await conn.QuerySingleOrDefaultAsync(Of (Integer, Integer))("SELECT ISNULL(payment_term, 0), 0 FROM TALTENIX.relation WHERE id = @relatie", New With {.relatie = relatie}, tx)
        Dim vandaag = Date.Today

        ' Takes the contact linked for document type 2, with the email falling back to the
        ' relation's email.
        Dim contact = Await conn.QuerySingleOrDefaultAsync(Of (String, String))("
SELECT TOP (1) ISNULL(c.name, N''), COALESCE(NULLIF(c.email, N''), r.email, N'')
FROM TALTENIX.contact_link AS k
INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
INNER JOIN TALTENIX.relation AS r ON r.id = k.relation_id
WHERE k.relation_id = @relatie AND k.document_id = 2", New With {.relatie = relatie}, tx)

        ' Contact fields are overwritten only when a contact name was found. LEFT trims values to
        ' the column lengths, and resource_1 comes from GebruikerNaam rather than the gebruiker
        ' argument.
        Await conn.ExecuteAsync("
UPDATE TALTENIX.delivery SET
    [date] = @vandaag, date_expiration = @verval, status = 0, ref = LEFT(@referentie, 255),
    resource_1 = LEFT(@naam, 25), fl_active = 1, fl_sent = 0, fl_paid = 0, total_paid = 0,
    fl_finished = 0, fl_transfered = 0, fl_cancelled = 0, fl_returnmentDoc = 0, fl_approved = 0, fl_backorder = 0, returning_costs = 0,
    remark1 = ISNULL(remark1, N''), remark2 = ISNULL(remark2, N''),
    contact_name = CASE WHEN @contactNaam <> N'' THEN LEFT(@contactNaam, 35) ELSE contact_name END,
    contact_email = CASE WHEN @contactNaam <> N'' THEN LEFT(@contactEmail, 200) ELSE contact_email END
WHERE id = @nummer", New With {
            .vandaag = vandaag,
            .verval = If(betaling.Item1 > 0, FactuurRegels.Vervaldag(vandaag, betaling.Item1), vandaag.AddDays(30)),
            .referentie = referentie,
            .naam = GebruikerNaam,
            .contactNaam = If(contact.Item1, ""),
            .contactEmail = If(contact.Item2, ""),
            .nummer = nummer}, tx)

        ' Het werfadres krijgt een eigen kopie van de tekst
        Dim adres = Await conn.ExecuteScalarAsync(Of Integer?)("SELECT project_address FROM TALTENIX.delivery WHERE id = @nummer", New With {.nummer = nummer}, tx)
        ' The copied address id still points at the source's text. The text is saved again and the
        ' delivery is repointed to the returned id.
        If adres.GetValueOrDefault() > 0 Then
            Dim kopie = Await Teksten.BewaarAsync(conn, tx, 0, Await Teksten.LeesAsync(conn, tx, adres.Value), gebruiker)
            Await conn.ExecuteAsync("UPDATE TALTENIX.delivery SET project_address = @kopie WHERE id = @nummer", New With {.kopie = kopie, .nummer = nummer}, tx)
        End If

        Return nummer

    End Function

#End Region

End Class

End Namespace
