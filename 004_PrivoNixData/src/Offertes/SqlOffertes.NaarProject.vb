' Converts an estimate into a new project inside one database transaction and returns the new
' project number. NaarProjectAsync only opens the transaction through _db.TransactieAsync;
' NaarProjectInTransactieAsync does the work on the given connection and transaction. The worker
' locks and checks the estimate, reserves a free project number under locks, copies the site
' address text, and writes the project, its follow-up and link rows and the estimate's
' back-reference in one batch.
Imports System.Text.Json
Imports Dapper
Imports Microsoft.Data.SqlClient

Imports PrivoNix.Data.Communicatie
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Gemeenschappelijk

Namespace Offertes

Partial Public Class SqlOffertes

#Region "Koppeling met project"

    ''' <summary>Zet de offerte in één transactie om naar een nieuw project; geeft het projectnummer terug.</summary>
    Public Function NaarProjectAsync(offerteId As String) As Task(Of String) Implements Erp.Offertes.IOffertes.NaarProjectAsync
        ' The lambda receives the connection and transaction, so every statement below commits or
        ' rolls back together.
        Return _db.TransactieAsync(Function(conn, tr) NaarProjectInTransactieAsync(conn, tr, offerteId))
    End Function

    ''' <summary>Maakt een nieuw project aan met de gegevens van de offerte en koppelt ze er aan,
    ''' en zorgt voor de commerciële opvolging: standaardwaarden op basis van deze offerte. Geeft het nummer van het nieuwe
    ''' project terug.</summary>
    Friend Async Function NaarProjectInTransactieAsync(conn As SqlConnection, tr As SqlTransaction, offerteId As String) As Task(Of String)
        ' UPDLOCK holds the estimate row until the transaction ends, so a second conversion of the
        ' same estimate waits and then fails the project check below.
        Dim offerte = Await conn.QuerySingleOrDefaultAsync(Of OfferteVoorProject)(
            "
SELECT ISNULL(project_id, N'') AS ProjectId, ISNULL(descr, N'') AS Omschrijving, ISNULL(name, N'') AS Naam, ISNULL(invoice_company, 0) AS Bedrijf,
       ISNULL(relation_id, 0) AS RelatieId, ISNULL(contact_name, N'') AS Contact, ISNULL(project_address, 0) AS Werfadres, ISNULL(user_open, N'') AS Bezet
FROM TALTENIX.estimate WITH (UPDLOCK) WHERE id = @offerteId", New With {.offerteId = offerteId}, tr)
        If offerte Is Nothing Then Throw New InvalidOperationException("De offerte bestaat niet meer.")
        If offerte.ProjectId.Trim() <> "" Then Throw New InvalidOperationException($"Er is al een project aangeduid voor deze offerte ({offerte.ProjectId.Trim()}).")
        ' An estimate opened by nobody, or by the current user (compared case-insensitively), may
        ' be converted; anyone else blocks it.
        If offerte.Bezet <> "" AndAlso Not offerte.Bezet.Equals(Me.Wie, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException($"De offerte is in gebruik door {offerte.Bezet}.")
        If offerte.Omschrijving.Trim() = "" Then Throw New InvalidOperationException("Geef de offerte eerst een omschrijving: die wordt de projectnaam.")
        If offerte.Naam.Trim() = "" Then Throw New InvalidOperationException("De offerte heeft geen klantnaam.")

        ' UPDLOCK with HOLDLOCK keeps the scanned project range locked while the new number is
        ' chosen. A company of 0 makes the filter match every project.
        Dim maxId = Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.project WITH (UPDLOCK, HOLDLOCK) WHERE @bedrijf = 0 OR invoice_company = @bedrijf",
                                                             New With {.bedrijf = offerte.Bedrijf}, tr)
        Dim id As String
        If Not String.IsNullOrWhiteSpace(maxId) Then
            ' The next number is derived from the highest existing one in that company's range.
            id = DocumentNummer.Volgende(maxId, Date.MinValue)
        Else
            ' With no earlier project, numbering starts at the current year followed by 000001.
            id = Date.Today.ToString("yyyy") & "000001"
        End If
        ' The maximum is per company, but this check is global, so the number is advanced until it
        ' is unused by any project.
        While Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.project WHERE id = @id", New With {.id = id}, tr) > 0
            id = DocumentNummer.Volgende(id, Date.MinValue)
        End While

        Dim gebruiker = If(Me.GebruikerNaam <> "", Me.GebruikerNaam, _db.Gebruiker)
        Dim login = Kort(gebruiker, 30)

        ' The estimate's site address text is saved again under a new id. That id, not the
        ' estimate's own, goes into project_address.
        Dim werfadresId = Await Teksten.BewaarAsync(conn, tr, 0, Await Teksten.LeesAsync(conn, tr, offerte.Werfadres), login)

        ' A vat_type of 0 or null becomes 2, and all project dates are set to today. Setting
        ' estimate.project_id makes any later conversion fail the project check. A contact row is
        ' added only when the estimate names a contact that exists for its relation; TOP (1) keeps
        ' duplicates out.
        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.project (id, activity_id, architect_id, currency, [date], descr, dossier, fax, invoice_company, name, project_address, project_address_seq_nr,
    ref, ref_cust, relation_id, tel, fl_active, fl_statistics, vat_type, vat_code, designer_3, distance,
    date_decision, date_end, date_start, date_start_planned, date_tender, ts_crea, user_crea)
SELECT @id, ISNULL(e.activity_id, 0), ISNULL(e.architect_id, 0), ISNULL(e.currency, 0), CAST(GETDATE() AS date), ISNULL(e.descr, N''), ISNULL(e.dossier_id, N''),
    ISNULL(e.fax, N''), ISNULL(e.invoice_company, 0), ISNULL(e.name, N''), @werf, ISNULL(e.project_address_seq_nr, 0),
    ISNULL(e.ref, N''), ISNULL(e.ref_cust, N''), ISNULL(e.relation_id, 0), ISNULL(e.tel, N''), 1, 1,
    CASE WHEN ISNULL(e.vat_type, 0) <> 0 THEN e.vat_type ELSE 2 END, ISNULL(e.vat_code, 0), ISNULL(e.building_principal, N''), e.distance,
    CAST(GETDATE() AS date), CAST(GETDATE() AS date), CAST(GETDATE() AS date), CAST(GETDATE() AS date), CAST(GETDATE() AS date), GETDATE(), @login
FROM TALTENIX.estimate AS e WHERE e.id = @offerteId;
-- Opvolging: standaardwaarden met deze offerte als basis (ValidationType 1).
INSERT INTO TALTENIX.followup_cost_standardvalues (project_id, validationtype, estimate_id) VALUES (@id, 1, @offerteId);
-- CProject.AddEstimate: basisofferte (C_BASIS = 1).
INSERT INTO TALTENIX.project_estimates (project_id, estimate_id, type) VALUES (@id, @offerteId, 1);
UPDATE TALTENIX.estimate SET project_id = @id WHERE id = @offerteId;
-- De contactpersoon van de offerte (zelfde naam bij de klant) als contact van het project.
INSERT INTO TALTENIX.project_contact (project_id, seq_nr, email, fax, [function], mobile, name, telbusiness)
SELECT TOP (1) @id, 1, ISNULL(c.email, N''), ISNULL(c.fax, N''), ISNULL(c.[function], N''), ISNULL(c.mobile, N''), ISNULL(c.name, N''), ISNULL(c.telbusiness, N'')
FROM TALTENIX.relation_contact AS c WHERE c.relation_id = @relatie AND @contact <> N'' AND c.name = @contact;",
        New With {.id = id, .offerteId = offerteId, .werf = werfadresId, .login = login,
                  .relatie = offerte.RelatieId, .contact = offerte.Contact}, tr)

        Return id
    End Function

#End Region

End Class

End Namespace
