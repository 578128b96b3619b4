' Records stock movements between stock locations and projects, and serves the lookups that a
' project-material and van-stock screen needs. The three booking methods (to project, return,
' replenish) and the reservation release all run through InTransactieAsync. A validation message
' or an exception there rolls back every row written so far, and an empty string commits. Material
' moves book a stock_history row through SqlVoorraad.BoekAsync and then a matching followup_cost
' line through KostlijnAsync. The read methods each open their own connection and map query
' columns onto result types by alias name.
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Voorraad

    ''' <summary>
    ''' Project and location stock operations for IVoorraadProject, written straight to the TALTENIX
    ''' tables with Dapper on a connection from the shared database object.
    ''' </summary>
    Public Class SqlVoorraadProject
        Implements IVoorraadProject

        ' bronsoort van voorraad- en kostmutaties (kolom source):
        '   1 = handmatig, 6 = uit de voorraad (naar project, aanvullen), 8 = retour naar voorraad
        Private Const BronVoorraad As Integer = 6
        Private Const BronProject As Integer = 8
        Private Const BronHandmatig As Integer = 1

        ''' <summary>
        ''' Supplies the open connections and the logged-in user name written into every user_crea,
        ''' user_modif and booking user field.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Moves material from a stock location onto a project: stock goes down at cost price and a
        ''' positive cost line is added at the customer's standard selling price.
        ''' </summary>
        Public Function NaarProjectAsync(projectId As String, medewerkerId As Integer, lijnen As IEnumerable(Of ProjectMateriaalLijn)) As Task(Of String) Implements IVoorraadProject.NaarProjectAsync
            ' Lines with zero or negative Aantal are dropped without a message, and a null list
            ' counts as empty.
            Dim goede = (If(lijnen, Enumerable.Empty(Of ProjectMateriaalLijn)())).Where(Function(x) x.Aantal > 0).ToList
            ' These three checks run before any connection is opened, so a refused request touches
            ' no data.
            If goede.Count = 0 Then Return Task.FromResult("Geef bij minstens één artikel een aantal.")
            If goede.Any(Function(x) x.ArtType <> 1) Then Return Task.FromResult("Enkel materiaal kan van de voorraad naar een project.")
            ' LocatieId 0 means no location was chosen; each remaining line must name the location
            ' the stock leaves from.
            If goede.Any(Function(x) x.LocatieId = 0) Then Return Task.FromResult("Kies bij elk artikel de locatie waar het vandaan komt.")
            ' Everything inside runs in one transaction. A message returned partway, or a missing
            ' article that throws in ArtikelAsync, undoes the bookings of earlier lines too.
            Return InTransactieAsync(Async Function(conn, tx)
                                         Dim prj = Await ProjectAsync(conn, tx, projectId)
                                         If prj Is Nothing Then Return $"Project {projectId} bestaat niet."
                                         If prj.Vergrendeld Then Return $"Project {projectId} is vergrendeld: er kan niets meer op geboekt worden."
                                         ' de standaard prijsbepaling voor de klant van het project
                                         Dim prijs = Await SqlArtikelen.StandaardPrijsbepalingAsync(conn, tx, prj.Relatie, projectId)
                                         ' Resolved once, before the loop, because every booking
                                         ' of this call is stamped with the same employee name.
                                         Dim medewerker = Await MedewerkerAsync(conn, tx, medewerkerId)
                                         For Each x In goede
                                             Dim art = Await ArtikelAsync(conn, tx, x.ArtId)
                                             ' Applies the project's price rules to this article;
                                             ' only uit.Prijs is used, as the selling price of the
                                             ' cost line.
                                             Dim uit = Prijsregels.Bereken(prijs, art)
                                             ' 1) de voorraad daalt op de gekozen locatie, tegen de kostprijs uit de voorraad
                                             Await SqlVoorraad.BoekAsync(conn, tx, x.ArtId, 1, x.LocatieId, x.Plaats, BronVoorraad, "", 0, art.VoorraadKost, -x.Aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", projectId)
                                             ' Overwrites the user column of the stock_history row
                                             ' with the highest id with the employee name, cut to
                                             ' 50 characters. This relies on the booking just made
                                             ' in this transaction being that row.
                                             Await conn.ExecuteAsync("UPDATE TALTENIX.stock_history SET [user] = LEFT(@wie, 50) WHERE id = (SELECT MAX(id) FROM TALTENIX.stock_history)",
                                                  New With {.wie = medewerker}, tx)
                                             ' 2) verbruikte kost op het project
                                             Await KostlijnAsync(conn, tx, projectId, prj, x.ArtId, art, x.Aantal, art.VoorraadKost, uit.Prijs, prijs.Prijstype, BronVoorraad, x.LocatieId, medewerkerId, True)
                                         Next
                                         ' An empty string tells InTransactieAsync to commit.
                                         Return ""
                                     End Function)
        End Function

        ''' <summary>
        ''' Returns material from a project to a stock location. Stock goes up, and a negative cost
        ''' line is written at the cost and selling price of the article's latest positive cost line
        ''' on the project.
        ''' </summary>
        Public Function RetourAsync(projectId As String, medewerkerId As Integer, lijnen As IEnumerable(Of ProjectMateriaalLijn)) As Task(Of String) Implements IVoorraadProject.RetourAsync
            Dim goede = (If(lijnen, Enumerable.Empty(Of ProjectMateriaalLijn)())).Where(Function(x) x.Aantal > 0).ToList
            If goede.Count = 0 Then Return Task.FromResult("Geef bij minstens één artikel een aantal.")
            ' Unlike NaarProjectAsync, this does not check ArtType here. The lookup below and
            ' KostlijnAsync still treat every line as art_type 1.
            If goede.Any(Function(x) x.LocatieId = 0) Then Return Task.FromResult("Kies bij elk artikel de locatie waar het naartoe gaat.")
            Return InTransactieAsync(Async Function(conn, tx)
                                         Dim prj = Await ProjectAsync(conn, tx, projectId)
                                         If prj Is Nothing Then Return $"Project {projectId} bestaat niet."
                                         If prj.Vergrendeld Then Return $"Project {projectId} is vergrendeld: er kan niets meer op geboekt worden."
                                         Dim medewerker = Await MedewerkerAsync(conn, tx, medewerkerId)
                                         For Each x In goede
                                             Dim art = Await ArtikelAsync(conn, tx, x.ArtId)
                                             ' kost- en verkoopprijs van de laatste positieve kostlijn van dit artikel op het project
                                             Dim laatste = Await conn.QueryFirstOrDefaultAsync(Of (Double, Double, Integer, Integer))("
SELECT TOP (1) ISNULL(costprice, 0), ISNULL(salesprice, 0), ISNULL(price_type, 0), 1 FROM TALTENIX.followup_cost
WHERE project_id = @projectId AND art_id = @ArtId AND art_type = 1 AND ISNULL(quantity, 0) > 0 ORDER BY id DESC",
                                                                                                     New With {projectId, x.ArtId}, tx)
                                             ' The query's fourth column is a constant 1, so it is
                                             ' 1 only when a cost line was found. With no row,
                                             ' QueryFirstOrDefault gives the default tuple (0, 0,
                                             ' 0, 0), so cost falls back to the article's stock
                                             ' cost, and selling price and price type stay 0.
                                             ' Example: last line at 12.40 found, so kost = 12.40;
                                             ' none found with VoorraadKost 11.00, so kost =
                                             ' 11.00.
                                             Dim kost As Double = If(laatste.Item4 = 1, laatste.Item1, art.VoorraadKost)
                                             ' 1) de voorraad stijgt op de gekozen locatie, tegen de kostprijs van die kostlijn
                                             Await SqlVoorraad.BoekAsync(conn, tx, x.ArtId, 1, x.LocatieId, x.Plaats, BronProject, "", 0, kost, x.Aantal, _db.Gebruiker, 0, False, Nothing, Nothing, projectId, "")
                                             ' Same stamping of the newest stock_history row as in
                                             ' NaarProjectAsync. Here the project id sits in the
                                             ' next-to-last booking argument, where
                                             ' NaarProjectAsync puts it in the last;
                                             ' OpProjectAsync finds returns through
                                             ' stock_history.project_id_source with source 8.
                                             Await conn.ExecuteAsync("UPDATE TALTENIX.stock_history SET [user] = LEFT(@wie, 50) WHERE id = (SELECT MAX(id) FROM TALTENIX.stock_history)",
                                                  New With {.wie = medewerker}, tx)
                                             ' 2) teruggenomen kost (negatieve kostlijn) op het project
                                             Await KostlijnAsync(conn, tx, projectId, prj, x.ArtId, art, -x.Aantal, kost, laatste.Item2, laatste.Item3, BronHandmatig, x.LocatieId, medewerkerId, False)
                                         Next
                                         ' Return cost lines use source 1, not 6, and have a
                                         ' negative quantity. OpProjectAsync's delivered totals
                                         ' therefore leave them out twice over.
                                         Return ""
                                     End Function)
        End Function

        ''' <summary>
        ''' Moves stock between two locations, line by line, as a pair of stock bookings at the
        ''' caller's cost price, without any project.
        ''' </summary>
        Public Function AanvullenAsync(naarLocatie As Integer, vanLocatie As Integer, rijen As IEnumerable(Of (ArtId As Integer, ArtType As Integer, Aantal As Double, Kostprijs As Double))) As Task(Of String) Implements IVoorraadProject.AanvullenAsync
            ' Only positive quantities are moved; an all-zero list returns a message instead of an
            ' empty transaction.
            Dim lijnen = rijen.Where(Function(r) r.Aantal > 0).ToList
            If lijnen.Count = 0 Then Return Task.FromResult("Er is niets aan te vullen.")
            ' A source of 0 or the same location as the target is refused, since moving onto
            ' itself would book -x and +x on one place.
            If vanLocatie = 0 OrElse vanLocatie = naarLocatie Then Return Task.FromResult("Kies waar het vandaan komt (een andere locatie).")
            Return InTransactieAsync(Async Function(conn, tx)
                                         For Each r In lijnen
                                             ' Takes the position holding the most stock of this
                                             ' article at the source location. ExecuteScalar
                                             ' yields Nothing when the article has no row there,
                                             ' and the next line turns that into an empty
                                             ' position.
                                             Dim vanPos As String = Await conn.ExecuteScalarAsync(Of String)("SELECT TOP (1) ISNULL(position, N'') FROM TALTENIX.stock_location WHERE location_id = @vanLocatie AND art_id = @ArtId AND art_type = @ArtType ORDER BY qty_on_stock DESC",
                                                                                               New With {.vanLocatie = vanLocatie, r.ArtId, r.ArtType}, tx)
                                             If vanPos Is Nothing Then vanPos = ""
                                             ' Same position lookup for the target location;
                                             ' without a row the stock is booked on an empty
                                             ' position.
                                             Dim naarPos As String = Await conn.ExecuteScalarAsync(Of String)("SELECT TOP (1) ISNULL(position, N'') FROM TALTENIX.stock_location WHERE location_id = @naarLocatie AND art_id = @ArtId AND art_type = @ArtType ORDER BY qty_on_stock DESC",
                                                                                               New With {.naarLocatie = naarLocatie, r.ArtId, r.ArtType}, tx)
                                             If naarPos Is Nothing Then naarPos = ""
                                             ' één verplaatsing: -aantal van de oude locatie, +aantal op de nieuwe (stock_history krijgt 2 lijnen)
                                             Await SqlVoorraad.BoekAsync(conn, tx, r.ArtId, r.ArtType, vanLocatie, vanPos, BronVoorraad, "", 0, r.Kostprijs, -r.Aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
                                             ' Both halves use the same cost price and source 6,
                                             ' so the move leaves the total quantity and value
                                             ' unchanged.
                                             Await SqlVoorraad.BoekAsync(conn, tx, r.ArtId, r.ArtType, naarLocatie, naarPos, BronVoorraad, "", 0, r.Kostprijs, r.Aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
                                         Next
                                         Return ""
                                     End Function)
        End Function

        ''' <summary>
        ''' Deletes the given stock reservations and clears the matching reservation marks on their
        ''' document lines, all in one transaction.
        ''' </summary>
        Public Function VrijgevenAsync(reservaties As IEnumerable(Of ReservatieRij)) As Task(Of String) Implements IVoorraadProject.VrijgevenAsync
            Dim lijst = If(reservaties, Enumerable.Empty(Of ReservatieRij)()).ToList
            If lijst.Count = 0 Then Return Task.FromResult("Kies eerst de reservaties.")
            Return InTransactieAsync(Async Function(conn, tx)
                                         For Each r In lijst
                                             ' Used for the final DELETE; the document updates
                                             ' below build their own parameter objects.
                                             Dim parameters = New With {.ArtId = r.ArtId, .ArtType = r.ArtType, .DocNummer = r.DocNummer, .DocSoort = r.DocSoort, .LocatieId = r.LocatieId, .Plaats = r.Plaats}
                                             ' de reservatie op de documentlijn zelf ook opheffen
                                             If r.DocSoort = 3 OrElse r.DocSoort = 7 Then
                                                 ' Document kinds 3 and 7 keep their reservation on
                                                 ' order_line_customer, so that line's reservation
                                                 ' flag and reserved quantity are zeroed and the
                                                 ' modification is stamped. Every line of that
                                                 ' document for the article is affected.
                                                 Await conn.ExecuteAsync("
UPDATE TALTENIX.order_line_customer SET reservation = 0, qty_reserved = 0, ts_modif = GETDATE(), user_modif = @wie
WHERE invoice_id = @DocNummer AND art_id = @ArtId AND art_type = @ArtType",
                                                                         New With {.DocNummer = r.DocNummer, .ArtId = r.ArtId, .ArtType = r.ArtType, .wie = _db.Gebruiker}, tx)
                                             End If
                                             ' Document kind 6 keeps only a reserved flag on
                                             ' workdoc_material. Other kinds get no document
                                             ' update, only the delete below.
                                             If r.DocSoort = 6 Then
                                                 Await conn.ExecuteAsync("UPDATE TALTENIX.workdoc_material SET fl_reserved = 0 WHERE workdoc_id = @DocNummer AND art_id = @ArtId AND art_type = @ArtType",
                                                                         New With {.DocNummer = r.DocNummer, .ArtId = r.ArtId, .ArtType = r.ArtType}, tx)
                                             End If
                                             ' The ISNULL wrappers let a row whose doc_id,
                                             ' doc_type, location_id or position is NULL match the
                                             ' empty string or 0 that ReservatiesAsync reports for
                                             ' it. Every matching row goes, so duplicates are all
                                             ' removed.
                                             Await conn.ExecuteAsync("
DELETE FROM TALTENIX.stock_reservation WHERE art_id = @ArtId AND art_type = @ArtType AND ISNULL(doc_id, N'') = @DocNummer AND ISNULL(doc_type, 0) = @DocSoort
  AND ISNULL(location_id, 0) = @LocatieId AND ISNULL(position, N'') = @Plaats",
                                                                 parameters, tx)
                                         Next
                                         Return ""
                                     End Function)
        End Function

        ''' <summary>
        ''' Row type for ArtikelAsync, filled by Dapper through the column aliases. The price fields
        ''' inherited from ArtikelPrijzen feed Prijsregels.Bereken.
        ''' </summary>
        Private Class Artikel
            Inherits ArtikelPrijzen

            Public Property Code As String = ""
            Public Property Omschrijving As String = ""
            Public Property Eenheid As String = ""

            ''' <summary>
            ''' Recupel is text while the other fees are numbers; all four are copied unchanged into
            ''' the cost line.
            ''' </summary>
            Public Property Recupel As String = ""
            Public Property RecupelExcl As Double
            Public Property Auvibel As Double
            Public Property Bebat As Double

            ''' <summary>
            ''' Read from material.project_stage and written as the cost line's project_stage.
            ''' </summary>
            Public Property Fase As Integer

            ' de laatst bekende voorraad-kostprijs: nodig om de verbruikte kost op het project in te vullen
            Public Property VoorraadKost As Double
        End Class

        ''' <summary>
        ''' Project header read by ProjectAsync. Bestaat is always 1 when a row comes back, and a
        ''' missing project yields Nothing instead of an instance.
        ''' </summary>
        Private Class ProjectInfo
            Public Property Bestaat As Integer
            Public Property Relatie As Integer
            Public Property Btw As Integer
            Public Property BtwType As Integer
            Public Property Vergrendeld As Boolean
            Public Property Validatie As Integer
            ''' <summary>
            ''' Comes from the project's standard cost values; it is stored in the cost line's
            ''' invoice column.
            ''' </summary>
            Public Property Doorrekenen As Boolean
        End Class

        ''' <summary>Eén kostlijn op het project; de id komt uit de interne teller van followup_cost.</summary>
        Private Async Function KostlijnAsync(conn As SqlConnection, tx As SqlTransaction, projectId As String, prj As ProjectInfo,
                                             artId As Integer, a As Artikel, aantal As Double, kost As Double, verkoop As Double, prijstype As Integer,
                                             bron As Integer, locatie As Integer, medewerker As Integer, voorraadGeboekt As Boolean) As Task
            ' Takes the next id from the followup_cost counter inside the same transaction, so a
            ' rollback also discards the insert that uses it.
            Dim id = Await Nummering.VolgendeTellerAsync(conn, tx, "followup_cost", _db.Gebruiker)
            ' Totals are rounded to 4 decimals, for example kost 2.5 and aantal -3 give
            ' total_costprice -7.5. Employee 0 is stored as NULL, stock_booked is 1 only when the
            ' caller says stock was booked, and art_type is always 1.
            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.followup_cost (id, project_id, art_id, art_type, call_id, descr, quantity, costprice, total_costprice, salesprice, price_type, total_salesprice,
    unit, vat_code, vat_type, [date], document_date, document_id, invoice, project_date, project_stage, source, supplier_id, location_id, stock_booked, employee_id,
    recupel, recupel_excl, auvibel, bebat, validation_type, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @projectId, @artId, 1, @Code, @Omschrijving, @aantal, @kost, ROUND(@kost * @aantal, 4), @verkoop, @prijstype, ROUND(@verkoop * @aantal, 4),
    @Eenheid, @Btw, @BtwType, GETDATE(), GETDATE(), N'', @Doorrekenen, CAST(GETDATE() AS date), @Fase, @bron, 0, @locatie, @geboekt, NULLIF(@medewerker, 0),
    @Recupel, @RecupelExcl, @Auvibel, @Bebat, @Validatie, GETDATE(), @wie, GETDATE(), @wie)",
                                     New With {id, projectId, artId, a.Code, .Omschrijving = a.Omschrijving, aantal, kost, verkoop, prijstype, .Eenheid = a.Eenheid, .Btw = prj.Btw, .BtwType = prj.BtwType, .Doorrekenen = prj.Doorrekenen, .Fase = a.Fase,
                                               bron, .locatie = locatie, .geboekt = If(voorraadGeboekt, 1, 0), medewerker, a.Recupel, a.RecupelExcl, a.Auvibel, a.Bebat, .Validatie = prj.Validatie, .wie = _db.Gebruiker}, tx)
        End Function

        ''' <summary>
        ''' Runs werk on a fresh connection and transaction. The contract is that werk returns ""
        ''' for success or a user message for a refusal; the same string is handed back to the
        ''' caller.
        ''' </summary>
        Private Async Function InTransactieAsync(werk As Func(Of SqlConnection, SqlTransaction, Task(Of String))) As Task(Of String)
            Using conn = Await _db.OpenAsync
                Using tx = conn.BeginTransaction
                    Try
                        Dim fout = Await werk(conn, tx)
                        ' A non-empty message is a validation failure, so everything werk already
                        ' wrote is rolled back instead of committed.
                        If fout = "" Then tx.Commit() Else tx.Rollback()
                        Return fout
                    Catch ex As Exception
                        ' Any exception, such as a missing article or an SQL error, is also rolled
                        ' back and its message returned, so callers get a string and never an
                        ' exception from the booking methods.
                        tx.Rollback()
                        Return ex.Message
                    End Try
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Search list of projects for a picker: at most 30 active, unlocked projects, newest
        ''' first, each with a display text of id, description and customer name.
        ''' </summary>
        Public Async Function ProjectenAsync(tekst As String) As Task(Of List(Of (Nummer As String, Omschrijving As String))) Implements IVoorraadProject.ProjectenAsync
            ' Null becomes empty. Empty text makes @t = N'' true, so the 30 newest projects come
            ' back unfiltered.
            tekst = If(tekst, "").Trim
            Using conn = Await _db.OpenAsync
                ' The text is wrapped in % and matched anywhere in the id, description or customer
                ' name. Wildcard characters typed by the user keep their LIKE meaning.
                Dim rijen = Await conn.QueryAsync(Of (String, String))("
SELECT TOP (30) p.id, p.id + N' · ' + LEFT(ISNULL(p.descr, N''), 60) + CASE WHEN r.name IS NULL THEN N'' ELSE N' · ' + LEFT(r.name, 40) END
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.relation_id
WHERE ISNULL(p.fl_active, 0) = 1 AND ISNULL(p.fl_locked, 0) = 0
  AND (@t = N'' OR p.id LIKE @p OR p.descr LIKE @p OR r.name LIKE @p)
ORDER BY p.ts_crea DESC", New With {.t = tekst, .p = "%" & tekst & "%"})
                Return rijen.ToList
            End Using
        End Function

        Public Async Function OpProjectAsync(projectId As String) As Task(Of List(Of ProjectVoorraadRij)) Implements IVoorraadProject.OpProjectAsync
            ' per artikel wat uit de voorraad naar het project ging (kostlijnen met bron 6)
            ' en wat terug naar de voorraad kwam (voorraadboekingen met bron 8)
            Const sql = "
WITH g AS (
    SELECT f.art_id, SUM(ISNULL(f.quantity, 0)) AS Geleverd, SUM(ISNULL(f.total_costprice, 0)) AS Kost, MAX(f.[date]) AS Laatste
    FROM TALTENIX.followup_cost AS f WHERE f.project_id = @projectId AND f.source = 6 AND f.art_type = 1 AND ISNULL(f.quantity, 0) > 0 GROUP BY f.art_id),
r AS (
    SELECT h.art_id, SUM(ISNULL(h.quantity, 0)) AS Retour, MAX(h.[date]) AS Laatste
    FROM TALTENIX.stock_history AS h WHERE h.project_id_source = @projectId AND h.source = 8 AND h.art_type = 1 GROUP BY h.art_id)
SELECT COALESCE(g.art_id, r.art_id) AS ArtId, 1 AS ArtType, ISNULL(m.call_id, N'') AS Code, LEFT(ISNULL(m.descr_l1, N''), 200) AS Omschrijving, ISNULL(m.unit, N'') AS Eenheid,
       ISNULL(g.Geleverd, 0) AS Geleverd, ISNULL(r.Retour, 0) AS Retour, ISNULL(g.Kost, 0) AS Kost,
       CAST(CASE WHEN ISNULL(r.Laatste, '19000101') > ISNULL(g.Laatste, '19000101') THEN r.Laatste ELSE g.Laatste END AS date) AS LaatsteDatum
FROM g FULL JOIN r ON r.art_id = g.art_id
LEFT JOIN TALTENIX.material AS m ON m.id = COALESCE(g.art_id, r.art_id)
ORDER BY m.call_id"
            ' The FULL JOIN keeps articles that were only delivered or only returned. LaatsteDatum
            ' takes the later of the two dates, with 1900-01-01 standing in for a missing side.
            Using conn = Await _db.OpenAsync
                Dim rijen = Await conn.QueryAsync(Of ProjectVoorraadRij)(sql, New With {.projectId = projectId})
                Return rijen.ToList
            End Using
        End Function

        ''' <summary>
        ''' Lists every location and position that holds a stock row for the article, as material
        ''' lines ready to pick a source from.
        ''' </summary>
        Public Async Function LiggingAsync(artId As Integer, artType As Integer) As Task(Of List(Of ProjectMateriaalLijn)) Implements IVoorraadProject.LiggingAsync
            ' de standaardplaats eerst, dan de standaardlocatie, dan de rest; meeste voorraad bovenaan
            Const sql = "
SELECT s.art_id AS ArtId, s.art_type AS ArtType, s.location_id AS LocatieId, ISNULL(l.location, N'') AS Locatie, ISNULL(s.position, N'') AS Plaats,
       ISNULL(s.qty_on_stock, 0) AS Beschikbaar
FROM TALTENIX.stock_location AS s LEFT JOIN TALTENIX.location AS l ON l.id = s.location_id
WHERE s.art_id = @artId AND s.art_type = @artType
ORDER BY CASE WHEN ISNULL(s.fl_default, 0) <> 0 THEN 0 WHEN ISNULL(l.fl_default, 0) <> 0 THEN 1 ELSE 2 END, s.qty_on_stock DESC"
            Using conn = Await _db.OpenAsync
                ' Beschikbaar is the raw qty_on_stock, so zero or negative stock rows are listed
                ' too.
                Dim rijen = Await conn.QueryAsync(Of ProjectMateriaalLijn)(sql, New With {.ArtId = artId, .ArtType = artType})
                Return rijen.ToList
            End Using
        End Function

        ''' <summary>
        ''' Lists each location that is a vehicle or has at least one active employee assigned. For
        ''' each it gives the employee names, the number of articles in stock, their value at stock
        ''' cost price, and how many minimum settings are not met.
        ''' </summary>
        Public Async Function BestelwagensAsync() As Task(Of List(Of Bestelwagen)) Implements IVoorraadProject.BestelwagensAsync
            Const sql = "
SELECT l.id AS LocatieId, ISNULL(l.location, N'') AS Naam, CAST(ISNULL(l.fl_IsVehicle, 0) AS bit) AS IsVoertuig,
       ISNULL(STUFF((SELECT N', ' + LTRIM(RTRIM(e.name)) FROM TALTENIX.employee AS e WHERE e.location_id = l.id AND ISNULL(e.fl_active, 0) = 1 ORDER BY e.name FOR XML PATH(N'')), 1, 2, N''), N'') AS Techniekers,
       (SELECT COUNT(*) FROM TALTENIX.stock_location AS s WHERE s.location_id = l.id AND ISNULL(s.qty_on_stock, 0) > 0) AS Artikels,
       ISNULL((SELECT SUM(ISNULL(s.qty_on_stock, 0) * ISNULL(st.costprice, 0)) FROM TALTENIX.stock_location AS s
               JOIN TALTENIX.stock AS st ON st.art_id = s.art_id AND st.art_type = s.art_type WHERE s.location_id = l.id AND ISNULL(s.qty_on_stock, 0) > 0), 0) AS Waarde,
       (SELECT COUNT(*) FROM TALTENIX.stock_loc AS m
        WHERE m.location_id = l.id AND ISNULL(m.minimum, 0) > 0
          AND ISNULL((SELECT SUM(ISNULL(s.qty_on_stock, 0)) FROM TALTENIX.stock_location AS s WHERE s.location_id = l.id AND s.art_id = m.art_id AND s.art_type = m.art_type), 0) < m.minimum) AS Aanvullen
FROM TALTENIX.location AS l
WHERE ISNULL(l.fl_IsVehicle, 0) <> 0 OR EXISTS (SELECT 1 FROM TALTENIX.employee AS e WHERE e.location_id = l.id AND ISNULL(e.fl_active, 0) = 1)
ORDER BY l.location"
            ' In the query, FOR XML PATH concatenates ", name" items and STUFF strips the first
            ' separator. Aanvullen counts per article: a minimum of 5 with 2 and 1 on two
            ' positions gives a total of 3 < 5, so it counts once.
            Using conn = Await _db.OpenAsync
                Dim rijen = Await conn.QueryAsync(Of Bestelwagen)(sql)
                Return rijen.ToList
            End Using
        End Function

        ''' <summary>
        ''' Suggests a supply location for a van: one that is not a vehicle, has no active employee,
        ''' and has positive stock of articles the van has a stock row or a min/max row for.
        ''' </summary>
        Public Async Function BronVoorWagenAsync(locatieId As Integer) As Task(Of Integer) Implements IVoorraadProject.BronVoorWagenAsync
            ' een andere locatie (geen wagen, geen technieker) met voorraad van artikels die deze wagen heeft of nodig heeft; 0 = niets gevonden
            Const sql As String = "
SELECT TOP (1) s.location_id
FROM TALTENIX.stock_location AS s INNER JOIN TALTENIX.location AS l ON l.id = s.location_id
WHERE s.location_id <> @locatieId AND ISNULL(l.fl_IsVehicle, 0) = 0
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.employee AS e WHERE e.location_id = l.id AND ISNULL(e.fl_active, 0) = 1)
  AND ISNULL(s.qty_on_stock, 0) > 0
  AND EXISTS (SELECT 1 FROM TALTENIX.stock_location AS w WHERE w.location_id = @locatieId AND w.art_id = s.art_id AND w.art_type = s.art_type
              UNION ALL SELECT 1 FROM TALTENIX.stock_loc AS m WHERE m.location_id = @locatieId AND m.art_id = s.art_id AND m.art_type = s.art_type)
GROUP BY s.location_id ORDER BY COUNT(*) DESC, SUM(s.qty_on_stock) DESC"
            Using conn = Await _db.OpenAsync
                ' The location with the most matching article rows wins, ties go to the larger
                ' total stock. ExecuteScalar(Of Integer) gives 0 when no row matches, which
                ' callers read as nothing found.
                Return Await conn.ExecuteScalarAsync(Of Integer)(sql, New With {.locatieId = locatieId})
            End Using
        End Function

        ''' <summary>
        ''' Rows for one van: every article with non-zero stock there or a minimum or maximum set,
        ''' with stock position, van stock, min/max, cost price and warehouse stock.
        ''' </summary>
        Public Async Function WagenAsync(locatieId As Integer, Optional magazijnId As Integer = 0) As Task(Of List(Of WagenRij)) Implements IVoorraadProject.WagenAsync
            ' (wat er al is, met min/max, kostprijs en de voorraad in het magazijn)
            Const sql = "
WITH magazijn AS (SELECT TOP (1) id FROM TALTENIX.location WHERE (@magazijnId <> 0 AND id = @magazijnId) OR (@magazijnId = 0 AND ISNULL(fl_default, 0) <> 0) ORDER BY id),
a AS (
    SELECT art_id, art_type FROM TALTENIX.stock_location WHERE location_id = @locatieId AND ISNULL(qty_on_stock, 0) <> 0
    UNION SELECT art_id, art_type FROM TALTENIX.stock_loc WHERE location_id = @locatieId AND (ISNULL(minimum, 0) > 0 OR ISNULL(maximum, 0) > 0))
SELECT a.art_id AS ArtId, a.art_type AS ArtType, ISNULL(st.call_id, N'') AS Code, LEFT(ISNULL(st.descr_l1, N''), 200) AS Omschrijving, ISNULL(st.unit, N'') AS Eenheid,
       ISNULL((SELECT TOP (1) s.position FROM TALTENIX.stock_location AS s WHERE s.location_id = @locatieId AND s.art_id = a.art_id AND s.art_type = a.art_type ORDER BY s.qty_on_stock DESC), N'') AS Plaats,
       ISNULL((SELECT SUM(ISNULL(s.qty_on_stock, 0)) FROM TALTENIX.stock_location AS s WHERE s.location_id = @locatieId AND s.art_id = a.art_id AND s.art_type = a.art_type), 0) AS InWagen,
       ISNULL(m.minimum, 0) AS Minimum, ISNULL(m.maximum, 0) AS Maximum,
       ISNULL((SELECT SUM(ISNULL(s.qty_on_stock, 0)) FROM TALTENIX.stock_location AS s WHERE s.location_id = (SELECT id FROM magazijn) AND s.art_id = a.art_id AND s.art_type = a.art_type), 0) AS InMagazijn,
       ISNULL(st.costprice, 0) AS Kostprijs
FROM a LEFT JOIN TALTENIX.stock AS st ON st.art_id = a.art_id AND st.art_type = a.art_type
LEFT JOIN TALTENIX.stock_loc AS m ON m.art_id = a.art_id AND m.art_type = a.art_type AND m.location_id = @locatieId
ORDER BY st.call_id"
            Using conn = Await _db.OpenAsync
                ' With magazijnId 0 the warehouse is the default location with the lowest id. If
                ' none exists, the warehouse subquery yields NULL and InMagazijn is 0 for every
                ' row.
                Dim rijen = Await conn.QueryAsync(Of WagenRij)(sql, New With {.locatieId = locatieId, .magazijnId = magazijnId})
                Return rijen.ToList
            End Using
        End Function

        ''' <summary>
        ''' Saves the minimum and maximum of each row for one location in a single transaction.
        ''' </summary>
        Public Async Function BewaarMinMaxAsync(locatieId As Integer, rijen As IEnumerable(Of WagenRij)) As Task Implements IVoorraadProject.BewaarMinMaxAsync
            Using conn = Await _db.OpenAsync
                Using tx = conn.BeginTransaction
                    ' If an exception is thrown here, the Using disposes the uncommitted
                    ' transaction, which rolls back the rows already saved.
                    For Each r In rijen
                        ' Negative values are clamped to 0. An existing row is updated even to
                        ' 0/0, but a new row is only inserted when min or max is non-zero, so
                        ' clearing an unknown article writes nothing.
                        Await conn.ExecuteAsync("
UPDATE TALTENIX.stock_loc SET minimum = @Minimum, maximum = @Maximum WHERE art_id = @ArtId AND art_type = @ArtType AND location_id = @locatieId;
IF @@ROWCOUNT = 0 AND (@Minimum <> 0 OR @Maximum <> 0)
    INSERT INTO TALTENIX.stock_loc (art_id, art_type, location_id, minimum, maximum, fl_under_minimum_mark, fl_over_maximum_mark)
    VALUES (@ArtId, @ArtType, @locatieId, @Minimum, @Maximum, 0, 0);",
                                                New With {.ArtId = r.ArtId, .ArtType = r.ArtType, .locatieId = locatieId,
                                                          .Minimum = Math.Max(0, r.Minimum), .Maximum = Math.Max(0, r.Maximum)}, tx)
                    Next
                    ' Commits only after every row has been written.
                    tx.Commit()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Lists stock reservations with article, document, project, customer and location details,
        ''' narrowed by the filter.
        ''' </summary>
        Public Async Function ReservatiesAsync(filter As ReservatieFilter) As Task(Of List(Of ReservatieRij)) Implements IVoorraadProject.ReservatiesAsync
            ' The condition is one of three fixed SQL fragments chosen by the enum. Overdue
            ' excludes reservations without an end date, while still-needed includes them; any
            ' other filter value lists everything.
            Dim voorwaarde = If(filter = ReservatieFilter.Achterstallig, "r.date_to < CAST(GETDATE() AS date)",
                If(filter = ReservatieFilter.NogNodig, "(r.date_to IS NULL OR r.date_to >= CAST(GETDATE() AS date))", "1 = 1"))
            Dim sql = $"
SELECT r.art_id AS ArtId, r.art_type AS ArtType, ISNULL(st.call_id, N'') AS Code, LEFT(ISNULL(st.descr_l1, N''), 200) AS Omschrijving,
       ISNULL(r.doc_type, 0) AS DocSoort, ISNULL(r.doc_id, N'') AS DocNummer, ISNULL(r.projectnr, N'') AS ProjectId, ISNULL(rel.name, N'') AS Klant,
       ISNULL(r.location_id, 0) AS LocatieId, ISNULL(l.location, N'') AS Locatie, ISNULL(r.position, N'') AS Plaats, ISNULL(r.qty_reserved, 0) AS Aantal,
       CAST(r.date_from AS date) AS Van, CAST(r.date_to AS date) AS Tot
FROM TALTENIX.stock_reservation AS r
LEFT JOIN TALTENIX.stock AS st ON st.art_id = r.art_id AND st.art_type = r.art_type
LEFT JOIN TALTENIX.location AS l ON l.id = r.location_id
LEFT JOIN TALTENIX.relation AS rel ON rel.id = r.relation_id
WHERE {voorwaarde}
ORDER BY r.date_to, r.doc_id"
            Using conn = Await _db.OpenAsync
                ' Ordered by end date, so reservations without a date_to come first in SQL
                ' Server's ascending order.
                Dim rijen = Await conn.QueryAsync(Of ReservatieRij)(sql)
                Return rijen.ToList
            End Using
        End Function

        ''' <summary>
        ''' Loads one material article with its prices, fees, stage and current stock cost inside
        ''' the caller's transaction, and throws when it does not exist.
        ''' </summary>
        Private Shared Async Function ArtikelAsync(conn As SqlConnection, tx As SqlTransaction, artId As Integer) As Task(Of Artikel)
            ' de prijsvelden van ArtikelPrijzen (verkoopprijzen en groepstoeslag/-kortingen)
            Const prijsvelden As String = "
    ISNULL(m.sales_price_1, 0) AS Verkoopprijs1, ISNULL(m.sales_price_2, 0) AS Verkoopprijs2, ISNULL(m.sales_price_3, 0) AS Verkoopprijs3,
    ISNULL(g.factor_material, 0) AS GroepToeslag, ISNULL(g.reduction_1, 0) AS GroepKorting1, ISNULL(g.reduction_2, 0) AS GroepKorting2,
    ISNULL(g.reduction_3, 0) AS GroepKorting3, ISNULL(g.reduction_4, 0) AS GroepKorting4, ISNULL(g.reduction_5, 0) AS GroepKorting5"
            ' VoorraadKost is the cost price of the stock row for art_type 1, falling back to
            ' material.costprice when no stock row exists or its cost is NULL.
            Dim rij = Await conn.QueryFirstOrDefaultAsync(Of Artikel)($"
SELECT ISNULL(m.call_id, N'') AS Code, LEFT(ISNULL(m.descr_l1, N''), 255) AS Omschrijving, ISNULL(m.unit, N'') AS Eenheid,
       ISNULL(m.catalog_price, 0) AS Catalogusprijs, ISNULL(m.costprice, 0) AS Kostprijs, {prijsvelden},
       ISNULL(m.recupel, N'') AS Recupel, ISNULL(m.recupel_excl, 0) AS RecupelExcl, ISNULL(m.auvibel, 0) AS Auvibel, ISNULL(m.bebat, 0) AS Bebat,
       ISNULL(m.project_stage, 0) AS Fase,
       ISNULL((SELECT TOP (1) s.costprice FROM TALTENIX.stock AS s WHERE s.art_id = m.id AND s.art_type = 1), ISNULL(m.costprice, 0)) AS VoorraadKost
FROM TALTENIX.material AS m LEFT JOIN TALTENIX.[group] AS g ON g.id = m.group_id WHERE m.id = @artId",
                                                                                      New With {artId}, tx)
            ' Thrown inside InTransactieAsync, this becomes the returned message and rolls back
            ' the whole booking.
            If rij Is Nothing Then Throw New InvalidOperationException($"Artikel {artId} bestaat niet (meer).")
            Return rij
        End Function

        ''' <summary>
        ''' Resolves the name used to stamp stock_history rows.
        ''' </summary>
        Private Async Function MedewerkerAsync(conn As SqlConnection, tx As SqlTransaction, id As Integer) As Task(Of String)
            ' de naam van de medewerker; 0 = de aangemelde gebruiker
            If id = 0 Then Return _db.Gebruiker
            ' Read within the transaction so it sees the same connection state as the bookings.
            Dim naam = Await conn.ExecuteScalarAsync(Of String)("SELECT LTRIM(RTRIM(name)) FROM TALTENIX.employee WHERE id = @id", New With {id}, tx)
            ' An id with no employee row also falls back to the logged-in user name.
            Return If(naam, _db.Gebruiker)
        End Function

        ''' <summary>
        ''' Reads the project header with its standard cost values; returns Nothing when the project
        ''' id does not exist.
        ''' </summary>
        Private Shared Async Function ProjectAsync(conn As SqlConnection, tx As SqlTransaction, projectId As String) As Task(Of ProjectInfo)
            Const sql = "
SELECT 1 AS Bestaat, ISNULL(p.relation_id, 0) AS Relatie, ISNULL(p.vat_code, 0) AS Btw, ISNULL(p.vat_type, 0) AS BtwType,
       CAST(ISNULL(p.fl_locked, 0) AS bit) AS Vergrendeld, ISNULL(s.validationtype, 0) AS Validatie, CAST(ISNULL(s.invoice_materials, 0) AS bit) AS Doorrekenen
FROM TALTENIX.project AS p LEFT JOIN TALTENIX.followup_cost_standardvalues AS s ON s.project_id = p.id WHERE p.id = @projectId"
            ' The LEFT JOIN keeps projects without standard cost values, with validation 0 and
            ' invoicing off. With several such rows, only the first row returned is used.
            Return Await conn.QueryFirstOrDefaultAsync(Of ProjectInfo)(sql, New With {projectId}, tx)
        End Function

    End Class

End Namespace
