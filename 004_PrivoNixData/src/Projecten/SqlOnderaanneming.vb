Imports PrivoNix.Projecten
Imports PrivoNix.Relaties
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten

    ''' <summary>
    ''' Onderaanneming op een project, per onderaannemer (leverancier met een bestelbon op het
    ''' project), naast de vorderingen van SqlVorderingen en op dezelfde manier: het dossier met de
    ''' aftrek per soort (zoals TALTENIX.state), de gekoppelde bestelbonnen als basis, meerwerk of
    ''' extra (zoals project_estimates), de vorderingen (zoals state_project) en hun lijnen (zoals
    ''' state_item), met een lijn per lijn van de gekoppelde bestelbonnen. De ERP maakt de tabellen
    ''' zelf aan.
    ''' </summary>
    Public Class SqlOnderaanneming
        Implements IOnderaanneming

        ''' <summary>
        ''' The database wrapper shared by every method. Each connection comes from it through
        ''' OpenAsync, and its Gebruiker value feeds the user columns through Wie.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase
        ''' <summary>
        ''' This flag belongs to the instance, so each new SqlOnderaanneming runs the create script
        ''' once, on its first successful open. It only becomes True after the script succeeds.
        ''' </summary>
        Private _tabellenKlaar As Boolean

        ''' <summary>
        ''' Each CREATE runs only when OBJECT_ID finds no table, so running the script again is
        ''' harmless. An existing table is never altered, so a column added here will not reach a
        ''' databank that already has the table. The keys nest: project and relation make up a
        ''' dossier, order_id adds a linked order, state_id adds a claim, and seq_nr adds a line
        ''' within that claim.
        ''' </summary>
        Private Const MaakTabellen As String = "
IF OBJECT_ID(N'TALTENIX.erp_onderaanneming', N'U') IS NULL
CREATE TABLE TALTENIX.erp_onderaanneming (
    project_id nvarchar(50) NOT NULL, relation_id int NOT NULL, b_reduction float NOT NULL, m_reduction float NOT NULL, e_reduction float NOT NULL,
    fl_active bit NOT NULL, ts_crea datetime NULL, user_crea nvarchar(15) NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL,
    CONSTRAINT PK_erp_onderaanneming PRIMARY KEY (project_id, relation_id));
IF OBJECT_ID(N'TALTENIX.erp_onderaanneming_bon', N'U') IS NULL
CREATE TABLE TALTENIX.erp_onderaanneming_bon (
    project_id nvarchar(50) NOT NULL, relation_id int NOT NULL, order_id nvarchar(30) NOT NULL, type int NOT NULL,
    ts_crea datetime NULL, user_crea nvarchar(15) NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL,
    CONSTRAINT PK_erp_onderaanneming_bon PRIMARY KEY (project_id, relation_id, order_id));
IF OBJECT_ID(N'TALTENIX.erp_onderaanneming_staat', N'U') IS NULL
CREATE TABLE TALTENIX.erp_onderaanneming_staat (
    project_id nvarchar(50) NOT NULL, relation_id int NOT NULL, state_id int NOT NULL, startdate date NULL, enddate date NULL,
    status int NOT NULL, ok bit NOT NULL, final_state bit NOT NULL, closed bit NOT NULL, remark nvarchar(30) NULL, total_price float NOT NULL,
    ts_crea datetime NULL, user_crea nvarchar(15) NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL,
    CONSTRAINT PK_erp_onderaanneming_staat PRIMARY KEY (project_id, relation_id, state_id));
IF OBJECT_ID(N'TALTENIX.erp_onderaanneming_lijn', N'U') IS NULL
CREATE TABLE TALTENIX.erp_onderaanneming_lijn (
    project_id nvarchar(50) NOT NULL, relation_id int NOT NULL, state_id int NOT NULL, seq_nr int NOT NULL, order_id nvarchar(30) NOT NULL,
    order_seqnr int NOT NULL, type int NOT NULL, call_id nvarchar(50) NULL, descr nvarchar(max) NULL, unit nvarchar(10) NULL, art_id int NOT NULL,
    art_type int NOT NULL, quantity float NOT NULL, unit_price float NOT NULL, quantity_executed float NOT NULL, quantity_previous float NOT NULL,
    perc_del_now int NOT NULL, perc_del_previous int NOT NULL, finished bit NOT NULL, total_line float NOT NULL,
    ts_crea datetime NULL, user_crea nvarchar(15) NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL,
    CONSTRAINT PK_erp_onderaanneming_lijn PRIMARY KEY (project_id, relation_id, state_id, seq_nr));"

        ''' <summary>
        ''' De bestelbonnen van het project met hun soort in het dossier (0 = niet gekoppeld).
        ''' Omschrijving is de referentie van de bon, of anders zijn eerste opmerking.
        ''' </summary>
        Private Const BestelbonSql As String = "
SELECT o.relation_id AS RelatieId, o.id AS Nummer, CAST(o.[date] AS date) AS Datum,
       LTRIM(RTRIM(ISNULL(NULLIF(o.ref, N''), ISNULL(o.remark1, N'')))) AS Omschrijving, ISNULL(o.total_price, 0) AS Bedrag, ISNULL(b.type, 0) AS Soort
FROM TALTENIX.[order] AS o
LEFT JOIN TALTENIX.erp_onderaanneming_bon AS b ON b.project_id = o.project_id AND b.relation_id = o.relation_id AND b.order_id = o.id
WHERE o.project_id = @projectId"

        ''' <summary>De statussen van een vordering van een onderaannemer; de waarde is de plaats in de lijst.</summary>
        Private Shared ReadOnly Statussen As String() = {"Open", "Ontvangen", "Nagekeken", "Betaald"}

        ''' <summary>
        ''' This class adds RelatieId so that one query covering all suppliers can be split per
        ''' dossier in DossiersAsync. Callers only get the base type, through Cast.
        ''' </summary>
        Private Class BonRij
            Inherits OnderaannemingBestelbon
            Public Property RelatieId As Integer
        End Class

        ''' <summary>
        ''' Same role as BonRij, but for the short claim rows read in DossiersAsync.
        ''' </summary>
        Private Class VorderingRij
            Inherits OnderaannemingVorderingKort
            Public Property RelatieId As Integer
        End Class

        ''' <summary>
        ''' Same role as BonRij, but for the purchase invoice rows read in DossiersAsync.
        ''' </summary>
        Private Class AankoopRij
            Inherits OnderaannemingAankoop
            Public Property RelatieId As Integer
        End Class

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' The name is cut to 15 characters to fit the nvarchar(15) user_crea and user_modif
        ''' columns. For example, a 20-character user keeps its first 15, and a missing user gives
        ''' "".
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Dim w = If(_db.Gebruiker, "")
                Return If(w.Length <= 15, w, w.Substring(0, 15))
            End Get
        End Property

        ''' <summary>Opent de databank; de eerste keer maakt ze ook de tabellen aan als ze ontbreken.</summary>
        Private Async Function OpenAsync() As Task(Of SqlConnection)
            Dim conn = Await _db.OpenAsync()
            ' Only the first open of this instance pays for the create script. Later opens return
            ' the connection straight away.
            If Not _tabellenKlaar Then
                Try
                    Await conn.ExecuteAsync(MaakTabellen)
                Catch
                    ' The caller never receives this connection, so it is disposed here before the
                    ' error is rethrown. The flag stays False, so the next open tries the script
                    ' again.
                    conn.Dispose()
                    Throw
                End Try
                ' This is set only after the script succeeded. A failed attempt is therefore
                ' retried.
                _tabellenKlaar = True
            End If
            Return conn
        End Function

        ''' <summary>
        ''' One round trip returns four result sets, and the four ReadAsync calls below must stay in
        ''' the same order as the SELECT statements. Moving or adding a query means moving its read
        ''' as well.
        ''' </summary>
        Public Async Function DossiersAsync(projectId As String) As Task(Of List(Of OnderaannemingDossier)) Implements IOnderaanneming.DossiersAsync
            Using conn = Await OpenAsync()
                ' Dossiers are sorted by their third column, the supplier name. Only linked orders
                ' are read, ordered by type, then date, then number. Purchase invoices count only
                ' for suppliers that have a dossier here. A type 2 invoice is negated and a
                ' missing type counts as 1, so an amount of 100 on a type 2 invoice becomes -100.
                Using lezer = Await conn.QueryMultipleAsync($"
SELECT d.project_id AS ProjectId, d.relation_id AS RelatieId, LTRIM(RTRIM(ISNULL(r.name, N''))) AS Naam, d.b_reduction AS AftrekBasis,
       d.m_reduction AS AftrekMeerwerk, d.e_reduction AS AftrekExtra, d.fl_active AS Actief
FROM TALTENIX.erp_onderaanneming AS d LEFT JOIN TALTENIX.relation AS r ON r.id = d.relation_id
WHERE d.project_id = @projectId ORDER BY 3;
{BestelbonSql} AND b.order_id IS NOT NULL ORDER BY b.type, o.[date], o.id;
SELECT relation_id AS RelatieId, state_id AS Nr, startdate AS Van, enddate AS Tot, total_price AS Totaal, status AS Status, ok AS Goedgekeurd, closed AS Afgesloten
FROM TALTENIX.erp_onderaanneming_staat WHERE project_id = @projectId ORDER BY state_id;
SELECT p.supplier_id AS RelatieId, p.id AS Id, ISNULL(p.invoice_id, N'') AS Nummer, CAST(p.invoice_date AS date) AS Datum,
       CASE WHEN ISNULL(p.type, 1) = 2 THEN -1 ELSE 1 END * ISNULL(p.total_price_excl, 0) AS Excl
FROM TALTENIX.purchase AS p
WHERE p.project_id = @projectId AND p.supplier_id IN (SELECT relation_id FROM TALTENIX.erp_onderaanneming WHERE project_id = @projectId)
ORDER BY p.invoice_date, p.id;", New With {projectId})
                    Dim dossiers = (Await lezer.ReadAsync(Of OnderaannemingDossier)()).ToList()
                    Dim bonnen = (Await lezer.ReadAsync(Of BonRij)()).ToList()
                    Dim vorderingen = (Await lezer.ReadAsync(Of VorderingRij)()).ToList()
                    Dim aankopen = (Await lezer.ReadAsync(Of AankoopRij)()).ToList()
                    ' The stored status is an index into Statussen. For example, 3 gives
                    ' "Betaald", while 4 or a negative value gives an empty text instead of an
                    ' error.
                    For Each v In vorderingen
                        v.StatusTekst = If(v.Status >= 0 AndAlso v.Status < Statussen.Length, Statussen(v.Status), "")
                    Next
                    ' Rows are grouped per dossier in memory. Where keeps the SQL order within
                    ' each group. Claims and invoices of a relation without a dossier row are
                    ' simply not attached anywhere.
                    For Each d In dossiers
                        d.Bestelbonnen = bonnen.Where(Function(b) b.RelatieId = d.RelatieId).Cast(Of OnderaannemingBestelbon)().ToList()
                        d.Vorderingen = vorderingen.Where(Function(v) v.RelatieId = d.RelatieId).Cast(Of OnderaannemingVorderingKort)().ToList()
                        d.Aankoopfacturen = aankopen.Where(Function(a) a.RelatieId = d.RelatieId).Cast(Of OnderaannemingAankoop)().ToList()
                    Next
                    Return dossiers
                End Using
            End Using
        End Function

        ''' <summary>Leveranciers met een bestelbon op het project en nog zonder dossier: (relatie-id, naam).</summary>
        Public Async Function KandidatenAsync(projectId As String) As Task(Of List(Of (Integer, String))) Implements IOnderaanneming.KandidatenAsync
            ' One row comes back per supplier. The name is taken from the relation table, else
            ' from the order itself, and MAX picks one when the orders differ. Orders without a
            ' supplier (null or 0) are skipped, and the result is sorted by name.
            Using conn = Await OpenAsync()
                Return (Await conn.QueryAsync(Of (Integer, String))("
SELECT o.relation_id, MAX(LTRIM(RTRIM(ISNULL(COALESCE(r.name, o.name), N''))))
FROM TALTENIX.[order] AS o LEFT JOIN TALTENIX.relation AS r ON r.id = o.relation_id
WHERE o.project_id = @projectId AND ISNULL(o.relation_id, 0) <> 0
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.erp_onderaanneming AS d WHERE d.project_id = @projectId AND d.relation_id = o.relation_id)
GROUP BY o.relation_id ORDER BY 2", New With {projectId})).ToList()
            End Using
        End Function

        ''' <summary>
        ''' Returns "" when the dossier was created, or a Dutch message when it was not. A new
        ''' dossier starts with all three deductions at 0 and marked active.
        ''' </summary>
        Public Async Function NieuwDossierAsync(projectId As String, relatieId As Integer) As Task(Of String) Implements IOnderaanneming.NieuwDossierAsync
            Using conn = Await OpenAsync()
                Dim p = New With {projectId, relatieId, .wie = Wie}
                ' A supplier can have only one dossier per project, which matches the primary key
                ' of erp_onderaanneming.
                If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.erp_onderaanneming WHERE project_id = @projectId AND relation_id = @relatieId", p) > 0 Then
                    Return "Deze onderaannemer heeft al een dossier op dit project."
                End If
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.erp_onderaanneming (project_id, relation_id, b_reduction, m_reduction, e_reduction, fl_active, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@projectId, @relatieId, 0, 0, 0, 1, GETDATE(), @wie, GETDATE(), @wie)", p)
            End Using
            Return ""
        End Function

        ''' <summary>
        ''' Only the three deductions and the active flag are written. Project and relation identify
        ''' the row and cannot be changed here.
        ''' </summary>
        Public Async Function BewaarDossierAsync(d As OnderaannemingDossier) As Task(Of String) Implements IOnderaanneming.BewaarDossierAsync
            Using conn = Await OpenAsync()
                ' Zero affected rows means no dossier matched project and relation, and that is
                ' reported as a message rather than thrown.
                If Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_onderaanneming SET b_reduction = @b, m_reduction = @m, e_reduction = @e, fl_active = @actief, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId AND relation_id = @relatieId",
                    New With {.projectId = d.ProjectId, .relatieId = d.RelatieId, .b = d.AftrekBasis, .m = d.AftrekMeerwerk, .e = d.AftrekExtra, .actief = d.Actief, .wie = Wie}) = 0 Then
                    Return "Dit dossier bestaat niet (meer)."
                End If
            End Using
            Return ""
        End Function

        ''' <summary>Alle bestelbonnen van deze leverancier op het project, met hun soort (0 = niet gekoppeld).</summary>
        Public Async Function BestelbonnenAsync(projectId As String, relatieId As Integer) As Task(Of List(Of OnderaannemingBestelbon)) Implements IOnderaanneming.BestelbonnenAsync
            ' Unlike the query in DossiersAsync, this one keeps unlinked orders, which show Soort
            ' 0. That lets the caller offer them for linking.
            Using conn = Await OpenAsync()
                Return (Await conn.QueryAsync(Of BonRij)(BestelbonSql & " AND o.relation_id = @relatieId ORDER BY o.[date], o.id",
                                                         New With {projectId, relatieId})).Cast(Of OnderaannemingBestelbon)().ToList()
            End Using
        End Function

        ''' <summary>
        ''' Koppelt de bestelbon als basis, meerwerk of extra, of zet zijn soort; de lijnen ervan in
        ''' de vorderingen die nog open zijn, krijgen de nieuwe soort mee.
        ''' </summary>
        Public Async Function KoppelBestelbonAsync(projectId As String, relatieId As Integer, bestelbon As String, soort As Integer) As Task(Of String) Implements IOnderaanneming.KoppelBestelbonAsync
            Using conn = Await OpenAsync()
                ' The link and the type change on the lines are committed together. The early
                ' return below leaves the Using block without Commit, so the transaction is rolled
                ' back and nothing is written.
                Using tx = conn.BeginTransaction()
                    Dim p = New With {projectId, relatieId, bestelbon, soort, .wie = Wie}
                    ' The order must still belong to this project and this supplier, which
                    ' prevents linking another supplier's order to the dossier.
                    If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.[order] WHERE id = @bestelbon AND project_id = @projectId AND relation_id = @relatieId", p, tx) = 0 Then
                        Return $"Bestelbon {bestelbon} staat niet (meer) op dit project voor deze onderaannemer."
                    End If
                    ' An existing link only gets its new type, and otherwise a link row is
                    ' inserted. Only lines in claims that are not closed take the new type, so
                    ' closed claims keep the type they were made with.
                    Await conn.ExecuteAsync("
IF EXISTS (SELECT 1 FROM TALTENIX.erp_onderaanneming_bon WHERE project_id = @projectId AND relation_id = @relatieId AND order_id = @bestelbon)
    UPDATE TALTENIX.erp_onderaanneming_bon SET type = @soort, ts_modif = GETDATE(), user_modif = @wie
    WHERE project_id = @projectId AND relation_id = @relatieId AND order_id = @bestelbon
ELSE
    INSERT INTO TALTENIX.erp_onderaanneming_bon (project_id, relation_id, order_id, type, ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@projectId, @relatieId, @bestelbon, @soort, GETDATE(), @wie, GETDATE(), @wie);
UPDATE TALTENIX.erp_onderaanneming_lijn SET type = @soort, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId AND relation_id = @relatieId AND order_id = @bestelbon
  AND state_id IN (SELECT state_id FROM TALTENIX.erp_onderaanneming_staat WHERE project_id = @projectId AND relation_id = @relatieId AND closed = 0);", p, tx)
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        ''' <summary>
        ''' Ontkoppelt de bestelbon, zolang er niets op gevorderd is; zijn (lege) lijnen gaan uit
        ''' de vorderingen.
        ''' </summary>
        Public Async Function OntkoppelBestelbonAsync(projectId As String, relatieId As Integer, bestelbon As String) As Task(Of String) Implements IOnderaanneming.OntkoppelBestelbonAsync
            ' Returns "" on success, or the reason the order stays linked.
            Using conn = Await OpenAsync()
                Using tx = conn.BeginTransaction()
                    Dim p = New With {projectId, relatieId, bestelbon}
                    ' Every claim counts here, open or closed. A single line with an executed
                    ' quantity or an amount other than 0 blocks unlinking.
                    If Await conn.ExecuteScalarAsync(Of Integer)("
SELECT COUNT(*) FROM TALTENIX.erp_onderaanneming_lijn WHERE project_id = @projectId AND relation_id = @relatieId AND order_id = @bestelbon
  AND (quantity_executed <> 0 OR total_line <> 0)", p, tx) > 0 Then
                        Return $"Op bestelbon {bestelbon} werd al gevorderd: hij kan niet meer los van de onderaannemer. Zet hem eventueel op een andere soort."
                    End If
                    ' Lines are deleted before the link, both in the same transaction, so no claim
                    ' keeps lines of an order that is no longer linked.
                    Await conn.ExecuteAsync("
DELETE FROM TALTENIX.erp_onderaanneming_lijn WHERE project_id = @projectId AND relation_id = @relatieId AND order_id = @bestelbon;
DELETE FROM TALTENIX.erp_onderaanneming_bon WHERE project_id = @projectId AND relation_id = @relatieId AND order_id = @bestelbon;", p, tx)
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        ''' <summary>
        ''' Returns Nothing when the claim does not exist. Otherwise it returns the header with its
        ''' lines in seq_nr order.
        ''' </summary>
        Public Async Function VorderingAsync(projectId As String, relatieId As Integer, nr As Integer) As Task(Of OnderaannemingVordering) Implements IOnderaanneming.VorderingAsync
            Using conn = Await OpenAsync()
                Using lezer = Await conn.QueryMultipleAsync("
SELECT project_id AS ProjectId, relation_id AS RelatieId, state_id AS Nr, startdate AS Van, enddate AS Tot, status AS Status, ok AS Goedgekeurd,
       closed AS Afgesloten, final_state AS Eindstaat, ISNULL(remark, N'') AS Opmerking
FROM TALTENIX.erp_onderaanneming_staat WHERE project_id = @projectId AND relation_id = @relatieId AND state_id = @nr;
SELECT seq_nr AS Volgnr, order_id AS Bestelbon, order_seqnr AS BestelVolgnr, type AS Soort, ISNULL(call_id, N'') AS Code, ISNULL(descr, N'') AS Omschrijving,
       ISNULL(unit, N'') AS Eenheid, quantity AS Hoeveelheid, unit_price AS Eenheidsprijs, quantity_executed AS Uitgevoerd, quantity_previous AS Vorig,
       perc_del_now AS PercLeveringNu, perc_del_previous AS PercLeveringVorig, finished AS Afgewerkt, art_id AS ArtikelId, art_type AS ArtikelType
FROM TALTENIX.erp_onderaanneming_lijn WHERE project_id = @projectId AND relation_id = @relatieId AND state_id = @nr ORDER BY seq_nr;",
                    New With {projectId, relatieId, nr})
                    Dim v = Await lezer.ReadFirstOrDefaultAsync(Of OnderaannemingVordering)()
                    ' When the header is missing, the second result set is never read, which is
                    ' why this method stops here.
                    If v Is Nothing Then Return Nothing
                    v.Lijnen = (Await lezer.ReadAsync(Of OnderaannemingLijn)()).ToList()
                    Return v
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Maakt en bewaart de volgende vordering: een lijn per lijn van de gekoppelde
        ''' bestelbonnen, met als vorig wat de vorige vordering als uitgevoerd had. De periode
        ''' begint de dag na de vorige (of de eerste van deze maand) en loopt tot het einde van die
        ''' maand. De vorige vorderingen worden afgesloten. Geeft (nr, "") of (0, de reden).
        ''' </summary>
        Public Async Function NieuweVorderingAsync(projectId As String, relatieId As Integer) As Task(Of (Integer, String)) Implements IOnderaanneming.NieuweVorderingAsync
            Using conn = Await OpenAsync()
                Using tx = conn.BeginTransaction()
                    Dim p = New With {projectId, relatieId}
                    ' Without a linked order the new claim would have no lines, so it is refused,
                    ' and the transaction rolls back on return.
                    If Await conn.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.erp_onderaanneming_bon WHERE project_id = @projectId AND relation_id = @relatieId", p, tx) = 0 Then
                        Return (0, "Koppel eerst een bestelbon van deze onderaannemer als basis, meerwerk of extra.")
                    End If
                    ' UPDLOCK with HOLDLOCK keeps the range locked until commit, so two new claims
                    ' cannot get the same number. No claim yet gives the default (0, Nothing).
                    Dim vorige = Await conn.QueryFirstOrDefaultAsync(Of (Nr As Integer, Tot As Date?))("
SELECT TOP (1) state_id, enddate FROM TALTENIX.erp_onderaanneming_staat WITH (UPDLOCK, HOLDLOCK)
WHERE project_id = @projectId AND relation_id = @relatieId ORDER BY state_id DESC", p, tx)
                    ' Claims are numbered consecutively per supplier. The first claim gets 1,
                    ' because no earlier row gives Nr 0.
                    Dim nr = vorige.Nr + 1
                    ' The start is the day after the previous end date. If there is no previous
                    ' claim or it has no end date, the start is the first of the current month.
                    ' For example, a previous end of 31/01 gives a start of 01/02.
                    Dim van = If(vorige.Tot.HasValue, vorige.Tot.Value.Date.AddDays(1), New Date(Date.Today.Year, Date.Today.Month, 1))
                    ' Every earlier open claim is closed first, so only the new claim stays
                    ' editable. The end date is the last day of the start month: a start of 15/03
                    ' gives 31/03, and a start of 01/02 gives 28/02 or 29/02. Lines are numbered
                    ' from 0 by type, order and order line. The unit price is taken from the order
                    ' line's cost price. Both the executed and the previous quantity start at what
                    ' claim nr - 1 had as executed. The previous percentage is that claim's
                    ' current percentage, its finished flag carries over, and the total starts at
                    ' 0.
                    Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_onderaanneming_staat SET closed = 1, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId AND relation_id = @relatieId AND state_id < @nr AND closed = 0;
INSERT INTO TALTENIX.erp_onderaanneming_staat (project_id, relation_id, state_id, startdate, enddate, status, ok, final_state, closed, remark, total_price,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (@projectId, @relatieId, @nr, @van, @tot, 0, 0, 0, 0, N'', 0, GETDATE(), @wie, GETDATE(), @wie);
INSERT INTO TALTENIX.erp_onderaanneming_lijn (project_id, relation_id, state_id, seq_nr, order_id, order_seqnr, type, call_id, descr, unit, art_id, art_type,
    quantity, unit_price, quantity_executed, quantity_previous, perc_del_now, perc_del_previous, finished, total_line, ts_crea, user_crea, ts_modif, user_modif)
SELECT @projectId, @relatieId, @nr, ROW_NUMBER() OVER (ORDER BY b.type, b.order_id, ol.seq_nr) - 1, b.order_id, ol.seq_nr, b.type,
    LEFT(ISNULL(ol.call_id, N''), 50), ISNULL(CAST(ol.descr AS nvarchar(max)), N''), LEFT(ISNULL(ol.unit, N''), 10), ISNULL(ol.art_id, 0), ISNULL(ol.art_type, 0),
    ISNULL(ol.quantity, 0), ISNULL(ol.costprice, 0), ISNULL(v.quantity_executed, 0), ISNULL(v.quantity_executed, 0), 0, ISNULL(v.perc_del_now, 0),
    ISNULL(v.finished, 0), 0, GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.erp_onderaanneming_bon AS b
INNER JOIN TALTENIX.order_line AS ol ON ol.invoice_id = b.order_id
LEFT JOIN TALTENIX.erp_onderaanneming_lijn AS v ON v.project_id = b.project_id AND v.relation_id = b.relation_id AND v.state_id = @nr - 1
    AND v.order_id = b.order_id AND v.order_seqnr = ol.seq_nr
WHERE b.project_id = @projectId AND b.relation_id = @relatieId;",
                        New With {projectId, relatieId, nr, van, .tot = New Date(van.Year, van.Month, 1).AddMonths(1).AddDays(-1), .wie = Wie}, tx)
                    ' Committing here also releases the range lock taken by the UPDLOCK, HOLDLOCK
                    ' read.
                    tx.Commit()
                    Return (nr, "")
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Bewaart de kop en de lijnen van een open vordering, met het te betalen totaal na de
        ''' aftrek die nu op het dossier staat.
        ''' </summary>
        Public Async Function BewaarVorderingAsync(v As OnderaannemingVordering) As Task(Of String) Implements IOnderaanneming.BewaarVorderingAsync
            ' This date check runs before any connection is opened. An open-ended period, with
            ' either date missing, passes.
            If v.Van.HasValue AndAlso v.Tot.HasValue AndAlso v.Tot.Value < v.Van.Value Then Return "De einddatum ligt voor de begindatum."
            Using conn = Await OpenAsync()
                Using tx = conn.BeginTransaction()
                    Dim p = New With {v.ProjectId, v.RelatieId, v.Nr}
                    ' No row leaves Afgesloten Nothing.
                    Dim staat = Await conn.QueryFirstOrDefaultAsync(Of (Afgesloten As Boolean?, Basis As Double, Meerwerk As Double, Extra As Double))("
SELECT s.closed, d.b_reduction, d.m_reduction, d.e_reduction
FROM TALTENIX.erp_onderaanneming_staat AS s
INNER JOIN TALTENIX.erp_onderaanneming AS d ON d.project_id = s.project_id AND d.relation_id = s.relation_id
WHERE s.project_id = @ProjectId AND s.relation_id = @RelatieId AND s.state_id = @Nr", p, tx)
                    If Not staat.Afgesloten.HasValue Then Return $"Vordering {v.Nr} bestaat niet (meer)."
                    ' Only the last claim can still be open, because NieuweVorderingAsync closes
                    ' every earlier one.
                    If staat.Afgesloten.Value Then Return $"Vordering {v.Nr} is afgesloten: enkel de laatste kan je wijzigen."
                    ' This dossier holds only the deductions read from the databank, so the total
                    ' uses the deductions now stored rather than any the caller has edited but not
                    ' saved.
                    Dim dossier As New OnderaannemingDossier With {.AftrekBasis = staat.Basis, .AftrekMeerwerk = staat.Meerwerk, .AftrekExtra = staat.Extra}

                    ' The lines replace the stored ones, renumbered from 0 in list order.
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_onderaanneming_lijn WHERE project_id = @ProjectId AND relation_id = @RelatieId AND state_id = @Nr", p, tx)
                    ' Dapper runs this INSERT once for each element of the list. seq is the list
                    ' index, so the lines come out as 0, 1, 2 and so on. A missing order number or
                    ' description becomes "". Code and unit are cut to their column widths of 50
                    ' and 10, and the line's Bedrag is stored as total_line.
                    Await conn.ExecuteAsync("
INSERT INTO TALTENIX.erp_onderaanneming_lijn (project_id, relation_id, state_id, seq_nr, order_id, order_seqnr, type, call_id, descr, unit, art_id, art_type,
    quantity, unit_price, quantity_executed, quantity_previous, perc_del_now, perc_del_previous, finished, total_line, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@ProjectId, @RelatieId, @Nr, @seq, @bon, @bonSeq, @soort, @code, @descr, @unit, @art, @artType, @q, @up, @uitg, @vorig, @pln, @plv, @af, @bedrag,
    GETDATE(), @wie, GETDATE(), @wie)",
                        v.Lijnen.Select(Function(l, i) New With {v.ProjectId, v.RelatieId, v.Nr, .seq = i, .bon = If(l.Bestelbon, ""), .bonSeq = l.BestelVolgnr,
                            .soort = CInt(l.Soort), .code = Kort(l.Code, 50), .descr = If(l.Omschrijving, ""), .unit = Kort(l.Eenheid, 10), .art = l.ArtikelId,
                            .artType = l.ArtikelType, .q = l.Hoeveelheid, .up = l.Eenheidsprijs, .uitg = l.Uitgevoerd, .vorig = l.Vorig, .pln = l.PercLeveringNu,
                            .plv = l.PercLeveringVorig, .af = l.Afgewerkt, .bedrag = l.Bedrag, .wie = Wie}).ToList(), tx)
                    ' The remark is cut to the 30-character column. The stored total comes from
                    ' the claim's own Totaal, computed with the dossier's deductions.
                    Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_onderaanneming_staat SET startdate = @van, enddate = @tot, status = @status, ok = @ok, final_state = @eind, remark = @opm,
    total_price = @totaal, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @ProjectId AND relation_id = @RelatieId AND state_id = @Nr",
                        New With {v.ProjectId, v.RelatieId, v.Nr, .van = v.Van, .tot = v.Tot, .status = v.Status, .ok = v.Goedgekeurd, .eind = v.Eindstaat,
                                  .opm = Kort(v.Opmerking, 30), .totaal = v.Totaal(dossier), .wie = Wie}, tx)
                    ' The lines and the header are committed together. Either early return above
                    ' rolls back, so the DELETE never takes effect on its own.
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        ''' <summary>Verwijdert de laatste vordering van de onderaannemer; de vorige gaat weer open.</summary>
        Public Async Function VerwijderLaatsteAsync(projectId As String, relatieId As Integer) As Task(Of String) Implements IOnderaanneming.VerwijderLaatsteAsync
            Using conn = Await OpenAsync()
                Using tx = conn.BeginTransaction()
                    Dim p = New With {projectId, relatieId}
                    ' The locked read returns 0 when the supplier has no claim. Because claims are
                    ' numbered consecutively, the highest number is the last claim.
                    Dim nr = Await conn.ExecuteScalarAsync(Of Integer)("
SELECT ISNULL(MAX(state_id), 0) FROM TALTENIX.erp_onderaanneming_staat WITH (UPDLOCK, HOLDLOCK) WHERE project_id = @projectId AND relation_id = @relatieId", p, tx)
                    If nr = 0 Then Return "Er is geen vordering om te verwijderen."
                    ' The last claim's lines go first, then its header, and then claim nr - 1 is
                    ' reopened so that it becomes editable again. When nr is 1, the UPDATE matches
                    ' no row.
                    Await conn.ExecuteAsync("
DELETE FROM TALTENIX.erp_onderaanneming_lijn WHERE project_id = @projectId AND relation_id = @relatieId AND state_id = @nr;
DELETE FROM TALTENIX.erp_onderaanneming_staat WHERE project_id = @projectId AND relation_id = @relatieId AND state_id = @nr;
UPDATE TALTENIX.erp_onderaanneming_staat SET closed = 0, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId AND relation_id = @relatieId AND state_id = @nr - 1;", New With {projectId, relatieId, nr, .wie = Wie}, tx)
                    tx.Commit()
                End Using
            End Using
            Return ""
        End Function

        Public Function StatussenAsync() As Task(Of List(Of Keuze)) Implements IOnderaanneming.StatussenAsync
            ' Waarde is the index in Statussen, which is the same number stored in the status
            ' column. The list is built in memory and handed back as an already completed task.
            Return Task.FromResult(Statussen.Select(Function(t, i) New Keuze With {.Waarde = i, .Tekst = t}).ToList())
        End Function

        ''' <summary>
        ''' Cuts a text to at most n characters and turns Nothing into "". For example, "abcdef"
        ''' with n = 3 gives "abc", while "ab" comes back unchanged.
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            s = If(s, "")
            Return If(s.Length <= n, s, s.Substring(0, n))
        End Function

    End Class

End Namespace
