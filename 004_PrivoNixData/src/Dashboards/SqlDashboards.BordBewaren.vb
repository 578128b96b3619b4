' Reads the shared and standard dashboard boards and saves a user's board with its tiles in SQL
' Server. GedeeldeBordenAsync selects the board rows and passes them to MetTegelsAsync to attach
' their tiles. BewaarBordAsync inserts or updates the board row, replaces its tiles and clears the
' user's other start flags, all in one transaction. After committing, it reads the saved board
' back through the same MetTegelsAsync path.
Imports PrivoNix.Dashboards
Imports Microsoft.Data.SqlClient
Imports Dapper

Namespace Dashboards

    Partial Public Class SqlDashboards
        Implements IDashboards

        ''' <summary>
        ''' Haalt de gedeelde borden en de standaardborden op.
        ''' </summary>
        Public Async Function GedeeldeBordenAsync(Optional annuleer As System.Threading.CancellationToken = Nothing) As Task(Of List(Of DashboardBord)) Implements IDashboards.GedeeldeBordenAsync
            Using conn As SqlConnection = Await OpenAsync(False, annuleer)
                ' The check comes after the connection is opened, so this method returns an empty
                ' list without running a query.
                If Not _bestaat Then Return New List(Of DashboardBord)

                ' Alleen gedeelde en standaard bords
                Dim resultaten = (Await conn.QueryAsync(Of BordDto)(New CommandDefinition(
                    $"
SELECT {BordKolommen}, b.volgorde AS Volgorde, CAST(0 AS bit) AS Gevolgd FROM TALTENIX.erp_dash_bord AS b
WHERE b.gedeeld = 1 OR b.standaard = 1 ORDER BY b.standaard DESC, b.naam, b.id",
                    flags:=CommandFlags.Buffered,
                    cancellationToken:=annuleer))).ToList

                ' Standard boards sort first, then by name and id. Gevolgd is always 0 for these
                ' rows.
                Return Await MetTegelsAsync(conn, resultaten, Nothing, annuleer)
            End Using
        End Function


        ''' <summary>
        ''' Bewaart een nieuw bord of een bestaand bord van de gebruiker, met zijn tegels.
        ''' Een bestaand bord kan alleen door de eigenaar worden aangepast.
        ''' Alleen een beheerder kan bepalen of het bord een standaardbord is.
        ''' </summary>
        Public Async Function BewaarBordAsync(bord As DashboardBord, gebruikerId As Integer, gebruikerNaam As String, isBeheerder As Boolean) As Task(Of DashboardBord) Implements IDashboards.BewaarBordAsync
            If bord Is Nothing Then Throw New System.ArgumentNullException(NameOf(bord))

            ' In Visual Basic a Nothing string equals "", so a null or empty name is rejected
            ' before any connection is opened.
            Dim naam = Kort(bord.Naam, 100)
            If naam = "" Then Throw New System.InvalidOperationException("Geef het bord een naam.")

            Using conn As SqlConnection = Await OpenAsync(True, Nothing)
                Using tx As SqlTransaction = conn.BeginTransaction()
                    Dim bordId As Integer = bord.Id
                    If bord.Id = 0 Then
                        ' The new board goes 10 past the highest order among the user's own boards
                        ' and followed boards. For example, a highest order of 30 gives 40, and no
                        ' rows give 10.
                        Dim volgorde = Await conn.ExecuteScalarAsync(Of Integer)(
                            "SELECT ISNULL(MAX(v), 0) + 10 FROM (SELECT volgorde AS v FROM TALTENIX.erp_dash_bord WHERE eigenaar_id = @g UNION ALL SELECT volgorde FROM TALTENIX.erp_dash_volg WHERE gebruiker_id = @g) AS x",
                            New With {.g = gebruikerId},
                            tx)
                        ' Standard is stored only when the board asks for it and the caller is an
                        ' admin. OUTPUT INSERTED.id returns the new key.
                        bordId = Await conn.ExecuteScalarAsync(Of Integer)("
INSERT INTO TALTENIX.erp_dash_bord (eigenaar_id, eigenaar_naam, naam, volgorde, gedeeld, standaard, op_start, ts_crea, user_crea, ts_modif, user_modif)
OUTPUT INSERTED.id VALUES (@g, @gnaam, @naam, @volgorde, @Gedeeld, @standaard, @OpStart, GETDATE(), @wie, GETDATE(), @wie)",
                             New With {.g = gebruikerId, .gnaam = Kort(gebruikerNaam, 100), .naam = naam, .volgorde = volgorde, .Gedeeld = bord.Gedeeld, .standaard = (bord.Standaard AndAlso isBeheerder), .OpStart = bord.OpStart, .wie = Wie},
                            tx)
                    Else
                        ' Het record vastpinnen (UPDLOCK) tot het einde van de transactie.
                        Dim verkregenEigenschappen = Await conn.QueryFirstOrDefaultAsync(Of (eigenaar_id As Integer, naam As String, standaard As Boolean))(
                            "SELECT eigenaar_id, ISNULL(eigenaar_naam, N''), standaard FROM TALTENIX.erp_dash_bord WITH (UPDLOCK) WHERE id = @id",
                            New With {.id = bordId},
                            tx)

                        ' When no row exists, QueryFirstOrDefault yields the default tuple (0,
                        ' Nothing). An existing row always has a non-null name because of ISNULL,
                        ' so Nothing here means the board is gone.
                        If verkregenEigenschappen.eigenaar_id = 0 AndAlso verkregenEigenschappen.naam Is Nothing Then
                            Throw New System.InvalidOperationException("Dit bord bestaat niet meer (verwijderd door iemand anders?).")
                        End If

                        If verkregenEigenschappen.eigenaar_id <> gebruikerId Then
                            ' The message names the stored owner, or falls back to the generic
                            ' text when that name is empty.
                            Throw New System.InvalidOperationException(VtF($"Dit bord is van {If(verkregenEigenschappen.naam = "", Vt("iemand anders"), verkregenEigenschappen.naam)}. Kopieer het om het aan te passen."))
                        End If

                        ' Non-admins keep the flag already stored, so they cannot change whether a
                        ' board is standard.
                        Dim isStandaard = If(isBeheerder, bord.Standaard, verkregenEigenschappen.standaard)

                        ' eigenaar_naam is refreshed to the current user's name on every save.
                        Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_dash_bord SET naam = @naam, gedeeld = @Gedeeld, standaard = @standaard, op_start = @OpStart, eigenaar_naam = @gnaam,
       ts_modif = GETDATE(), user_modif = @wie WHERE id = @id",
                             New With {.id = bordId, .naam = naam, .Gedeeld = bord.Gedeeld, .standaard = isStandaard, .OpStart = bord.OpStart, .gnaam = Kort(gebruikerNaam, 100), .wie = Wie},
                             tx)

                        ' Verwijder eerst de bestaande tegels van dit bord.
                        Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_dash_tegel WHERE bord_id = @id", New With {.id = bordId}, tx)
                    End If


                    ' De andere borden van de gebruiker zijn dan geen startbord meer.
                    If bord.OpStart Then
                        ' This runs for both new and existing boards once bordId is known.
                        ' Afterwards this owner's only board with op_start set is the saved one.
                        Await conn.ExecuteAsync("UPDATE TALTENIX.erp_dash_bord SET op_start = 0 WHERE eigenaar_id = @g AND id <> @id AND op_start = 1",
                             New With {.g = gebruikerId, .id = bordId},
                             tx)
                    End If

                    ' Voeg de tegels in het bord toe.
                    For i As Integer = 0 To bord.Tegels.Count - 1
                        Dim tegel = bord.Tegels(i)
                        ' Tiles are renumbered 10, 20, 30 by list position. Width is clamped to
                        ' 1–4 and height to 1–3, so a width of 7 becomes 4 and 0 becomes 1. A
                        ' missing setting is stored as a new TegelInstelling.
                        Await conn.ExecuteAsync("
INSERT INTO TALTENIX.erp_dash_tegel (bord_id, volgorde, breedte, hoogte, instelling) VALUES (@id, @volgorde, @breedte, @hoogte, @json)",
                        New With {.id = bordId, .volgorde = (i + 1) * 10, .breedte = Math.Max(1, Math.Min(4, tegel.Breedte)), .hoogte = Math.Max(1, Math.Min(3, tegel.Hoogte)), .json = NaarJson(If(tegel.Instelling, New TegelInstelling))},
                        tx)
                    Next

                    ' If any earlier statement throws, the transaction is disposed without commit
                    ' and all changes roll back.
                    tx.Commit()
                    ' The caller's object receives the id only after a successful commit.
                    bord.Id = bordId
                End Using

                ' The board is re-read outside the transaction so the returned board carries the
                ' stored values and tiles.
                Dim nieuw = (Await conn.QueryAsync(Of BordDto)(
                    $"SELECT {BordKolommen}, b.volgorde AS Volgorde, CAST(0 AS bit) AS Gevolgd FROM TALTENIX.erp_dash_bord AS b WHERE b.id = @id",
                    New With {.id = bord.Id})).ToList
                Return (Await MetTegelsAsync(conn, nieuw, Nothing, System.Threading.CancellationToken.None)).First
            End Using
        End Function


    End Class
End Namespace
