' Stores user-defined tables in SQL Server: one definition table, one field table and one generic
' row table whose values sit in a JSON column, plus one view per table that unpacks that JSON into
' typed columns. Every public call except ViewsMogelijkAsync opens its connection through
' OpenAsync, which creates the three tables on a write or checks for them on a read, and caches
' the answer in _bestaat. While _bestaat is False, reads return empty results. Saving a definition
' runs in a transaction, then reloads it and rebuilds its view. Saving a row first normalises the
' values against the field definitions and serialises them through MaakJson. Exporteer, LeesExport
' and LeesExportKnoppen carry a definition and its buttons between databases as JSON text.
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports PrivoNix.Eigen
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Eigen

    ''' <summary>
    ''' SQL-uitvoering van de eigen tabellen: de metatabellen, de generieke rijen in JSON,
    ''' de dynamische view per tabel, JSON-export/-import en de transactionele schrijfaanroepen.
    ''' </summary>
    Public Class SqlEigenTabellen
        Implements IEigenTabellen

        ''' <summary>
        ''' Supplies the connections and the logged-in user name (Gebruiker) used in the audit
        ''' columns.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        ''' <summary>
        ''' Bestaan de eigen tabellen al in de database? Wordt eenmalig nagegaan; zonder tabellen
        ''' geven de leesaanroepen een lege uitkomst.
        ''' </summary>
        Private _bestaat As Boolean

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Wie er een rij schrijft — de ingelogde gebruiker, ingekort op 50 (audit-kolom).
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                ' A missing user becomes "" so Length can be read; the 50-character cut matches
                ' user_crea and user_modif, which are nvarchar(50).
                Dim g = If(_db.Gebruiker, "")
                Return If(g.Length <= 50, g, g.Substring(0, 50))
            End Get
        End Property

        ''' <summary>De categorie — in hoofdletters, ingekort op 50; leeg wordt "EIGEN".</summary>
        Private Shared Function Groep(g As String) As String
            ' Example: " project " becomes "PROJECT", while Nothing or only spaces becomes
            ' "EIGEN"; the 50-character cut matches the groep column, nvarchar(50).
            Dim s = If(g, "").Trim().ToUpperInvariant()
            If s = "" Then s = "EIGEN"
            Return If(s.Length <= 50, s, s.Substring(0, 50))
        End Function


        ' --- de tabellen zelf --------------------------------------------------

        ' Hulpklassen voor de lees-queries: de kolomnamen lopen gelijk met de properties,
        ' zodat Dapper ze rechtstreeks zet.
        Private Class VeldDto
            Public Property Id As Integer
            ''' <summary>
            ''' LeesTabellenAsync uses this to hand each field to its own table after one query for
            ''' all fields.
            ''' </summary>
            Public Property TabelId As Integer
            Public Property Sleutel As String = ""
            Public Property Label As String = ""
            Public Property Soort As String = ""
            ''' <summary>
            ''' Holds the choices as one newline-joined text; the query turns NULL into "".
            ''' </summary>
            Public Property Keuzes As String = ""
            Public Property Verplicht As Boolean
            Public Property InLijst As Boolean
            Public Property Volgorde As Integer
        End Class

        ''' <summary>Alle definities, in volgorde, inclusief de velden en het aantal rijen.</summary>
        Public Async Function TabellenAsync(Optional ookInactief As Boolean = False, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of EigenTabel)) _
            Implements IEigenTabellen.TabellenAsync

            ' With maken False, OpenAsync only checks whether the tables exist and never creates
            ' them; _bestaat is read after opening because OpenAsync sets it.
            Using conn = Await OpenAsync(False, annuleer)
                ' Before the tables exist, callers get an empty list instead of an error about a
                ' missing object.
                If Not _bestaat Then Return New List(Of EigenTabel)()
                Return Await LeesTabellenAsync(conn, ookInactief, Nothing, annuleer)
            End Using
        End Function

        ''' <summary>De definities met hun velden, op een open verbinding.</summary>
        Private Shared Async Function LeesTabellenAsync(conn As SqlConnection, ookInactief As Boolean, tx As SqlTransaction, annuleer As Threading.CancellationToken) As Task(Of List(Of EigenTabel))
            ' Reads all definitions in one query, with a subquery counting each table's rows. When
            ' @ook is 1 the filter also lets inactive tables through. Results are sorted by
            ' volgorde, then by naam.
            Dim tabellen = (Await conn.QueryAsync(Of EigenTabel)(New CommandDefinition("
SELECT t.id AS Id, t.sleutel AS Sleutel, t.naam AS Naam, t.enkelvoud AS Enkelvoud, ISNULL(t.omschrijving, N'') AS Omschrijving, t.groep AS Groep,
       ISNULL(t.icoon, N'') AS Icoon, t.koppeling AS Koppeling, t.in_menu AS InMenu, t.enkel_beheerders AS EnkelBeheerders, t.volgorde AS Volgorde,
       t.actief AS Actief, (SELECT COUNT(*) FROM TALTENIX.erp_eigen_rij AS r WHERE r.tabel_id = t.id) AS AantalRijen
FROM TALTENIX.erp_eigen_tabel AS t WHERE @ook = 1 OR t.actief = 1 ORDER BY t.volgorde, t.naam",
                New With {.ook = If(ookInactief, 1, 0)}, tx, cancellationToken:=annuleer))).ToList()

            ' Reads all fields of all tables in a single query instead of one query per table.
            ' Sorting by volgorde and then id means the Where in the loop below already yields
            ' each table's fields in display order.
            Dim velden = (Await conn.QueryAsync(Of VeldDto)(New CommandDefinition("
SELECT id AS Id, tabel_id AS TabelId, sleutel AS Sleutel, label AS Label, soort AS Soort, ISNULL(keuzes, N'') AS Keuzes, verplicht AS Verplicht,
       in_lijst AS InLijst, volgorde AS Volgorde
FROM TALTENIX.erp_eigen_veld ORDER BY tabel_id, volgorde, id",
                Nothing, tx, cancellationToken:=annuleer))).ToList()

            For Each t In tabellen
                ' Copied into a local so the lambda below compares against this iteration's table.
                Dim tabel = t
                ' A table with no fields gets an empty list, not Nothing.
                t.Velden = velden.Where(Function(v) v.TabelId = tabel.Id).
                    Select(Function(v) New EigenVeld With {
                        .Id = v.Id, .Sleutel = v.Sleutel, .Label = v.Label, .Soort = v.Soort,
                        .Keuzes = v.Keuzes, .Verplicht = v.Verplicht, .InLijst = v.InLijst,
                        .Volgorde = v.Volgorde}).ToList()
            Next
            Return tabellen
        End Function

        ''' <summary>Bewaar een definitie — nieuw (Id = 0) of wijziging — met volgorde van de velden.</summary>
        Public Async Function BewaarTabelAsync(t As EigenTabel) As Task(Of EigenTabel) _
            Implements IEigenTabellen.BewaarTabelAsync

            ' The definition is checked before any connection is opened, so a rejected definition
            ' writes nothing.
            Dim fout = EigenRegels.Controle(t)
            If fout <> "" Then Throw New InvalidOperationException(fout)
            ' maken:=True lets the first save of a definition create the metatables.
            Using conn = Await OpenAsync(maken:=True)
                ' The definition and all its field changes succeed or fail together; if anything
                ' throws before Commit, disposing the transaction rolls it back.
                Using tx = conn.BeginTransaction()
                    If t.Id = 0 Then
                        ' Gives a readable message for a duplicate key; the UNIQUE constraint on
                        ' sleutel would reject it anyway.
                        If Await conn.ExecuteScalarAsync(Of Integer)(
                                "SELECT COUNT(*) FROM TALTENIX.erp_eigen_tabel WHERE sleutel = @Sleutel", t, tx) > 0 Then
                            Throw New InvalidOperationException(
                                $"Er bestaat al een tabel met de sleutel '{t.Sleutel}'. Kies een andere naam.")
                        End If
                        ' Volgorde 0 means "place at the end": with existing values 10, 20 and 30
                        ' the new table gets 40, and an empty table gives 0 + 10 = 10.
                        If t.Volgorde = 0 Then
                            t.Volgorde = Await conn.ExecuteScalarAsync(Of Integer)(
                                "SELECT ISNULL(MAX(volgorde), 0) + 10 FROM TALTENIX.erp_eigen_tabel", Nothing, tx)
                        End If
                        ' OUTPUT INSERTED.id returns the new identity. It is stored in t.Id so the
                        ' field statements below and the reload after Commit can find the table.
                        t.Id = Await conn.ExecuteScalarAsync(Of Integer)("
INSERT INTO TALTENIX.erp_eigen_tabel (sleutel, naam, enkelvoud, omschrijving, groep, icoon, koppeling, in_menu, enkel_beheerders, volgorde, actief, ts_crea, user_crea, ts_modif, user_modif)
OUTPUT INSERTED.id
VALUES (@Sleutel, @Naam, @Enkelvoud, @Omschrijving, @Groep, @Icoon, @Koppeling, @InMenu, @EnkelBeheerders, @Volgorde, @Actief, GETDATE(), @wie, GETDATE(), @wie)",
                            New With {t.Sleutel, .Naam = t.Naam.Trim(), .Enkelvoud = t.Enkelvoud.Trim(),
                                      t.Omschrijving, .Groep = Groep(t.Groep), t.Icoon, t.Koppeling, t.InMenu,
                                      t.EnkelBeheerders, t.Volgorde, t.Actief, .wie = Wie}, tx)
                    Else
                        ' De sleutel niet ter wijziging, alleen de rest.
                        Dim bijgewerkt = Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_eigen_tabel SET naam = @Naam, enkelvoud = @Enkelvoud, omschrijving = @Omschrijving, groep = @Groep, icoon = @Icoon, koppeling = @Koppeling,
       in_menu = @InMenu, enkel_beheerders = @EnkelBeheerders, volgorde = @Volgorde, actief = @Actief, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @Id",
                            New With {t.Id, .Naam = t.Naam.Trim(), .Enkelvoud = t.Enkelvoud.Trim(),
                                      t.Omschrijving, .Groep = Groep(t.Groep), t.Icoon, t.Koppeling, t.InMenu,
                                      t.EnkelBeheerders, t.Volgorde, t.Actief, .wie = Wie}, tx)
                        ' Zero affected rows means the id no longer exists, so the whole
                        ' transaction is abandoned.
                        If bijgewerkt = 0 Then
                            Throw New InvalidOperationException("Deze tabel bestaat niet meer (verwijderd door iemand anders?).")
                        End If
                        ' The UPDATE leaves the key unchanged, so it is read back from the
                        ' database; whatever key the caller passed is replaced, and the view name
                        ' comes from the stored key.
                        t.Sleutel = Await conn.ExecuteScalarAsync(Of String)(
                            "SELECT sleutel FROM TALTENIX.erp_eigen_tabel WHERE id = @Id", t, tx)
                    End If

                    ' De velden: verwijderde weg, bestaande bijwerken, nieuwe toevoegen.
                    Dim houden = t.Velden.Where(Function(v) v.Id > 0).Select(Function(v) v.Id).ToList()
                    ' Deletes every stored field of this table whose id is not in the submitted
                    ' list. This runs before the inserts, so a new field may reuse the key of a
                    ' removed one without breaking UNIQUE (tabel_id, sleutel). Dapper expands
                    ' @houden into a list; when it is empty, every field of the table goes.
                    Await conn.ExecuteAsync(
                        "DELETE FROM TALTENIX.erp_eigen_veld WHERE tabel_id = @tabel AND id NOT IN @houden",
                        New With {.tabel = t.Id, .houden = houden}, tx)
                    For i = 0 To t.Velden.Count - 1
                        Dim v = t.Velden(i)
                        ' Order is renumbered from list position: the first field gets 10, the
                        ' second 20, and so on, whatever volgorde the caller supplied. The new
                        ' value is written back into the object.
                        v.Volgorde = (i + 1) * 10
                        ' Choices are stored as KeuzeLijst joined with line feeds, the same form
                        ' LeesExport builds. The same parameter object serves the INSERT and the
                        ' UPDATE.
                        Dim veldParameters = New With {.tabel = t.Id, v.Id, v.Sleutel, .Label = v.Label.Trim(), v.Soort,
                            .Keuzes = String.Join(vbLf, v.KeuzeLijst), v.Verplicht, v.InLijst, v.Volgorde}
                        ' A field with Id 0 is new; its generated id is written back so the
                        ' caller's object matches the database.
                        If v.Id = 0 Then
                            v.Id = Await conn.ExecuteScalarAsync(Of Integer)("
INSERT INTO TALTENIX.erp_eigen_veld (tabel_id, sleutel, label, soort, keuzes, verplicht, in_lijst, volgorde)
OUTPUT INSERTED.id VALUES (@tabel, @Sleutel, @Label, @Soort, @Keuzes, @Verplicht, @InLijst, @Volgorde)",
                                veldParameters, tx)
                        Else
                            ' The key of an existing field is not updated. The tabel_id condition
                            ' means an id belonging to another table changes nothing.
                            Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_eigen_veld SET label = @Label, soort = @Soort, keuzes = @Keuzes, verplicht = @Verplicht, in_lijst = @InLijst, volgorde = @Volgorde
WHERE id = @Id AND tabel_id = @tabel",
                                veldParameters, tx)
                        End If
                    Next
                    tx.Commit()
                End Using

                ' Reloads with inactive tables included, so a table just set inactive is still
                ' found. The result carries stored ids, the row count and the normalised groep and
                ' names.
                Dim herladen = (Await LeesTabellenAsync(conn, True, Nothing, Threading.CancellationToken.None)).First(Function(x) x.Id = t.Id)
                ' The view is built after Commit, outside the transaction. MaakViewAsync swallows
                ' SQL errors, so a failed view never undoes the saved definition.
                Await MaakViewAsync(conn, herladen)
                Return herladen
            End Using
        End Function

        ''' <summary>Verwijder een definitie met zijn velden en rijen; de view valt mee weg.</summary>
        Public Async Function VerwijderTabelAsync(id As Integer) As Task _
            Implements IEigenTabellen.VerwijderTabelAsync

            ' If the tables were never created there is nothing to delete.
            Using conn = Await OpenAsync(maken:=False)
                If Not _bestaat Then Exit Function

                ' The key is fetched before the delete because the view name is derived from it;
                ' for an unknown id it is Nothing.
                Dim sleutel = Await conn.ExecuteScalarAsync(Of String)(
                    "SELECT sleutel FROM TALTENIX.erp_eigen_tabel WHERE id = @id", New With {.id = id})
                Using tx = conn.BeginTransaction()
                    ' One batch removes rows, then fields, then the definition. The script defines
                    ' no foreign keys, so the children are removed explicitly.
                    Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_eigen_rij WHERE tabel_id = @id; DELETE FROM TALTENIX.erp_eigen_veld WHERE tabel_id = @id; DELETE FROM TALTENIX.erp_eigen_tabel WHERE id = @id",
                        New With {.id = id}, tx)
                    tx.Commit()
                End Using
                ' De bijbehorende knoppen en hun voortgang gaan mee weg.
                Await SqlEigenKnoppen.VerwijderVoorTabelAsync(conn, id)
                ' The key is inserted into the DDL text rather than passed as a parameter, so the
                ' view is only dropped when IsGeldigeSleutel accepts the key.
                If EigenRegels.IsGeldigeSleutel(sleutel) Then
                    Await conn.ExecuteAsync(
                        $"IF OBJECT_ID(N'TALTENIX.erp_eigen_v_{sleutel}', N'V') IS NOT NULL DROP VIEW TALTENIX.erp_eigen_v_{sleutel}")
                End If
            End Using
        End Function

        ''' <summary>
        ''' Kan er een view op de rij-JSON gemaakt worden (functie JSON_VALUE — sinds SQL Server 2016)?
        ''' Zonder is de view er niet, maar de rijen gewoon wel.
        ''' </summary>
        Public Async Function ViewsMogelijkAsync() As Task(Of Boolean) Implements IEigenTabellen.ViewsMogelijkAsync
            ' Uses _db directly rather than OpenAsync, so asking this question never creates or
            ' checks the metatables.
            Using conn = Await _db.OpenAsync(Threading.CancellationToken.None)
                Return Await ViewsMogelijkAsync(conn)
            End Using
        End Function

        ''' <summary>Idem, op een open verbinding.</summary>
        Private Shared Async Function ViewsMogelijkAsync(conn As SqlConnection) As Task(Of Boolean)
            ' ProductMajorVersion 13 is SQL Server 2016, the first release with JSON_VALUE. An
            ' unknown property becomes 0, which counts as "not possible".
            Dim versie = Await conn.ExecuteScalarAsync(Of Integer)(
                "SELECT CAST(ISNULL(SERVERPROPERTY('ProductMajorVersion'), 0) AS int)")
            Return versie >= 13
        End Function

        ''' <summary>Maak of ververs de view op de rijen van één tabel, als het kan.</summary>
        Private Shared Async Function MaakViewAsync(conn As SqlConnection, t As EigenTabel) As Task

            ' A key that IsGeldigeSleutel rejects silently gets no view, because the key would go
            ' into the DDL text.
            If Not EigenRegels.IsGeldigeSleutel(t.Sleutel) Then Return
            Try
                If Not Await ViewsMogelijkAsync(conn) Then Return

                ' CREATE VIEW fails on an existing view, so any old view is dropped first. This
                ' also lets a changed set of fields take effect.
                Await conn.ExecuteAsync(
                    $"IF OBJECT_ID(N'TALTENIX.erp_eigen_v_{t.Sleutel}', N'V') IS NOT NULL DROP VIEW TALTENIX.erp_eigen_v_{t.Sleutel}")
                ' If this CREATE fails after the drop succeeded, the table is left without a view
                ' until the next successful save.
                Await conn.ExecuteAsync(ViewSql(t))
            Catch ex As SqlException
                ' Lukt de view niet, dan gewoon zonder.
            End Try
        End Function

        ''' <summary>
        ''' Column aliases in RijSelect match these properties one to one; Json receives the raw
        ''' text of the waarden column.
        ''' </summary>
        Private Class RijDto
            Public Property Id As Long
            Public Property TabelId As Integer
            Public Property RelatieId As Integer?
            Public Property ProjectId As String = ""
            Public Property Json As String = ""
            Public Property RelatieNaam As String = ""
            Public Property ProjectNaam As String = ""
            Public Property Aangemaakt As Date?
            Public Property AangemaaktDoor As String = ""
            Public Property Gewijzigd As Date?
            Public Property GewijzigdDoor As String = ""
        End Class

        Private Const RijSelect = "
SELECT TOP (@max) r.id AS Id, r.tabel_id AS TabelId, r.relatie_id AS RelatieId, ISNULL(r.project_id, N'') AS ProjectId, r.waarden AS Json,
       ISNULL(rel.name, N'') AS RelatieNaam,
       ISNULL(LTRIM(r.project_id + N' ' + ISNULL(NULLIF(p.descr, N''), ISNULL(p.name, N''))), N'') AS ProjectNaam,
       r.ts_crea AS Aangemaakt, ISNULL(r.user_crea, N'') AS AangemaaktDoor, r.ts_modif AS Gewijzigd, ISNULL(r.user_modif, N'') AS GewijzigdDoor
FROM TALTENIX.erp_eigen_rij AS r
LEFT JOIN TALTENIX.relation AS rel ON rel.id = r.relatie_id
LEFT JOIN TALTENIX.project AS p ON p.id = r.project_id"

        ''' <summary>
        ''' De rijen van een tabel — nieuwste eerst, tot een maximum. Met filter: een relatie of een project.
        ''' </summary>
        Public Async Function RijenAsync(tabelId As Integer, Optional relatieId As Integer? = Nothing, Optional projectId As String = Nothing,
                                         Optional max As Integer = 5000, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of EigenRij)) _
            Implements IEigenTabellen.RijenAsync

            ' Reads never create tables; _bestaat is valid once OpenAsync has returned.
            Using conn = Await OpenAsync(False, annuleer)
                If Not _bestaat Then Return New List(Of EigenRij)()

                ' A NULL @rel or @proj switches that filter off, and an empty projectId counts as
                ' no filter. Newest rows come first by descending id, at most max of them (default
                ' 5000).
                Dim dtos = (Await conn.QueryAsync(Of RijDto)(New CommandDefinition(RijSelect & "
WHERE r.tabel_id = @tabelId AND (@rel IS NULL OR r.relatie_id = @rel) AND (@proj IS NULL OR r.project_id = @proj)
ORDER BY r.id DESC",
                    New With {max, tabelId, .rel = relatieId, .proj = If(String.IsNullOrEmpty(projectId), Nothing, projectId)},
                    cancellationToken:=annuleer))).ToList()
                ' Names for klant and project fields are added in a fixed number of queries for
                ' the whole list.
                Return Await MaakRijenAsync(conn, dtos, annuleer)
            End Using
        End Function

        ''' <summary>Eén rij.</summary>
        Public Async Function RijAsync(id As Long) As Task(Of EigenRij) Implements IEigenTabellen.RijAsync
            Using conn = Await OpenAsync(maken:=False)
                ' Returns Nothing when the tables don't exist; an unknown id also ends as Nothing
                ' through FirstOrDefault.
                If Not _bestaat Then Return Nothing
                ' max = 1 is passed only because RijSelect requires @max.
                Dim dtos = (Await conn.QueryAsync(Of RijDto)(RijSelect & " WHERE r.id = @id",
                    New With {.max = 1, .id = id})).ToList()
                Return (Await MaakRijenAsync(conn, dtos, Threading.CancellationToken.None)).FirstOrDefault()
            End Using
        End Function

        ''' <summary>
        ''' Vertaal rij-DTO's naar rijen: het JSON-woordenboek eruit en, in één keer voor de hele lijst,
        ''' de namen erbij — de relatie van een klantveld en het project van een projectveld —
        ''' zodat de lijst en het detail niet alleen een nummer, maar een naam tonen.
        ''' </summary>
        Private Shared Async Function MaakRijenAsync(conn As SqlConnection, dtos As List(Of RijDto), annuleer As Threading.CancellationToken) As Task(Of List(Of EigenRij))
            ' LeesJson never throws: a damaged or non-object JSON value gives an empty dictionary,
            ' so one bad row does not break the list.
            Dim rijen = dtos.Select(Function(d) New EigenRij With {
                .Id = d.Id, .TabelId = d.TabelId, .RelatieId = d.RelatieId, .ProjectId = d.ProjectId,
                .Waarden = LeesJson(d.Json), .RelatieNaam = d.RelatieNaam, .ProjectNaam = d.ProjectNaam,
                .Aangemaakt = d.Aangemaakt, .AangemaaktDoor = d.AangemaaktDoor,
                .Gewijzigd = d.Gewijzigd, .GewijzigdDoor = d.GewijzigdDoor}).ToList()
            ' Returning early on an empty list avoids the lookups below.
            If rijen.Count = 0 Then Return rijen

            ' De velden waar een naam bij moet: per rij-tabel.
            Dim koppels = (Await conn.QueryAsync(Of (Tabel As Integer, Sleutel As String, Soort As String))(New CommandDefinition(
                "SELECT tabel_id, sleutel, soort FROM TALTENIX.erp_eigen_veld WHERE tabel_id IN @ids AND soort IN (N'klant', N'project')",
                New With {.ids = rijen.Select(Function(r) r.TabelId).Distinct().ToList()}, cancellationToken:=annuleer))).ToList()
            ' Without such fields nothing needs a name, so the rows are returned as read.
            If koppels.Count = 0 Then Return rijen

            ' De namen in twee keer: de gekoppelde relaties en de projecten.
            Dim klantIds As New HashSet(Of Integer)
            Dim projIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each r In rijen
                For Each k In koppels.Where(Function(x) x.Tabel = r.TabelId)
                    Dim w = r.Waarde(k.Sleutel), klantId As Integer
                    ' A klant value counts only if it parses as an integer: "123" is collected,
                    ' while "abc" or "" is skipped.
                    If k.Soort = "klant" AndAlso Integer.TryParse(w, klantId) Then klantIds.Add(klantId)
                    If k.Soort = "project" AndAlso w <> "" Then projIds.Add(w)
                Next
            Next

            ' Each lookup query is skipped when its set is empty; otherwise it is one IN query per
            ' kind.
            Dim klantNamen = If(klantIds.Count = 0, New Dictionary(Of Integer, String),
                (Await conn.QueryAsync(Of (Id As Integer, Naam As String))(New CommandDefinition(
                    "SELECT id, ISNULL(name, N'') FROM TALTENIX.relation WHERE id IN @ids",
                    New With {.ids = klantIds.ToList()}, cancellationToken:=annuleer))).ToDictionary(Function(x) x.Id, Function(x) x.Naam))
            ' Builds the project name with the same formula as ProjectNaam in RijSelect. The
            ' dictionary ignores case, in line with projIds.
            Dim projNamen = If(projIds.Count = 0, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase),
                (Await conn.QueryAsync(Of (Id As String, Naam As String))(New CommandDefinition(
                    "SELECT id, LTRIM(id + N' ' + ISNULL(NULLIF(descr, N''), ISNULL(name, N''))) FROM TALTENIX.project WHERE id IN @ids",
                    New With {.ids = projIds.ToList()}, cancellationToken:=annuleer))).ToDictionary(Function(x) x.Id, Function(x) x.Naam, StringComparer.OrdinalIgnoreCase))

            ' Second pass: a klant field gets a name only when the relation was found, while a
            ' project field falls back to its raw id when the project is unknown.
            For Each r In rijen
                For Each k In koppels.Where(Function(x) x.Tabel = r.TabelId)
                    Dim w = r.Waarde(k.Sleutel), klantId As Integer, u As String = Nothing
                    If k.Soort = "klant" AndAlso Integer.TryParse(w, klantId) AndAlso klantNamen.TryGetValue(klantId, u) Then
                        r.Namen(k.Sleutel) = u
                    End If
                    If k.Soort = "project" AndAlso w <> "" Then
                        r.Namen(k.Sleutel) = If(projNamen.TryGetValue(w, u), u, w)
                    End If
                Next
            Next
            Return rijen
        End Function

        ''' <summary>Bewaar een rij — nieuw (Id = 0) of wijziging. Geeft de (nieuwe) id terug.</summary>
        Public Async Function BewaarRijAsync(r As EigenRij) As Task(Of Long) Implements IEigenTabellen.BewaarRijAsync
            ' Reads all definitions, including inactive ones, to validate against the current
            ' fields. If the tables don't exist this list is empty and the call reports that the
            ' table does not exist.
            Dim t = (Await TabellenAsync(True)).FirstOrDefault(Function(x) x.Id = r.TabelId)
            If t Is Nothing Then Throw New InvalidOperationException("Deze tabel bestaat niet (meer).")
            Dim fout = EigenRegels.ControleRij(t, r)
            If fout <> "" Then Throw New InvalidOperationException(fout)

            ' Het woordenboek opschonen: waarden genormaliseerd; een keuze op de
            ' weergegeven spelling gezet; wat naar '' valt, eruit.
            Dim waarden As New Dictionary(Of String, String)(r.Waarden, StringComparer.OrdinalIgnoreCase)
            ' Only keys of defined fields are touched; any other keys in r.Waarden stay in the
            ' copy, apart from empty values, which MaakJson drops.
            For Each v In t.Velden
                Dim w = r.Waarde(v.Sleutel)
                ' A blank value removes the key, so missing and empty mean the same in the stored
                ' JSON.
                If w = "" Then
                    waarden.Remove(v.Sleutel)
                ElseIf v.Soort = "keuze" Then
                    ' A choice is stored with the list's own spelling: " ja " becomes "Ja" when
                    ' the list holds "Ja". First throws when no entry matches.
                    waarden(v.Sleutel) = v.KeuzeLijst.First(
                        Function(k) k.Equals(w.Trim(), StringComparison.OrdinalIgnoreCase))
                Else
                    ' All other field types are normalised by EigenRegels.Normaliseer.
                    waarden(v.Sleutel) = EigenRegels.Normaliseer(v.Soort, w)
                End If
            Next

            ' A relation is stored only for tables coupled to "relatie", and a project only for
            ' tables coupled to "project" with a non-blank id (trimmed). Any other value is
            ' written as NULL.
            Dim relatie As Integer? = If(t.Koppeling = "relatie", r.RelatieId, Nothing)
            Dim project = If(t.Koppeling = "project" AndAlso Not String.IsNullOrWhiteSpace(r.ProjectId), r.ProjectId.Trim(), Nothing)
            ' One parameter object serves both the INSERT and the UPDATE.
            Dim params = New With {r.Id, r.TabelId, .rel = relatie, .proj = project, .json = MaakJson(waarden), .wie = Wie}

            Using conn = Await OpenAsync(maken:=True)
                If r.Id = 0 Then
                    ' OUTPUT INSERTED.id returns the new bigint id, which is written back into r.
                    r.Id = Await conn.ExecuteScalarAsync(Of Long)("
INSERT INTO TALTENIX.erp_eigen_rij (tabel_id, relatie_id, project_id, waarden, ts_crea, user_crea, ts_modif, user_modif)
OUTPUT INSERTED.id VALUES (@TabelId, @rel, @proj, @json, GETDATE(), @wie, GETDATE(), @wie)",
                        params)
                Else
                    ' The tabel_id condition stops a row from being moved to another table. Zero
                    ' affected rows means the row is gone.
                    If Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_eigen_rij SET relatie_id = @rel, project_id = @proj, waarden = @json, ts_modif = GETDATE(), user_modif = @wie
WHERE id = @Id AND tabel_id = @TabelId",
                            params) = 0 Then
                        Throw New InvalidOperationException("Deze rij bestaat niet meer (verwijderd door iemand anders?).")
                    End If
                End If
                Return r.Id
            End Using
        End Function

        ''' <summary>Verwijder een rij — inclusief wat de knoppen ermee gedaan hebben.</summary>
        Public Async Function VerwijderRijAsync(id As Long) As Task Implements IEigenTabellen.VerwijderRijAsync
            Using conn = Await OpenAsync(maken:=False)
                If Not _bestaat Then Exit Function
                ' The erp_eigen_knop_gedaan table is only cleaned when it exists, because the
                ' OBJECT_ID check guards the second DELETE.
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_eigen_rij WHERE id = @id;
IF OBJECT_ID(N'TALTENIX.erp_eigen_knop_gedaan', N'U') IS NOT NULL DELETE FROM TALTENIX.erp_eigen_knop_gedaan WHERE rij_id = @id",
                    New With {.id = id})
            End Using
        End Function


        ' --- export en import --------------------------------------------------

        ''' <summary>Export: een tabel met de velden en de knoppen.</summary>
        Public Async Function ExporteerAsync(tabelId As Integer) As Task(Of String) Implements IEigenTabellen.ExporteerAsync
            ' Inactive tables can be exported too.
            Dim t = (Await TabellenAsync(True)).FirstOrDefault(Function(x) x.Id = tabelId)
            If t Is Nothing Then Throw New InvalidOperationException("Deze tabel bestaat niet (meer).")
            ' Buttons come from SqlEigenKnoppen and go into the same export text.
            Dim knoppen = Await (New SqlEigenKnoppen(_db)).KnoppenAsync(tabelId)
            Return Exporteer(t, knoppen)
        End Function

        ''' <summary>
        ''' Importeer een export. Is de sleutel al in gebruik, dan krijgt de tabel een volgnummer
        ''' erbij, ook in de naam. De knoppen komen mee; een knop met een planning komt binnen als proef.
        ''' </summary>
        Public Async Function ImporteerAsync(json As String) As Task(Of EigenTabel) Implements IEigenTabellen.ImporteerAsync
            ' LeesExport rejects invalid JSON or a wrong formaat with InvalidOperationException
            ' before the buttons are parsed from the same text.
            Dim t = LeesExport(json)
            Dim knoppen = LeesExportKnoppen(json)
            ' A missing or rejected key is rebuilt from the name.
            If Not EigenRegels.IsGeldigeSleutel(t.Sleutel) Then t.Sleutel = EigenRegels.MaakSleutel(t.Naam)
            Dim bestaand = (Await TabellenAsync(True)).Select(Function(x) x.Sleutel).ToHashSet(StringComparer.OrdinalIgnoreCase)
            ' Adds a counter until the key is free. If "klanten" and "klanten_2" exist, the key
            ' becomes "klanten_3" and the name gets " (3)". Cutting the base to 36 characters
            ' leaves room for "_" and up to three digits within the nvarchar(40) column.
            Dim basis = t.Sleutel, teller = 2
            Do While bestaand.Contains(t.Sleutel)
                t.Sleutel = Left(basis, 36) & "_" & teller
                teller += 1
            Loop
            ' teller was already raised past the number used, hence teller - 1.
            If t.Sleutel <> basis Then t.Naam &= $" ({teller - 1})"

            ' Goes through the normal save path, so validation, table creation and the view all
            ' apply to the import.
            Dim nieuwe = Await BewaarTabelAsync(t)
            Dim knopService As New SqlEigenKnoppen(_db)
            For Each k In knoppen
                ' Every button is bound to the newly created table.
                k.TabelId = nieuwe.Id
                ' Een geplande knop komt binnen als proef.
                If k.Wanneer <> "" Then k.Proef = True
                ' A button rejected with InvalidOperationException is skipped. Any other exception
                ' propagates, and the already saved table stays.
                Try
                    Await knopService.BewaarKnopAsync(k)
                Catch ex As InvalidOperationException
                    ' Onhoudbaar knopje — overslaan, de rest komt wel over.
                End Try
            Next
            Return nieuwe
        End Function


        ' --- verbinding en bestaan ---------------------------------------------

        ''' <summary>
        ''' De verbinding; eenmalig nagaan of de eigen tabellen bestaan, of ze aanmaken als dat
        ''' mag (het script is idempotent).
        ''' </summary>
        Private Async Function OpenAsync(maken As Boolean, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of SqlConnection)
            ' Each call gets its own connection; the caller disposes it through Using.
            Dim conn = Await _db.OpenAsync(annuleer)
            Try
            ' The check runs until _bestaat is True and never again after that. A read that finds
            ' no tables leaves it False, so the next call checks again.
            If Not _bestaat Then
                If maken Then
                    ' Runs the guarded creation script; because each CREATE is behind an existence
                    ' check, running it again changes nothing.
                    Await conn.ExecuteAsync(MaakTabellen)
                    _bestaat = True
                Else
                    ' Only erp_eigen_rij is checked to decide whether the metatables exist.
                    Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)(
                        "SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_eigen_rij', N'U') IS NULL THEN 0 ELSE 1 END")
                    _bestaat = aantal = 1
                End If
            End If
            Catch
                ' The caller never receives the connection on failure, so it is disposed here
                ' before the exception is rethrown.
                conn.Dispose()
                Throw
            End Try
            Return conn
        End Function

        ' --- de metatabellen ----------------------------------------------------

        Public Const Formaat = "taltenix-erp-eigen-tabel"
        ''' <summary>
        ''' Names of the fixed view columns. ViewSql seeds its used-name set with them so field keys
        ''' cannot take these names.
        ''' </summary>
        Private Shared ReadOnly VasteKolommen As String() = {
            "id", "relatie_id", "relatie", "project_id", "project",
            "aangemaakt", "aangemaakt_door", "gewijzigd", "gewijzigd_door"}

        ''' <summary>
        ''' Creates the metatables on the first write. Each table and the index is guarded, so the
        ''' script can run repeatedly. The index on (tabel_id, relatie_id, project_id) matches the
        ''' filters in RijenAsync.
        ''' </summary>
        Friend Const MaakTabellen = "
IF OBJECT_ID(N'TALTENIX.erp_eigen_tabel', N'U') IS NULL
CREATE TABLE TALTENIX.erp_eigen_tabel (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_eigen_tabel PRIMARY KEY,
    sleutel nvarchar(40) NOT NULL CONSTRAINT UQ_erp_eigen_tabel_sleutel UNIQUE,
    naam nvarchar(100) NOT NULL, enkelvoud nvarchar(100) NOT NULL, omschrijving nvarchar(1000) NULL,
    groep nvarchar(50) NOT NULL, icoon nvarchar(30) NULL, koppeling nvarchar(20) NOT NULL,
    in_menu bit NOT NULL, enkel_beheerders bit NOT NULL, volgorde int NOT NULL, actief bit NOT NULL,
    ts_crea datetime NULL, user_crea nvarchar(50) NULL, ts_modif datetime NULL, user_modif nvarchar(50) NULL);
IF OBJECT_ID(N'TALTENIX.erp_eigen_veld', N'U') IS NULL
CREATE TABLE TALTENIX.erp_eigen_veld (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_eigen_veld PRIMARY KEY,
    tabel_id int NOT NULL, sleutel nvarchar(40) NOT NULL, label nvarchar(100) NOT NULL, soort nvarchar(20) NOT NULL,
    keuzes nvarchar(max) NULL, verplicht bit NOT NULL, in_lijst bit NOT NULL, volgorde int NOT NULL,
    CONSTRAINT UQ_erp_eigen_veld UNIQUE (tabel_id, sleutel));
IF OBJECT_ID(N'TALTENIX.erp_eigen_rij', N'U') IS NULL
CREATE TABLE TALTENIX.erp_eigen_rij (
    id bigint IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_eigen_rij PRIMARY KEY,
    tabel_id int NOT NULL, relatie_id int NULL, project_id nvarchar(30) NULL, waarden nvarchar(max) NOT NULL,
    ts_crea datetime NULL, user_crea nvarchar(50) NULL, ts_modif datetime NULL, user_modif nvarchar(50) NULL);
IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'IX_erp_eigen_rij_tabel')
    CREATE INDEX IX_erp_eigen_rij_tabel ON TALTENIX.erp_eigen_rij (tabel_id, relatie_id, project_id);"

        ' --- de view: JSON_VALUE in elke kolom --------------------------------

        ''' <summary>De view op de rij-JSON — getypt per veldsoort: getal en bedrag als decimal, datum als date, janee als bit.</summary>
        Public Shared Function ViewSql(t As EigenTabel) As String
            ' These nine fixed columns carry the same names as VasteKolommen, as aliases or as the
            ' column names themselves.
            Dim kolommen As New List(Of String) From {
                "r.id", "r.relatie_id", "rel.name AS relatie", "r.project_id",
                "ISNULL(NULLIF(p.descr, N''), p.name) AS project",
                "r.ts_crea AS aangemaakt", "r.user_crea AS aangemaakt_door",
                "r.ts_modif AS gewijzigd", "r.user_modif AS gewijzigd_door"}
            ' Vaste namen niet dubbel; een dubbele (of gelijkluidende) veldnaam krijgt een
            ' '_veld'-staartje, alles tussen vierkante haken.
            Dim gebruikt As New HashSet(Of String)(VasteKolommen, StringComparer.OrdinalIgnoreCase)
            ' Returns a bracketed name that is unique within this view. A field key "relatie"
            ' becomes "[relatie_veld]", and a later key that also clashes gets "_veld" added again
            ' until it is free.
            Dim kolom = Function(s As String)
                            Dim kandidaat = s
                            Do While Not gebruikt.Add(kandidaat)
                                kandidaat &= "_veld"
                            Loop
                            Return "[" & kandidaat & "]"
                        End Function
            ' Fields whose key IsGeldigeSleutel rejects get no column, since the key is placed
            ' into the SQL text.
            For Each v In t.Velden.Where(Function(x) EigenRegels.IsGeldigeSleutel(x.Sleutel))
                ' The key is quoted inside the JSON path so JSON_VALUE looks up exactly that
                ' property name.
                Dim json = $"JSON_VALUE(r.waarden, N'$.""{v.Sleutel}""')"
                Select Case v.Soort
                    Case "getal", "bedrag"
                        ' TRY_CAST gives NULL instead of an error for text that is not a number.
                        kolommen.Add($"TRY_CAST({json} AS decimal(19, 4)) AS {kolom(v.Sleutel)}")
                    Case "datum"
                        ' Uit de 'JJJJ-MM-DD'-vorm; elke andere waarde wordt geen datum.
                        kolommen.Add($"TRY_CAST({json} AS date) AS {kolom(v.Sleutel)}")
                    Case "janee"
                        ' Only the exact text "1" is true; "0", other text or a missing value all
                        ' give 0. LeesJson maps a JSON true to "1".
                        kolommen.Add($"CAST(CASE {json} WHEN N'1' THEN 1 ELSE 0 END AS bit) AS {kolom(v.Sleutel)}")
                    Case "klant"
                        ' Het kale nummer, met de naam van de relatie ernaast; geen getal of
                        ' geen relatie geeft NULL.
                        kolommen.Add($"TRY_CAST({json} AS int) AS {kolom(v.Sleutel)}")
                        ' Adds a second column named after the key plus "_naam". It goes through
                        ' the same uniqueness check as every other column.
                        kolommen.Add($"(SELECT x.name FROM TALTENIX.relation AS x WHERE x.id = TRY_CAST({json} AS int)) AS {kolom(v.Sleutel & "_naam")}")
                    Case Else
                        ' All other field types appear as the plain text returned by JSON_VALUE.
                        kolommen.Add($"{json} AS {kolom(v.Sleutel)}")
                End Select
            Next
            ' The WHERE clause limits the view to this table's rows. The id is formatted with the
            ' invariant culture so only plain digits reach the SQL.
            Return $"CREATE VIEW TALTENIX.erp_eigen_v_{t.Sleutel} AS
SELECT {String.Join("," & vbLf & "       ", kolommen)}
FROM TALTENIX.erp_eigen_rij AS r
LEFT JOIN TALTENIX.relation AS rel ON rel.id = r.relatie_id
LEFT JOIN TALTENIX.project AS p ON p.id = r.project_id
WHERE r.tabel_id = {t.Id.ToString(System.Globalization.CultureInfo.InvariantCulture)}"
        End Function

        ' --- JSON: de generieke blob -------------------------------------------

        ''' <summary>Het woordenboek eruit — stil een leeg woordenboek als het geen JSON-object is.</summary>
        Public Shared Function LeesJson(json As String) As Dictionary(Of String, String)
            ' Keys are matched without regard to case, in line with the rest of the row handling.
            Dim uit = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If String.IsNullOrWhiteSpace(json) Then Return uit
            Try
                ' Parse reads the whole document first, so invalid JSON throws before anything is
                ' added and the result stays empty. Arrays, nested objects and nulls are skipped,
                ' and a number keeps its raw text, so 12.50 stays "12.50".
                Using doc = JsonDocument.Parse(json)
                    If doc.RootElement.ValueKind <> JsonValueKind.Object Then Return uit
                    For Each p In doc.RootElement.EnumerateObject()
                        Select Case p.Value.ValueKind
                            Case JsonValueKind.String : uit(p.Name) = p.Value.GetString()
                            Case JsonValueKind.Number : uit(p.Name) = p.Value.GetRawText()
                            Case JsonValueKind.True : uit(p.Name) = "1"
                            Case JsonValueKind.False : uit(p.Name) = "0"
                        End Select
                    Next
                End Using
            Catch ex As JsonException
            End Try
            Return uit
        End Function

        ''' <summary>Het woordenboek erin — alfabetisch en in een strakke vorm, zodat gelijke rijen gelijke tekst worden.</summary>
        Public Shared Function MaakJson(waarden As IDictionary(Of String, String)) As String
            ' Empty values are left out and keys are sorted by ordinal comparison. Values are
            ' always written as JSON strings: {"b":"2","a":"1"} becomes {"a":"1","b":"2"}.
            Dim obj As New JsonObject
            For Each p In waarden.Where(Function(k) Not String.IsNullOrEmpty(k.Value)).OrderBy(Function(k) k.Key, StringComparer.Ordinal)
                obj(p.Key) = p.Value
            Next
            Return obj.ToJsonString()
        End Function

        ' --- export en import: de tekst ---------------------------------------

        ''' <summary>De tabeldefinitie — met de velden en de bijbehorende knoppen — als JSON.</summary>
        Public Shared Function Exporteer(t As EigenTabel, Optional knoppen As IEnumerable(Of EigenKnop) = Nothing) As String
            ' De knoppen, met hun instellingen als JSON.
            Dim knopArray As New JsonArray
            ' A missing button list counts as empty.
            For Each k In (If(knoppen, Enumerable.Empty(Of EigenKnop)()))
                ' Each button's settings are nested as a JSON object built from
                ' SqlEigenKnoppen.NaarJson, so the import gets the same settings back.
                knopArray.Add(New JsonObject From {{"naam", k.Naam}, {"actief", k.Actief},
                    {"instellingen", JsonNode.Parse(SqlEigenKnoppen.NaarJson(k))}})
            Next

            ' Field ids and volgorde are not exported; on import the list order sets volgorde
            ' again.
            Dim velden As New JsonArray
            For Each v In t.Velden
                velden.Add(New JsonObject From {
                    {"sleutel", v.Sleutel}, {"label", v.Label}, {"soort", v.Soort},
                    {"keuzes", New JsonArray(v.KeuzeLijst.Select(Function(k) CType(JsonValue.Create(k), JsonNode)).ToArray())},
                    {"verplicht", v.Verplicht}, {"inLijst", v.InLijst}})
            Next

            ' The table's id, volgorde and actief are not part of the export.
            Dim uit As New JsonObject From {
                {"formaat", Formaat}, {"versie", 1},
                {"tabel", New JsonObject From {
                    {"sleutel", t.Sleutel}, {"naam", t.Naam}, {"enkelvoud", t.Enkelvoud},
                    {"omschrijving", t.Omschrijving}, {"groep", t.Groep}, {"icoon", t.Icoon},
                    {"koppeling", t.Koppeling}, {"inMenu", t.InMenu}, {"enkelBeheerders", t.EnkelBeheerders}}},
                {"velden", velden}}
            ' The "knoppen" property only appears when there is at least one button.
            If knopArray.Count > 0 Then uit("knoppen") = knopArray
            ' Indented output with relaxed escaping keeps non-ASCII text readable in the file.
            Return uit.ToJsonString(New JsonSerializerOptions With {
                .WriteIndented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
        End Function

        ''' <summary>Een export teruglezen; fouten in het formaat worden gemeld, niet geslikt.</summary>
        Public Shared Function LeesExport(json As String) As EigenTabel
            Dim doc As JsonNode
            Try
                doc = JsonNode.Parse(json)
            Catch ex As JsonException
                ' A parse error becomes InvalidOperationException, the same type used for the
                ' other import messages.
                Throw New InvalidOperationException("Dit is geen geldig JSON-bestand: " & ex.Message)
            End Try
            ' A missing or different "formaat" value rejects the text before any part is read.
            If doc Is Nothing OrElse doc("formaat")?.GetValue(Of String)() <> Formaat Then
                Throw New InvalidOperationException("Dit is geen export van een eigen tabel uit de ERP.")
            End If

            ' Reads one property with a default when the node or the property is missing; passing
            ' Nothing as the node also gives the default.
            Dim lees = Function(n As JsonNode, naam As String, std As String) If(n?(naam) Is Nothing, std, n(naam).GetValue(Of String)())
            Dim leesB = Function(n As JsonNode, naam As String, std As Boolean) If(n?(naam) Is Nothing, std, n(naam).GetValue(Of Boolean)())

            ' When "tabel" is missing, tn is Nothing and every property below takes its default.
            Dim tn = doc("tabel")
            Dim t As New EigenTabel With {
                .Sleutel = lees(tn, "sleutel", ""), .Naam = lees(tn, "naam", ""),
                .Enkelvoud = lees(tn, "enkelvoud", ""), .Omschrijving = lees(tn, "omschrijving", ""),
                .Groep = lees(tn, "groep", "EIGEN"), .Icoon = lees(tn, "icoon", "codes"),
                .Koppeling = lees(tn, "koppeling", ""),
                .InMenu = leesB(tn, "inMenu", True), .EnkelBeheerders = leesB(tn, "enkelBeheerders", False)}
            ' A missing "velden" array gives a table without fields. The fields get no id, so
            ' BewaarTabelAsync inserts them all.
            For Each vn In If(doc("velden")?.AsArray(), New JsonArray)
                t.Velden.Add(New EigenVeld With {
                    .Sleutel = lees(vn, "sleutel", ""), .Label = lees(vn, "label", ""),
                    .Soort = lees(vn, "soort", "tekst"),
                    .Keuzes = String.Join(vbLf, If(vn("keuzes")?.AsArray(), New JsonArray).
                        Select(Function(k) k.GetValue(Of String)())),
                    .Verplicht = leesB(vn, "verplicht", False), .InLijst = leesB(vn, "inLijst", True)})
            Next
            Return t
        End Function

        ''' <summary>De knoppen uit een export, nog te importeren (ze schrijven zich niet zelf).</summary>
        Public Shared Function LeesExportKnoppen(json As String) As List(Of EigenKnop)
            Dim uit As New List(Of EigenKnop)
            ' Parses the text again on its own; a missing "knoppen" array gives an empty list and
            ' null entries are skipped.
            For Each kn In If(JsonNode.Parse(json)?("knoppen")?.AsArray(), New JsonArray)
                If kn Is Nothing Then Continue For
                Dim k As New EigenKnop With {
                    .Naam = If(kn("naam")?.GetValue(Of String)(), ""), .Actief = If(kn("actief")?.GetValue(Of Boolean)(), True)}
                ' The nested settings go back to SqlEigenKnoppen.UitJson as text, which fills k;
                ' missing settings become "{}".
                SqlEigenKnoppen.UitJson(If(kn("instellingen")?.ToJsonString(), "{}"), k)
                uit.Add(k)
            Next
            Return uit
        End Function

        ''' <summary>
        ''' Inside this class, this function is the Left called during import. A length beyond the
        ''' string returns it unchanged: Left("abc", 36) is "abc".
        ''' </summary>
        Private Shared Function Left(s As String, n As Integer) As String
            Return If(s.Length > n, s.Substring(0, n), s)
        End Function

    End Class

End Namespace
