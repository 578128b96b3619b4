' Saves edits to existing projects, creates new projects with a generated number, and reads a
' project's budget, using Dapper over SQL Server connections opened by _db. The write methods
' check their input first and report problems as a Dutch text instead of throwing, and an empty
' text means success. BewaarAsync updates project and inserts or updates project_totals in one
' transaction. NieuwAsync reads the client, picks the next free number under a range lock, and
' inserts the project and its follow-up defaults, retrying on key conflicts. A SqlException is
' turned into its message as the error text.
Imports System.Runtime.CompilerServices
Imports Dapper
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Projecten

Namespace Projecten
Partial Public Class SqlProjecten
    Implements Global.PrivoNix.Projecten.IProjecten, Global.PrivoNix.Lijsten.IWeergavebron

    ''' <summary>
    ''' Checks run before any connection is opened. Returns "" after a commit, otherwise the error
    ''' text. Exceptions other than SqlException propagate.
    ''' </summary>
    Public Async Function BewaarAsync(w As ProjectWijziging) As Task(Of String) Implements IProjecten.BewaarAsync
        ' The range is inclusive, so 0 and 100 pass and 101 is rejected.
        If w.PctLeider < 0 OrElse w.PctLeider > 100 Then Return "Het percentage beëindigd moet tussen 0 en 100 liggen"
        If w.UrenLeider < 0 Then Return "Het aantal te presteren uren kan niet negatief zijn"
        If w.BedrijfskostPerUur < 0 Then Return "De bedrijfskost per uur kan niet negatief zijn"
        Try
            ' twee aparte statements in één transactie: project en project_totals
            Using db As Microsoft.Data.SqlClient.SqlConnection = Await _db.OpenAsync(),
            trans = db.BeginTransaction
                ' If no project row matches, THROW ends the batch and arrives as a SqlException
                ' with that message. Commit is then skipped, and disposing the transaction rolls
                ' it back. A null Afstand keeps the stored distance through ISNULL. A negative one
                ' is clamped, so -3.5 is saved as 0.
                Await db.ExecuteAsync(
                "
UPDATE TALTENIX.project SET state = @StatusCode, project_manager = @ProjectleiderId, yard_manager = @WerfleiderId,
       estimated_total_hours_to_execute = @UrenLeider, distance = ISNULL(@Afstand, distance), ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @Id;
IF @@ROWCOUNT = 0 THROW 50000, N'Het project bestaat niet meer', 1;
IF EXISTS (SELECT 1 FROM TALTENIX.project_totals WHERE project_id = @Id)
    UPDATE TALTENIX.project_totals SET finished_projectleader = @PctLeider, working_expense = @BedrijfskostPerUur, ts_modif = GETDATE(), user_modif = @gebruiker
    WHERE project_id = @Id;
ELSE
    INSERT INTO TALTENIX.project_totals (project_id, finished_projectleader, working_expense, ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@Id, @PctLeider, @BedrijfskostPerUur, GETDATE(), @gebruiker, GETDATE(), @gebruiker);",
                New With {
                    .Id = w.Id, .StatusCode = w.StatusCode, .ProjectleiderId = w.ProjectleiderId, .WerfleiderId = w.WerfleiderId,
                    .UrenLeider = w.UrenLeider,
                    .PctLeider = w.PctLeider,
                    .BedrijfskostPerUur = w.BedrijfskostPerUur,
                    .Afstand = If(w.Afstand Is Nothing, CType(Nothing, Double?), Math.Max(0.0, w.Afstand.Value)),
                    .gebruiker = _db.Gebruiker
                }, transaction:=trans)
                ' The commit comes only after both the project update and the totals upsert have
                ' succeeded.
                trans.Commit()
            End Using
            Return ""
        Catch ex As Microsoft.Data.SqlClient.SqlException
            Return ex.Message
        End Try
    End Function


    ''' <summary>
    ''' On success returns (new number, ""). On failure returns ("", message).
    ''' </summary>
    Public Async Function NieuwAsync(p As NieuwProject) As Task(Of (String, String)) Implements IProjecten.NieuwAsync
        ' A KlantId of 0 counts as no client chosen.
        If p.KlantId = 0 Then Return ("", "Kies de klant.")
        If If(p.Omschrijving, "").Trim = "" Then Return ("", "Geef het project een naam (omschrijving).")
        ' Any non-empty text from BudgetFout is returned as the error, before the database is
        ' touched.
        Dim budgetFoutTekst = BudgetFout(p.Budget)
        If budgetFoutTekst <> "" Then Return ("", budgetFoutTekst)
        ' Each attempt uses a fresh connection and transaction, so a rolled-back number can be
        ' chosen again.
        For poging = 1 To 5
            Using db As Microsoft.Data.SqlClient.SqlConnection = Await _db.OpenAsync(),
                trans = db.BeginTransaction
                Try
                    ' klantgegevens inline; het tijdelijke klant_bis-scratchpad is niet meer nodig.
                    Dim klant = Await db.QuerySingleOrDefaultAsync(Of KlantVoorProject)("
SELECT ISNULL(name, N'') AS Naam, ISNULL(tel1, N'') AS Tel, ISNULL(fax, N'') AS Fax, ISNULL(email, N'') AS Email,
       ISNULL(vat_type, 0) AS BtwType, ISNULL(vat_code, 0) AS BtwCode, ISNULL(currency, 0) AS Munt
FROM TALTENIX.relation WHERE id = @KlantId", New With {.klantId = p.KlantId}, transaction:=trans)
                    ' Nothing has been written yet, so leaving here disposes an empty transaction.
                    If klant Is Nothing OrElse klant.Naam.Trim = "" Then Return ("", "De klant bestaat niet (meer) of heeft geen naam.")
                    ' UPDLOCK with HOLDLOCK keeps the range locked until the transaction ends, so
                    ' concurrent creations wait here instead of reading the same maximum. MAX on
                    ' the string id compares lexically.
                    Dim vorige = Await db.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.project WITH (UPDLOCK, HOLDLOCK)", transaction:=trans)
                    ' With no projects at all, the first number is the four-digit current year
                    ' followed by 000001.
                    Dim nr = If(Not String.IsNullOrWhiteSpace(vorige), DocumentNummer.Volgende(vorige, DateTime.MinValue),
                                DateTime.Today.ToString("yyyy") & "000001")
                    ' Steps past numbers that already exist until a free one is found.
                    Do While Await db.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.project WHERE id = @id", New With {.id = nr}, transaction:=trans) > 0
                        nr = DocumentNummer.Volgende(nr, DateTime.MinValue)
                    Loop
                    ' Truncated to 30 characters and used both as the creator of the project row
                    ' and for the address text.
                    Dim door = Left(If(_db.Gebruiker, ""), 30)
                    ' het optionele werfadres wordt een tekst-entiteit.
                    Dim adresTextId = If(If(p.Werfadres, "").Trim = "", 0,
                                         Await Teksten.BewaarAsync(db, trans, 0, p.Werfadres.Trim, door))
                    ' Without a budget, the default values of a new ProjectBudget are stored.
                    Dim budget = If(p.Budget, New ProjectBudget)
                    ' A client VAT type of 0 is stored as 2. Texts are cut with Left to 100, 20,
                    ' 40 or 30 characters. Both inserts share the transaction, so a
                    ' followup_cost_standardvalues row exists exactly when the project row does.
                    Await db.ExecuteAsync("
INSERT INTO TALTENIX.project (id, [date], descr, name, relation_id, tel, fax, email, project_address, ref, ref_cust, project_manager, currency,
    vat_type, vat_code, fl_active, fl_statistics, state,
    budget_material, budget_equipment, budget_subcontract, budget_extra_cost, budget_surplus, budget_order_fl,
    date_decision, date_end, date_start, date_start_planned, date_tender, ts_crea, user_crea)
VALUES (@id, CAST(GETDATE() AS date), @descr, @naam, @KlantId, @Tel, @Fax, @Email, @werf, @onze, @klantRef, @leider, @Munt,
    CASE WHEN @BtwType <> 0 THEN @BtwType ELSE 2 END, @BtwCode, 1, 1, 0,
    @Materiaal, @Materieel, @Onderaanneming, @Diversen, @Overschrijding, @OpBestelbonnen,
    CAST(GETDATE() AS date), CAST(GETDATE() AS date), CAST(GETDATE() AS date), CAST(GETDATE() AS date), CAST(GETDATE() AS date), GETDATE(), @door);
-- FProject bij het bewaren van een nieuw project: de standaardwaarden voor de opvolging.
INSERT INTO TALTENIX.followup_cost_standardvalues (project_id) VALUES (@id);",
                        New With {
                            .id = nr, .descr = Left(p.Omschrijving.Trim, 100), .naam = Left(klant.Naam, 100), p.KlantId, .Tel = Left(klant.Tel, 20),
                            .Fax = Left(klant.Fax, 20), .Email = Left(klant.Email, 40), .werf = adresTextId, .onze = Left(If(p.OnzeReferentie, "").Trim, 30),
                            .klantRef = Left(If(p.ReferentieKlant, "").Trim, 30), .leider = p.ProjectleiderId, klant.Munt,
                            klant.BtwType, klant.BtwCode,
                            .Materiaal = budget.Materiaal, .Materieel = budget.Materieel, .Onderaanneming = budget.Onderaanneming, .Diversen = budget.Diversen, .Overschrijding = budget.Overschrijding, .OpBestelbonnen = budget.OpBestelbonnen,
                            door
                        }, transaction:=trans)
                    trans.Commit()
                    Return (nr, "")
                Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                    ' bij botsing met een tegelijk toegekend nummer: probeer opnieuw (andere transactie).
                    trans.Rollback()
                Catch ex As Microsoft.Data.SqlClient.SqlException
                    ' A key conflict on attempts 1 to 4 was rolled back above so the loop can
                    ' retry. On attempt 5 a conflict no longer matches that filter, so it ends up
                    ' here or propagates.
                    Return ("", ex.Message)
                End Try
            End Using
        Next
        Return ("", "Geen vrij projectnummer gevonden; probeer opnieuw.")
    End Function


    ''' <summary>
    ''' NULL budget columns read as 0. budget_order_fl is cast to bit so it maps onto
    ''' OpBestelbonnen. An unknown id yields the default result of QuerySingleOrDefaultAsync.
    ''' </summary>
    Public Async Function BudgetAsync(id As String) As Task(Of ProjectBudget) Implements IProjecten.BudgetAsync
        Using db As Microsoft.Data.SqlClient.SqlConnection = Await _db.OpenAsync()
        Return Await db.QuerySingleOrDefaultAsync(Of ProjectBudget)("
SELECT ISNULL(budget_material, 0) AS Materiaal, ISNULL(budget_equipment, 0) AS Materieel, ISNULL(budget_subcontract, 0) AS Onderaanneming,
       ISNULL(budget_extra_cost, 0) AS Diversen, ISNULL(budget_surplus, 0) AS Overschrijding, CAST(ISNULL(budget_order_fl, 0) AS bit) AS OpBestelbonnen
FROM TALTENIX.project WHERE id = @id", New With {.id = id})
        End Using
    End Function

End Class
End Namespace
