' Loads a user's dashboards and their tiles from SQL Server through Dapper, as one part of a
' partial class that shares the _db connection source and the _bestaat flag. OpenAsync opens a
' connection and either creates the tables or checks that they exist, caching the answer in
' _bestaat. BordenAsync opens without creating, returns an empty list when the tables are absent,
' and otherwise reads the user's own and followed boards. MetTegelsAsync then fetches the tiles
' for all of those boards in one query and attaches them to each board. The small private classes
' carry query rows and per-tile working state.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Dashboards

Namespace Dashboards

    Partial Public Class SqlDashboards

#Region "Tabellen: dashboards, tegels, volgen, toegang, bereik"

        ''' <summary>
        ''' The caller owns and must dispose the returned connection. Once _bestaat is True, no
        ''' check runs again. With maken False and the tables missing, it stays False, so the
        ''' existence query repeats on each call. Only erp_dash_volg is probed as the sign that the
        ''' tables exist.
        ''' </summary>
        Private Async Function OpenAsync(maken As Boolean, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of SqlConnection)
            Dim conn = Await _db.OpenAsync(annuleer)
            Try
                If Not _bestaat Then
                    If maken Then
                        Await conn.ExecuteAsync(MaakTabellen)
                        _bestaat = True
                    Else
                        _bestaat = (Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_dash_volg', N'U') IS NULL THEN 0 ELSE 1 END")) = 1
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

#End Region

#Region "Dashboards, lezen en opslaan"

        Private Class BordDto
            Public Property Id As Integer
            Public Property EigenaarId As Integer
            Public Property EigenaarNaam As String = ""
            Public Property Naam As String = ""
            Public Property Volgorde As Integer
            Public Property Gedeeld As Boolean
            Public Property Standaard As Boolean
            Public Property OpStart As Boolean
            Public Property Gewijzigd As DateTime?
            Public Property Gevolgd As Boolean
        End Class

        Private Class TegelDto
            Public Property Id As Integer
            Public Property BordId As Integer
            Public Property Breedte As Integer
            Public Property Hoogte As Integer
            Public Property Instelling As String = ""
        End Class

        Private Shared Async Function MetTegelsAsync(conn As SqlConnection, dtos As List(Of BordDto), tx As SqlTransaction, annuleer As Threading.CancellationToken) As Task(Of List(Of DashboardBord))
            ' Borden ophalen inclusief tegels.
            Dim borden = dtos.Select(Function(d) New DashboardBord With {
                    .Id = d.Id,
                    .EigenaarId = d.EigenaarId, .EigenaarNaam = d.EigenaarNaam, .Naam = d.Naam, .Volgorde = d.Volgorde,
                    .Gedeeld = d.Gedeeld, .Standaard = d.Standaard, .OpStart = d.OpStart,
                    .Gewijzigd = d.Gewijzigd, .Gevolgd = d.Gevolgd}).ToList
            ' With no boards there are no ids to filter on, so the tile query and its round trip
            ' are skipped.
            If borden.Count = 0 Then
                Return borden
            End If

            ' Dapper expands the @ids list into an IN parameter list. The ORDER BY keeps each
            ' board's tiles in volgorde order, then by id.
            Dim tegelDtos = Await conn.QueryAsync(Of TegelDto)(New CommandDefinition(
                "SELECT id AS Id, bord_id AS BordId, breedte AS Breedte, hoogte AS Hoogte, instelling AS Instelling" &
                " FROM TALTENIX.erp_dash_tegel WHERE bord_id IN @ids ORDER BY bord_id, volgorde, id",
                New With {.ids = borden.Select(Function(b) b.Id).Distinct().ToList},
                 tx, Nothing, Nothing, CommandFlags.Buffered, annuleer))
            Dim tegels = tegelDtos.ToList

            For Each bord In borden
                Dim bordId = bord.Id
                ' The board id is copied to a local before the lambda captures it. Sizes are
                ' clamped to a width of 1 to 4 and a height of 1 to 3: a stored width of 0 becomes
                ' 1, a width of 7 becomes 4, and a height of 5 becomes 3.
                bord.Tegels = tegels.Where(Function(t) t.BordId = bordId).Select(Function(t) New DashboardTegel With {
                        .Id = t.Id, .Breedte = Math.Max(1, Math.Min(4, t.Breedte)),
                        .Hoogte = Math.Max(1, Math.Min(3, t.Hoogte)), .Instelling = UitJson(t.Instelling)}).ToList
            Next
            Return borden
        End Function

        ''' <summary>Lijst van dashboards en tegels in hun top-level vorm.</summary>
        Public Async Function BordenAsync(gebruikerId As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of DashboardBord)) _
            Implements IDashboards.BordenAsync
            Using conn = Await OpenAsync(False, annuleer)
                ' If OpenAsync found the follow table missing, the user has no boards yet, so an
                ' empty list is returned instead of querying absent tables.
                If Not _bestaat Then
                    Return New List(Of DashboardBord)
                End If

                ' The first branch returns the user's own boards with Gevolgd 0. The second
                ' returns other owners' boards the user follows, only when they are shared or
                ' standard, with Gevolgd 1 and the follower's own volgorde. Both branches sort
                ' together by Volgorde and then Id.
                Dim dtos = Await conn.QueryAsync(Of BordDto)(New CommandDefinition(
                    $"
SELECT {BordKolommen}, b.volgorde AS Volgorde, CAST(0 AS bit) AS Gevolgd FROM TALTENIX.erp_dash_bord AS b WHERE b.eigenaar_id = @g
UNION ALL
SELECT {BordKolommen}, v.volgorde AS Volgorde, CAST(1 AS bit) AS Gevolgd
FROM TALTENIX.erp_dash_volg AS v INNER JOIN TALTENIX.erp_dash_bord AS b ON b.id = v.bord_id
WHERE v.gebruiker_id = @g AND b.eigenaar_id <> @g AND (b.gedeeld = 1 OR b.standaard = 1)
ORDER BY Volgorde, Id",
                    New With {.g = gebruikerId},
                    Nothing, Nothing, Nothing, CommandFlags.Buffered, annuleer))
                Dim bordDtos = dtos.ToList

                Return Await MetTegelsAsync(conn, bordDtos, Nothing, annuleer)
            End Using
        End Function
        Private Class BiKolom
            Public Property ViewNaam As String = ""
            Public Property Kolom As String = ""
            Public Property Soort As String = ""
        End Class
        Private Class Groepsrij
            Public Property G1 As String = ""
            Public Property G2 As String = ""
            Public Property M1 As Double?
            Public Property M2 As Double?
            ''' <summary>G1 als datum bij een tijdgroepering; Nothing als G1 geen yyyy-MM-dd is.</summary>
            Public ReadOnly Property G1Dat As Date?
                Get
                    Dim d As Date
                    ' Only exact year-month-day text parses; any other G1, including an empty one,
                    ' yields Nothing.
                    If Date.TryParseExact(G1, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
                    Return Nothing
                End Get
            End Property
        End Class
        Private Class Plan
            Public Def As DatasetDef
            Public Inst As TegelInstelling
            Public Ctx As TegelContext
            Public Maat1 As DatasetMaat
            Public Maat2 As DatasetMaat
            Public DatumVeld As String = ""
            Public Mijn As Boolean
        End Class
        ''' <summary>
        ''' Holds the Task rather than its result, so an item can be stored before the work
        ''' finishes, together with the time it was recorded.
        ''' </summary>
        Private Class CacheItem
            Public Taak As Task(Of TegelResultaat)
            Public Tijd As DateTime
        End Class

#End Region


    End Class

End Namespace
