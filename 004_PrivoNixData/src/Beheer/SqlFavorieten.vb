' Keeps each user's favourites and recently used items in two SQL Server tables keyed by user and
' key. Every public method opens a connection through OpenAsync, which creates the tables on first
' use, then runs Dapper statements limited to the current user. Favourites are replaced as a whole
' list inside a transaction and read back in saved order. Recent items are upserted with a
' timestamp and trimmed to the newest MaxRecent. Text is cut to column widths before writing.
Imports PrivoNix.Favorieten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Beheer

    Public Class SqlFavorieten : Implements Favorieten.IFavorieten
        Private Const MaxRecent As Integer = 40
        ''' <summary>
        ''' Supplies both the connections and the current user name that scopes every query.
        ''' </summary>
        Private ReadOnly _db As TaltenixDatabase

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Set only after the create script succeeds, so a failed attempt is retried on the next
        ''' open; it is per instance.
        ''' </summary>
        Private _tabellenKlaar As Boolean

#Region "Database Tabelstructuur"
        ''' <summary>
        ''' A null user becomes an empty string, and the name is cut to the 50-character width of
        ''' the gebruiker column.
        ''' </summary>
        Private ReadOnly Property Wie As String
            Get
                Return Left(If(_db.Gebruiker, ""), 50)
            End Get
        End Property

        ''' <summary>
        ''' Null becomes an empty string, so optional fields are stored as empty text rather than
        ''' NULL; for example, Kort("abcdef", 4) gives "abcd".
        ''' </summary>
        Private Shared Function Kort(s As String, n As Integer) As String
            Dim t As String = If(s, "")
            If t.Length <= n Then Return t
            Return t.Substring(0, n)
        End Function

        ''' <summary>
        ''' The OBJECT_ID checks make the script harmless to rerun against existing tables.
        ''' </summary>
        Private Const Tabellen As String =
"
IF OBJECT_ID(N'TALTENIX.erp_favoriet', N'U') IS NULL
    CREATE TABLE TALTENIX.erp_favoriet (
        gebruiker nvarchar(50) NOT NULL, sleutel nvarchar(200) NOT NULL, volgnr int NOT NULL,
        titel nvarchar(300) NOT NULL, onder nvarchar(300) NULL, icoon nvarchar(40) NULL, soort nvarchar(100) NULL, ts_crea datetime NOT NULL,
        CONSTRAINT pk_erp_favoriet PRIMARY KEY (gebruiker, sleutel));
IF OBJECT_ID(N'TALTENIX.erp_recent', N'U') IS NULL
    CREATE TABLE TALTENIX.erp_recent (
        gebruiker nvarchar(50) NOT NULL, sleutel nvarchar(200) NOT NULL, laatst datetime NOT NULL,
        titel nvarchar(300) NOT NULL, onder nvarchar(300) NULL, icoon nvarchar(40) NULL, soort nvarchar(100) NULL,
        CONSTRAINT pk_erp_recent PRIMARY KEY (gebruiker, sleutel));"

        Private Async Function OpenAsync() As Task(Of SqlConnection)
            Dim c = Await _db.OpenAsync(Nothing)
            If _tabellenKlaar = False Then
                Try
                    Await c.ExecuteAsync(Tabellen)
                Catch
                    ' The caller never receives the connection when setup fails, so it is disposed
                    ' here before the error is rethrown.
                    c.Dispose()
                    Throw
                End Try
                _tabellenKlaar = True
            End If
            Return c
        End Function
#End Region

#Region "Favorieten"
        Public Async Function BewaarFavorietenAsync(lijst As IEnumerable(Of Favoriet)) As Task Implements IFavorieten.BewaarFavorietenAsync

            ' Drops null items and items with an empty key, and keeps the first of each duplicate
            ' key (keys A, B, A become A, B), because a repeated key would break the primary key.
            Dim verzameld = lijst _
                .Where(Function(f) f IsNot Nothing AndAlso f.Sleutel <> "") _
                .GroupBy(Function(f) f.Sleutel).Select(Function(g) g.First).ToList

            Using c = Await OpenAsync()

                Using tx = c.BeginTransaction
                    ' The delete and the inserts share one transaction; if any insert throws,
                    ' Commit is skipped and disposing the transaction undoes the delete.
                    Await c.ExecuteAsync("DELETE FROM TALTENIX.erp_favoriet WHERE gebruiker = @wie", New With {.wie = Wie}, tx)
                    Dim nr As Integer = 0
                    For Each f As Favoriet In verzameld
                        ' Numbers start at 1 in list order, and FavorietenAsync sorts on this
                        ' number to return the saved order.
                        nr += 1
                        Await c.ExecuteAsync("
INSERT INTO TALTENIX.erp_favoriet (gebruiker, sleutel, volgnr, titel, onder, icoon, soort, ts_crea)
VALUES (@wie, @sleutel, @nr, @titel, @onder, @icoon, @soort, GETDATE())",
                            New With {.wie = Wie, .sleutel = Kort(f.Sleutel, 200), .nr = nr, .titel = Kort(f.Titel, 300),
                            .onder = Kort(f.Onder, 300), .icoon = Kort(f.Icoon, 40), .soort = Kort(f.Soort, 100)}, tx)
                    Next f
                    tx.Commit()
                End Using
            End Using
        End Function

        Public Async Function RecentAsync(maximum As Integer) As Task(Of List(Of Favoriet)) Implements IFavorieten.RecentAsync
            Using c = Await OpenAsync()
                ' Newest first by laatst, capped at the caller's maximum; a null onder, icoon or
                ' soort comes back as empty text.
                Return (Await c.QueryAsync(Of Favoriet)("
SELECT TOP (@maximum) sleutel AS Sleutel, titel AS Titel, ISNULL(onder, N'') AS Onder, ISNULL(icoon, N'') AS Icoon, ISNULL(soort, N'') AS Soort, laatst AS Laatst
FROM TALTENIX.erp_recent WHERE gebruiker = @wie ORDER BY laatst DESC", New With {.wie = Wie, .maximum = maximum})).ToList
            End Using
        End Function

        Public Async Function NoteerRecentAsync(f As Favoriet) As Task Implements IFavorieten.NoteerRecentAsync
            If f Is Nothing OrElse f.Sleutel = "" Then Exit Function
            Using c = Await OpenAsync()
                ' The MERGE updates the row or inserts it with the current time. The DELETE then
                ' keeps only the 40 newest keys, so noting a 41st distinct item removes the
                ' oldest.
                Await c.ExecuteAsync("
MERGE TALTENIX.erp_recent AS r USING (VALUES (@wie, @sleutel)) AS v (gebruiker, sleutel) ON r.gebruiker = v.gebruiker AND r.sleutel = v.sleutel
WHEN MATCHED THEN UPDATE SET laatst = GETDATE(), titel = @titel, onder = @onder, icoon = @icoon, soort = @soort
WHEN NOT MATCHED THEN INSERT (gebruiker, sleutel, laatst, titel, onder, icoon, soort) VALUES (@wie, @sleutel, GETDATE(), @titel, @onder, @icoon, @soort);
DELETE FROM TALTENIX.erp_recent WHERE gebruiker = @wie AND sleutel NOT IN
    (SELECT TOP (@max) sleutel FROM TALTENIX.erp_recent WHERE gebruiker = @wie ORDER BY laatst DESC);",
                    New With {.wie = Wie, .sleutel = Kort(f.Sleutel, 200), .titel = Kort(f.Titel, 300), .onder = Kort(f.Onder, 300),
                    .icoon = Kort(f.Icoon, 40), .soort = Kort(f.Soort, 100), .max = MaxRecent})
            End Using
        End Function

        Public Async Function WisRecentAsync(sleutel As String) As Task Implements IFavorieten.WisRecentAsync
            Using c = Await OpenAsync()
                ' The key is not shortened here, so it matches only keys that fit within 200
                ' characters.
                Await c.ExecuteAsync("DELETE FROM TALTENIX.erp_recent WHERE gebruiker = @wie AND sleutel = @sleutel", New With {.wie = Wie, .sleutel = sleutel})
            End Using
        End Function

        Public Async Function FavorietenAsync() As Task(Of List(Of Favoriet)) Implements IFavorieten.FavorietenAsync
            Using c = Await OpenAsync()
                ' The creation time is returned in Laatst, and ts_crea only breaks ties between
                ' equal position numbers.
                Return (Await c.QueryAsync(Of Favoriet)("
SELECT sleutel AS Sleutel, titel AS Titel, ISNULL(onder, N'') AS Onder, ISNULL(icoon, N'') AS Icoon, ISNULL(soort, N'') AS Soort, ts_crea AS Laatst
FROM TALTENIX.erp_favoriet WHERE gebruiker = @wie ORDER BY volgnr, ts_crea", New With {.wie = Wie})).ToList
            End Using
        End Function
#End Region

    End Class

End Namespace
