' Reads and writes dossiers in SQL Server through Dapper: a configurable dossier view, a text
' search, the choice lists for the edit form, a full dossier with its applicants and linked
' documents, saving, and linking a quote. Each public method opens and disposes its own connection
' from _db. The two Friend Shared helpers instead run on a connection and transaction the caller
' owns, so the caller decides when to commit. Dossier tables are addressed as TALTENIX, while the
' code table that supplies status and choice labels is reached through _db.SchemaPrefix.
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Data.Uren
Imports PrivoNix.Data.Documenten
Imports System.Data
Imports PrivoNix.Dossiers
Imports PrivoNix.Lijsten
Imports PrivoNix
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Dossiers
''' <summary>Sql-implementatie van <see cref="IDossiers"/> en <see cref="IWeergavebron"/>.</summary>
Public Class SqlDossiers
    Implements IDossiers, IWeergavebron

    ''' <summary>
    ''' Source of connections, of the SchemaPrefix used for the code table and of the current user
    ''' name that is written into the audit columns.
    ''' </summary>
    Private ReadOnly _db As TaltenixDatabase

    Public Sub New(db As TaltenixDatabase)
        _db = db
    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string, trims it and then cuts it to at most n characters, so
    ''' every value is capped before it is written; for example Kort("  abcdef ", 3) trims to
    ''' "abcdef" and returns "abc".
    ''' </summary>
    Private Shared Function Kort(s As String, n As Int32) As String
        s = (If(s, "")).Trim
        If s.Length <= n Then
            Return s
        End If
        Return s.Substring(0, n)
    End Function


    ''' <summary>
    ''' Each entry pairs a column key and caption with its display kind, a SQL expression and a
    ''' width. The expressions only work with the FROM clause in WeergaveAsync, which defines alias
    ''' d for the dossier and alias c for its status code row. Aanvragers and Projecten join rows
    ''' with FOR XML PATH into a string like ", A, B", and STUFF then removes the first two
    ''' characters to give "A, B"; with no rows the result is NULL and becomes N''.
    ''' </summary>
    Private Function WeergaveCatalogus() As List(Of WeergaveSql)
        Return {
            New WeergaveSql("Nummer", "Nummer", WeergaveSoort.Tekst, "d.id", True, 100, "", False, False),
            New WeergaveSql("Datum", "Datum", WeergaveSoort.Datum, "CAST(d.[date] AS date)", True, 100, "", False, False),
            New WeergaveSql("Omschrijving", "Omschrijving", WeergaveSoort.Tekst, "COALESCE(NULLIF(d.descr, N''), NULLIF(d.name, N''), N'')", True, 240, "", False, False),
            New WeergaveSql("Onderwerp", "Onderwerp", WeergaveSoort.Tekst, "ISNULL(d.subject, N'')", False, 220, "", False, False),
            New WeergaveSql("Aanvragers", "Aanvragers", WeergaveSoort.Tekst,
                "ISNULL(STUFF((SELECT N', ' + ISNULL(a.Relation_name, N'') FROM TALTENIX.dossier_estimate_applicants AS a WHERE a.Dossier_id = d.id " &
                "ORDER BY a.Seqnr FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, N''), N'')", True, 200, "", False, False),
            New WeergaveSql("Offertes", "Offertes", WeergaveSoort.Getal,
                "(SELECT COUNT(*) FROM TALTENIX.estimate AS e WHERE e.dossier_id = d.id)", True, 80, "", False, False),
            New WeergaveSql("Projecten", "Projecten", WeergaveSoort.Tekst,
                "ISNULL(STUFF((SELECT N', ' + p.id FROM TALTENIX.project AS p WHERE p.dossier = d.id " &
                "ORDER BY p.id FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, N''), N'')", True, 120, "", False, False),
            New WeergaveSql("Status", "Status", WeergaveSoort.Tekst, "ISNULL(c.descr_l1, N'')", True, 140, "", False, False),
            New WeergaveSql("Verantwoordelijke", "Verantwoordelijke", WeergaveSoort.Tekst, "ISNULL(d.resource_1, N'')", True, 140, "", False, False),
            New WeergaveSql("Actief", "Actief", WeergaveSoort.Ja_nee, "CAST(ISNULL(d.fl_active, 0) AS bit)", False, 80, "", False, False),
            New WeergaveSql("Start", "Start", WeergaveSoort.Datum, "CAST(d.date_start AS date)", False, 100, "", False, False),
            New WeergaveSql("Aanbesteding", "Aanbesteding", WeergaveSoort.Datum, "CAST(d.date_tender AS date)", False, 110, "", False, False),
            New WeergaveSql("Opvolgen", "Opvolgen op", WeergaveSoort.Datum, "CAST(d.date_followup AS date)", False, 100, "", False, False),
            New WeergaveSql("Herkomst", "Herkomst", WeergaveSoort.Tekst, "ISNULL(d.origin, N'')", False, 140, "", False, False),
            New WeergaveSql("GemaaktOp", "Gemaakt op", WeergaveSoort.Tijdstip, "d.ts_crea", False, 140, "", False, False),
            New WeergaveSql("GewijzigdOp", "Gewijzigd op", WeergaveSoort.Tijdstip, "d.ts_modif", False, 140, "", False, False)}.ToList

    End Function

    ''' <summary>
    ''' Passes on only the Kolom part of each catalog entry, so callers can list the available
    ''' columns without seeing any SQL.
    ''' </summary>
    Public Function WeergaveKolommen() As List(Of WeergaveKolom) Implements IWeergavebron.WeergaveKolommen
        Return WeergaveCatalogus().Select(Function(c) c.Kolom).ToList
    End Function

    ''' <summary>
    ''' Hands the catalog and the requested column keys to SqlWeergave.LaadAsync, together with d.id
    ''' as key, the FROM clause joining status code 60, COALESCE(d.[date], d.ts_crea) as the date
    ''' expression and newest id first as the order; vanaf, maximum and the token are passed through
    ''' unchanged.
    ''' </summary>
    Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As DateTime?, maximum As Int32, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync
        Using conn = Await _db.OpenAsync(annuleer)
            Return Await SqlWeergave.LaadAsync(conn, WeergaveCatalogus(), kolommen,
                 "d.id", $"FROM TALTENIX.dossier AS d LEFT JOIN {_db.SchemaPrefix}code AS c ON c.code = 60 AND c.value = d.status", "",
                 "COALESCE(d.[date], d.ts_crea)", "d.id DESC",
                 vanaf, maximum, annuleer)
        End Using
    End Function

    Public Async Function ZoekAsync(tekst As String, enkelActief As Boolean, maximum As Int32, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of DossierKort)) Implements IDossiers.ZoekAsync
        Dim sql As String =
            $"
SELECT TOP (@maximum) d.id AS Id, COALESCE(NULLIF(d.descr, N''), NULLIF(d.name, N''), N'') AS Omschrijving, CAST(d.[date] AS date) AS Datum,
       ISNULL(c.descr_l1, N'') AS Status, ISNULL(d.resource_1, N'') AS Verantwoordelijke, CAST(ISNULL(d.fl_active, 0) AS bit) AS Actief,
       ISNULL(STUFF((SELECT N', ' + ISNULL(a.Relation_name, N'') FROM TALTENIX.dossier_estimate_applicants AS a WHERE a.Dossier_id = d.id ORDER BY a.Seqnr FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, N''), N'') AS Aanvragers,
       (SELECT COUNT(*) FROM TALTENIX.estimate AS e WHERE e.dossier_id = d.id) AS AantalOffertes,
       ISNULL(STUFF((SELECT N', ' + p.id FROM TALTENIX.project AS p WHERE p.dossier = d.id ORDER BY p.id FOR XML PATH(''), TYPE).value('.', 'nvarchar(max)'), 1, 2, N''), N'') AS Projecten
FROM TALTENIX.dossier AS d
LEFT JOIN {_db.SchemaPrefix}code AS c ON c.code = 60 AND c.value = d.status
WHERE (@actief = 0 OR ISNULL(d.fl_active, 0) <> 0)
  AND (@tekst = N'' OR d.id LIKE N'%' + @tekst + N'%' OR d.descr LIKE N'%' + @tekst + N'%' OR d.name LIKE N'%' + @tekst + N'%'
       OR EXISTS (SELECT 1 FROM TALTENIX.dossier_estimate_applicants AS a WHERE a.Dossier_id = d.id AND a.Relation_name LIKE N'%' + @tekst + N'%')
       OR EXISTS (SELECT 1 FROM TALTENIX.estimate AS e WHERE e.dossier_id = d.id AND e.id = @tekst))
ORDER BY d.id DESC"

        Using conn = Await _db.OpenAsync(annuleer)
            ' The query gets 60 seconds before it times out, and the caller's token can cancel it
            ' while it runs.
            Dim lijst As IEnumerable(Of DossierKort) = Await conn.QueryAsync(Of DossierKort)(New CommandDefinition(sql, New With {.maximum = maximum, .tekst = (If(tekst, "")).Trim, .actief = enkelActief}, commandTimeout:=60, cancellationToken:=annuleer))
            Return lijst.ToList
        End Using
    End Function

    ''' <summary>
    ''' Runs five queries in one batch. The grids must be read in the same order as the SELECTs:
    ''' code 60 gives statuses, 24 types, 84 origins and 46 applicant statuses. The last grid holds
    ''' the distinct trimmed responsible names used on dossiers dated within the past two years.
    ''' </summary>
    Public Async Function KeuzesAsync() As Task(Of DossierKeuzes) Implements IDossiers.KeuzesAsync
        Dim sql As String =
            $"
SELECT value, descr_l1 FROM {_db.SchemaPrefix}code WHERE code = 60 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value, descr_l1 FROM {_db.SchemaPrefix}code WHERE code = 24 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value, descr_l1 FROM {_db.SchemaPrefix}code WHERE code = 84 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT value, descr_l1 FROM {_db.SchemaPrefix}code WHERE code = 46 AND ISNULL(descr_l1, N'') <> N'' ORDER BY value;
SELECT DISTINCT LTRIM(RTRIM(resource_1)) FROM TALTENIX.dossier WHERE ISNULL(resource_1, N'') <> N'' AND [date] >= DATEADD(year, -2, GETDATE()) ORDER BY 1;"

        Using conn = Await _db.OpenAsync(Nothing)
            Using multi As SqlMapper.GridReader = Await conn.QueryMultipleAsync(sql)
                ' Each call consumes the next result set, so the four calls below line up with the
                ' four code queries in order.
                Dim leesCodes = Async Function() (Await multi.ReadAsync(Of (Integer, String))(True)).ToList
                Dim k As New DossierKeuzes
                k.Statussen = (Await leesCodes()).Select(Function(x) (x.Item1, x.Item2)).ToList
                k.Soorten = (Await leesCodes()).Select(Function(x) (x.Item1, x.Item2)).ToList
                k.Herkomsten = (Await leesCodes()).Select(Function(x) (x.Item1, x.Item2)).ToList
                k.AanvragerStatussen = (Await leesCodes()).Select(Function(x) (x.Item1, x.Item2)).ToList
                ' The fifth grid has a single string column, so it is read as plain strings rather
                ' than as tuples.
                k.Verantwoordelijken = (Await multi.ReadAsync(Of String)(True)).ToList
                Return k
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Loads a dossier, its applicants ordered by Seqnr and one list of linked documents. The
    ''' document list is a UNION of quotes, sales quotes, projects and customer orders, each
    ''' labelled with its kind and sorted newest date first. Only quote rows carry an applicant
    ''' sequence number; the other kinds get 0 there, and projects also show 0 as amount.
    ''' </summary>
    Public Async Function HaalAsync(id As String) As Task(Of DossierFiche) Implements IDossiers.HaalAsync
        Dim sql As String =
            $"
SELECT d.id AS Id, ISNULL(d.name, N'') AS Naam, ISNULL(d.descr, N'') AS Omschrijving, ISNULL(d.subject, N'') AS Onderwerp, d.[date] AS Datum,
       d.date_tender AS Aanbesteding, d.date_followup AS Opvolgen, ISNULL(d.status, 0) AS Status, ISNULL(d.[type], 0) AS Soort, ISNULL(d.origin, 0) AS Herkomst,
       ISNULL(d.resource_1, N'') AS Verantwoordelijke, CAST(ISNULL(d.fl_active, 0) AS bit) AS Actief, d.ts_modif AS GewijzigdOp, ISNULL(d.user_modif, N'') AS GewijzigdDoor
FROM TALTENIX.dossier AS d WHERE d.id = @id;
SELECT a.Seqnr AS Volgnr, ISNULL(a.Relation_id, 0) AS RelatieId, ISNULL(a.Relation_name, N'') AS Naam, ISNULL(a.State, 0) AS Status, a.Date_received AS Ontvangen,
       ISNULL(a.Descr, N'') AS Omschrijving, ISNULL(a.ref_cust, N'') AS ReferentieKlant, ISNULL(a.Resource, N'') AS Verantwoordelijke
FROM TALTENIX.dossier_estimate_applicants AS a WHERE a.Dossier_id = @id ORDER BY a.Seqnr;
SELECT N'Offerte' AS Soort, e.id AS Nummer, e.[date] AS Datum, ISNULL(e.name, N'') AS Klant, ISNULL(e.descr, N'') AS Omschrijving, ISNULL(c21.descr_l1, N'') AS Status,
       ISNULL(e.total_price, 0) AS Bedrag, ISNULL(e.dossier_seqnr, 0) AS AanvragerVolgnr
FROM TALTENIX.estimate AS e LEFT JOIN {_db.SchemaPrefix}code AS c21 ON c21.code = 21 AND c21.value = e.status WHERE e.dossier_id = @id
UNION ALL
SELECT N'Verkoopofferte', s.id, s.[date], ISNULL(s.name, N''), COALESCE(NULLIF(s.ref_cust, N''), NULLIF(s.project_name, N''), N''), ISNULL(c56.descr_l1, N''), ISNULL(s.total_price, 0), 0
FROM TALTENIX.sales_estimate AS s LEFT JOIN {_db.SchemaPrefix}code AS c56 ON c56.code = 56 AND c56.value = s.status WHERE s.dossier_id = @id
UNION ALL
SELECT N'Project', p.id, p.[date], ISNULL(p.name, N''), ISNULL(p.descr, N''), ISNULL(c50.descr_l1, N''), 0, 0
FROM TALTENIX.project AS p LEFT JOIN {_db.SchemaPrefix}code AS c50 ON c50.code = 50 AND c50.value = p.state WHERE p.dossier = @id
UNION ALL
SELECT CASE WHEN ISNULL(o.fl_order, 0) <> 0 THEN N'Orderbevestiging' ELSE N'Werkvoorbereiding' END, o.id, o.[date], ISNULL(o.name, N''), ISNULL(o.ref, N''),
       ISNULL(c51.descr_l1, N''), ISNULL(o.total_price_vat_excl, 0), 0
FROM TALTENIX.order_customer AS o LEFT JOIN {_db.SchemaPrefix}code AS c51 ON c51.code = 51 AND c51.value = o.state WHERE o.dossier_id = @id
ORDER BY Datum DESC;"

        Using conn = Await _db.OpenAsync(Nothing)
            Using multi As SqlMapper.GridReader = Await conn.QueryMultipleAsync(sql, New With {.id = id})
                ' An unknown id yields no row, and the method returns Nothing before reading the
                ' applicant and document grids.
                Dim dossier As Dossier = (Await (multi.ReadAsync(Of Dossier)(True))).FirstOrDefault
                If dossier Is Nothing Then
                    Return Nothing
                End If
                ' Applicants are attached to the dossier object itself, while the documents go on
                ' the fiche.
                With dossier : .Aanvragers = (Await multi.ReadAsync(Of Aanvrager)(True)).ToList : End With
                Dim fiche As New DossierFiche With {.Dossier = dossier}
                fiche.Documenten = (Await multi.ReadAsync(Of DossierDocument)(True)).ToList
                Return fiche
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Must run inside the caller's transaction. UPDLOCK with HOLDLOCK keeps the lock taken by MAX
    ''' until that transaction ends, so two writers cannot pick the same number at once. An empty
    ''' table starts at the current year's four digits followed by 000001. Otherwise the candidate
    ''' comes from DocumentNummer.Volgende applied to the highest id. Because MAX works on the
    ''' string id, the ordering is textual.
    ''' </summary>
    Friend Shared Async Function NieuwNummerAsync(conn As SqlConnection, tx As SqlTransaction) As Task(Of String)
        Dim maxId As String = Await conn.ExecuteScalarAsync(Of String)("SELECT MAX(id) FROM TALTENIX.dossier WITH (UPDLOCK, HOLDLOCK)", transaction:=tx)
        Dim kandidaat As String = If(Not String.IsNullOrWhiteSpace(maxId), DocumentNummer.Volgende(maxId, Date.MinValue), Date.Today.ToString("yyyy") & "000001")
        ' Steps past candidates that already exist until a free number is found.
        While Await conn.ExecuteScalarAsync(Of Int32)("SELECT COUNT(*) FROM TALTENIX.dossier WHERE id = @id", New With {.id = kandidaat}, transaction:=tx) > 0
            kandidaat = DocumentNummer.Volgende(kandidaat, Date.MinValue)
        End While
        Return kandidaat
    End Function

    ''' <summary>Nieuwe dossier aanmaken met een eerste aanvrager in één transactie; geeft het dossiernummer terug.</summary>
    Friend Shared Async Function MaakMetAanvragerAsync(conn As SqlConnection, tx As SqlTransaction, omschrijving As String, relatieId As Int32, relatieNaam As String,
                                                       referentieKlant As String, werfadres As Int32, gebruiker As String) As Task(Of String)
        ' The number is taken inside the caller's transaction, so the lock on it holds until the
        ' caller commits or rolls back.
        Dim id As String = Await NieuwNummerAsync(conn, tx)
        ' A nonzero werfadres is read through Teksten.LeesAsync and stored again through
        ' Teksten.BewaarAsync with id 0, and the number it returns becomes the dossier's project
        ' address; zero means no address.
        Dim adres As Int32 = If(werfadres <> 0, Await Teksten.BewaarAsync(conn, tx, 0, Await Teksten.LeesAsync(conn, tx, werfadres), gebruiker), 0)
        ' The new dossier is active, dated today and has status, type and origin 0, with the user
        ' as responsible. Its first applicant gets Seqnr 1 and State 1, and the relation id is
        ' also stored as project_address_relation_id.
        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.dossier (id, name, descr, subject, [date], date_start, status, [type], origin, resource_1, fl_active, project_address, project_address_seq_nr,
                           project_address_relation_id, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, N'', @descr, N'', CAST(GETDATE() AS date), CAST(GETDATE() AS date), 0, 0, 0, @gebruiker, 1, @adres, 0, @relatieId, GETDATE(), @gebruiker, GETDATE(), @gebruiker);
INSERT INTO TALTENIX.dossier_estimate_applicants (Dossier_id, Seqnr, Relation_id, Relation_name, Activity_id, subactivity, detailsubactivity, State, Date_received, Descr, ref_cust,
                                               Estimate_to_function, Estimate_to_seqnr, Copy_to_function, Copy_to_seqnr, Resource, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, 1, @relatieId, @naam, 0, 0, 0, 1, CAST(GETDATE() AS date), @descr, @ref, 0, 0, 0, 0, @gebruiker, GETDATE(), @gebruiker, GETDATE(), @gebruiker);",
            New With {.id = id, .descr = Kort(omschrijving, 255), .relatieId = relatieId, .naam = Kort(relatieNaam, 100), .ref = Kort(referentieKlant, 50), .adres = adres, .gebruiker = Kort(gebruiker, 30)}, transaction:=tx)
        Return id
    End Function

    ''' <summary>
    ''' Returns the dossier id with a message, where an empty message means success. Validation
    ''' errors are returned before any connection is opened.
    ''' </summary>
    Public Async Function BewaarAsync(d As Dossier) As Task(Of (String, String)) Implements IDossiers.BewaarAsync
        If d Is Nothing Then Return ("", "Geen dossier.")
        ' Fails only when description and name together are empty after trimming.
        If (d.Omschrijving & d.Naam).Trim = "" Then Return (d.Id, "Geef het dossier een omschrijving.")
        ' Each applicant must have a relation id or a non-blank name. d.Aanvragers must be set,
        ' because Any is called on it directly.
        If d.Aanvragers.Any(Function(a) a.RelatieId = 0 AndAlso (a.Naam Is Nothing OrElse a.Naam.Trim = "")) Then
            Return (d.Id, "Elke aanvrager heeft een relatie of een naam nodig.")
        End If

        Dim gebruiker As String = Kort(_db.Gebruiker, 30)

        ' Each attempt uses a fresh connection and transaction. Only key conflicts on attempts 1
        ' to 4 are caught and retried; on the fifth attempt any exception reaches the caller.
        For poging As Int32 = 1 To 5
            Using conn = Await _db.OpenAsync(Nothing)
                Using tx = conn.BeginTransaction
                    Try

                        ' ── Hoofdgegevens ───────────────────────────────────────────────────────
                        Dim id As String = d.Id
                        ' Shared by the insert and the update below. vorige carries GewijzigdOp as
                        ' it was loaded, and the update uses it for its concurrency check.
                        Dim param As New With {
                            .descr = Kort(d.Omschrijving, 255), .name = Kort(d.Naam, 100), .subject = Kort(d.Onderwerp, 255),
                            .datum = d.Datum, .tender = d.Aanbesteding, .opvolgen = d.Opvolgen,
                            .Status = d.Status, .Soort = d.Soort, .Herkomst = d.Herkomst,
                            .resource = Kort(d.Verantwoordelijke, 30), .Actief = d.Actief, .gebruiker = gebruiker, .vorige = d.GewijzigdOp}
                        ' An empty Id marks a new dossier; every other value is treated as an
                        ' existing row to update.
                        If id = "" Then
                            ' nieuw: nummer met UPDLOCK/HOLDLOCK tot aan de commit om dubbele nummers te voorkomen
                            id = Await NieuwNummerAsync(conn, tx)
                            ' A new dossier gets date_start equal to its date and no project
                            ' address. The id is added on top of the shared parameters with Also.
                            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.dossier (id, name, descr, subject, [date], date_start, date_tender, date_followup, status, [type], origin, resource_1, fl_active,
                           project_address, project_address_seq_nr, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @name, @descr, @subject, @datum, @datum, @tender, @opvolgen, @Status, @Soort, @Herkomst, @resource, @Actief, 0, 0, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                                New DynamicParameters(param).Also(Sub(x) x.Add("id", id)), transaction:=tx)
                        Else
                            ' Optimistic concurrency: the row is only updated when ts_modif still
                            ' equals the value read earlier, or both are NULL. If someone saved in
                            ' the meantime, or the row is gone, zero rows change. In that case the
                            ' whole transaction is rolled back and the user is told to reopen the
                            ' dossier.
                            Dim aantal As Int32 = Await conn.ExecuteAsync("
UPDATE TALTENIX.dossier SET name = @name, descr = @descr, subject = @subject, [date] = @datum, date_tender = @tender, date_followup = @opvolgen, status = @Status,
    [type] = @Soort, origin = @Herkomst, resource_1 = @resource, fl_active = @Actief, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE id = @id AND (ts_modif = @vorige OR (ts_modif IS NULL AND @vorige IS NULL))",
                                New DynamicParameters(param).Also(Sub(x) x.Add("id", id)), transaction:=tx)
                            If aantal <> 1 Then
                                tx.Rollback()
                                Return (id, "Dit dossier werd intussen gewijzigd (in TALTENIX of door iemand anders). Open het opnieuw.")
                            End If
                        End If

                        ' ── Aanvragers: toevoegen en bijwerken (de 'Seqnr' is het stabiele volgnr per dossier) ───
                        Dim bestaande As List(Of Int32) = (Await conn.QueryAsync(Of Int32)("SELECT Seqnr FROM TALTENIX.dossier_estimate_applicants WHERE Dossier_id = @id", New With {.id = id}, transaction:=tx)).ToList
                        ' verwijderde aanvrager: lukt enkel zonder onderliggende offerte
                        For Each weg In bestaande.Where(Function(s) Not d.Aanvragers.Any(Function(a) a.Volgnr = s))
                            ' Any stored applicant whose Seqnr no longer appears in d.Aanvragers
                            ' is deleted. If a quote still points at that Seqnr, the whole save is
                            ' rolled back, including the header changes made above.
                            If Await conn.ExecuteScalarAsync(Of Int32)("SELECT COUNT(*) FROM TALTENIX.estimate WHERE dossier_id = @id AND dossier_seqnr = @weg", New With {.id = id, .weg = weg}, transaction:=tx) > 0 Then
                                tx.Rollback()
                                Return (d.Id, $"Aanvrager {weg} heeft al een offerte: die kan niet weg.")
                            End If
                            Await conn.ExecuteAsync("DELETE FROM TALTENIX.dossier_estimate_applicants WHERE Dossier_id = @id AND Seqnr = @weg", New With {.id = id, .weg = weg}, transaction:=tx)
                        Next
                        For Each a In d.Aanvragers
                            Dim naam As String = a.Naam
                            ' When a relation is given but no name, the name is taken from the
                            ' relation table inside the same transaction.
                            If a.RelatieId <> 0 AndAlso (naam Is Nothing OrElse naam.Trim = "") Then naam = Await conn.ExecuteScalarAsync(Of String)("SELECT name FROM TALTENIX.relation WHERE id = @r", New With {.r = a.RelatieId}, transaction:=tx)
                            Dim par As New With {.id = id, .RelatieId = a.RelatieId, .naam = Kort(naam, 100),
                                .Status = a.Status, .Ontvangen = a.Ontvangen,
                                .descr = Kort(a.Omschrijving, 255), .ref = Kort(a.ReferentieKlant, 50),
                                .resource = Kort(a.Verantwoordelijke, 30), .gebruiker = gebruiker}
                            ' Volgnr 0, or a Volgnr not found among the stored rows, means a new
                            ' applicant. It gets its Seqnr from Nummering.MaxPlusEenAsync within
                            ' this dossier, and existing Seqnrs are never renumbered.
                            If a.Volgnr = 0 OrElse Not bestaande.Contains(a.Volgnr) Then
                                Dim seq As Int32 = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.dossier_estimate_applicants", "Seqnr", 1, "Dossier_id = @id", New With {.id = id})
                                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.dossier_estimate_applicants (Dossier_id, Seqnr, Relation_id, Relation_name, Activity_id, subactivity, detailsubactivity, State, Date_received, Descr, ref_cust,
                                               Estimate_to_function, Estimate_to_seqnr, Copy_to_function, Copy_to_seqnr, Resource, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @seq, @RelatieId, @naam, 0, 0, 0, @Status, @Ontvangen, @descr, @ref, 0, 0, 0, 0, @resource, GETDATE(), @gebruiker, GETDATE(), @gebruiker)",
                                    New DynamicParameters(par).Also(Sub(x) x.Add("seq", seq)), transaction:=tx)
                                ' The new sequence number is written back into the caller's object
                                ' so a later save updates this row instead of inserting it again.
                                a.Volgnr = seq
                            Else
                                ' Existing applicants are updated in place by dossier id and
                                ' Seqnr, which keeps any quotes pointing at that Seqnr valid.
                                Await conn.ExecuteAsync("
UPDATE TALTENIX.dossier_estimate_applicants SET Relation_id = @RelatieId, Relation_name = @naam, State = @Status, Date_received = @Ontvangen, Descr = @descr, ref_cust = @ref,
    Resource = @resource, ts_modif = GETDATE(), user_modif = @gebruiker
WHERE Dossier_id = @id AND Seqnr = @seq",
                                    New DynamicParameters(par).Also(Sub(x) x.Add("seq", a.Volgnr)), transaction:=tx)
                            End If
                        Next

                        ' d.Id is only filled in after the commit succeeds, so a failed attempt
                        ' leaves a new dossier's Id empty for the next try.
                        tx.Commit()
                        d.Id = id
                        Return (id, "")
                    Catch ex As Exception When Nummering.IsSleutelconflict(ex) AndAlso poging < 5
                        tx.Rollback()
                    End Try
                End Using
            End Using
        Next
        Return (d.Id, "Geen vrij dossiernummer gevonden; probeer opnieuw.")
    End Function

    ''' <summary>
    ''' Points a quote at a dossier and one of its applicants in a single UPDATE without its own
    ''' transaction. The affected row count is ignored, so an unknown quote id changes nothing and
    ''' raises no error.
    ''' </summary>
    Public Async Function KoppelOfferteAsync(offerteId As String, dossierId As String, aanvragerVolgnr As Int32) As Task Implements IDossiers.KoppelOfferteAsync
        Using conn = Await _db.OpenAsync(Nothing)
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.estimate SET dossier_id = @dossierId, dossier_seqnr = @aanvragerVolgnr, ts_modif = GETDATE(), user_modif = @g WHERE id = @offerteId",
                New With {.offerteId = offerteId, .dossierId = dossierId, .aanvragerVolgnr = aanvragerVolgnr, .g = Kort(_db.Gebruiker, 30)})
        End Using
    End Function

End Class
End Namespace
