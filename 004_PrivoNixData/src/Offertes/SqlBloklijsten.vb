' Stores named block lists in the SQL Server table TALTENIX.erp_bloklijst through Dapper, and each
' row holds the chosen quote lines and their bound manual resources as one JSON document. Every
' method opens its own connection through the shared database object. Only BewaarAsync creates the
' table. The read and delete methods first check that the table exists, and if it does not they
' return an empty list, Nothing, or do nothing. Saving is keyed on the unique name, so saving
' again under an existing name overwrites that row and keeps its id.
Imports PrivoNix.Offertes
Imports Dapper

Namespace Offertes
    ''' <summary>SQL-implementatie van <see cref="IBloklijsten"/>: eigen tabel <c>TALTENIX.erp_bloklijst</c>.</summary>
    Public Class SqlBloklijsten
        Implements IBloklijsten

        Private ReadOnly _db As TaltenixDatabase

        ' Fail-safe aanmaak (idempotent).
        Private Const MaakTabel As String = "
IF OBJECT_ID(N'TALTENIX.erp_bloklijst', N'U') IS NULL
CREATE TABLE TALTENIX.erp_bloklijst (
    id int IDENTITY(1, 1) NOT NULL CONSTRAINT PK_erp_bloklijst PRIMARY KEY,
    naam nvarchar(100) NOT NULL CONSTRAINT UQ_erp_bloklijst_naam UNIQUE,
    inhoud nvarchar(max) NOT NULL, aantal_lijnen int NOT NULL, aantal_posten int NOT NULL,
    ts_crea datetime NULL, user_crea nvarchar(15) NULL, ts_modif datetime NULL, user_modif nvarchar(15) NULL);"

        Public Sub New(db As TaltenixDatabase)
            _db = db
        End Sub

        ''' <summary>
        ''' Returns s unchanged when it already fits, otherwise its first n characters; s must not
        ''' be Nothing, which is why the caller substitutes an empty string.
        ''' </summary>
        Private Shared Function Left(s As String, n As Integer) As String
            If s.Length <= n Then Return s
            Return s.Substring(0, n)
        End Function

        ''' <summary>De opgeslagen inhoud: enkel de bloklijnen en de details van de manueel ingebrachte middelen.</summary>
        Private Class Inhoud
            ''' <summary>
            ''' Both lists start empty, so a new Inhoud never serializes null lists; these two
            ''' properties are all the JSON holds.
            ''' </summary>
            Public Property Lijnen As New List(Of OfferteLijn)
            Public Property Middelen As New List(Of ElementMiddel)
        End Class

        Private Shared Async Function BestaatAsync(conn As Microsoft.Data.SqlClient.SqlConnection) As Task(Of Boolean)
            ' OBJECT_ID with type N'U' looks for a user table, and the CASE turns the result into
            ' 1 or 0 so a single integer comes back.
            Dim n As Integer = Await conn.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_bloklijst', N'U') IS NULL THEN 0 ELSE 1 END")
            Return (n = 1)
        End Function

        ''' <summary>De lijst: samenvatting zonder de (zware) inhoud.</summary>
        Public Async Function LijstAsync() As Task(Of List(Of Bloklijst)) Implements IBloklijsten.LijstAsync
            Using conn = Await _db.OpenAsync()
                If Not Await BestaatAsync(conn) Then Return New List(Of Bloklijst)
                ' Leaves out the inhoud column so the overview stays light; a row never modified
                ' reports its creation time as GewijzigdOp, and a missing creator becomes an empty
                ' string.
                Dim rijen = Await conn.QueryAsync(Of Bloklijst)("
SELECT id AS Id, naam AS Naam, aantal_lijnen AS AantalLijnen, aantal_posten AS AantalPosten, ISNULL(user_crea, N'') AS AangemaaktDoor,
       ISNULL(ts_modif, ts_crea) AS GewijzigdOp
FROM TALTENIX.erp_bloklijst ORDER BY naam")
                Return rijen.ToList
            End Using
        End Function

        ''' <summary>Eén bloklijst met deserialisatie van de inhoud.</summary>
        Public Async Function HaalAsync(id As Integer) As Task(Of Bloklijst) Implements IBloklijsten.HaalAsync
            Using conn = Await _db.OpenAsync()
                If Not Await BestaatAsync(conn) Then Return Nothing

                ' When no row matches, the default tuple comes back with naam Nothing, which the
                ' next line treats as not found.
                Dim rij As (naam As String, inhoud As String) = Await conn.QuerySingleOrDefaultAsync(Of (naam As String, inhoud As String))("SELECT naam, inhoud FROM TALTENIX.erp_bloklijst WHERE id = @id", New With {.id = id})
                If rij.naam Is Nothing Then Return Nothing
                ' A stored JSON value of null deserializes to Nothing, so inh?. yields empty lists
                ' and an AantalLijnen of 0 in that case.
                Dim inh = Text.Json.JsonSerializer.Deserialize(Of Inhoud)(rij.inhoud)
                Return New Bloklijst With {.Id = id, .Naam = rij.naam, .Lijnen = If(inh?.Lijnen, New List(Of OfferteLijn)), .Middelen = If(inh?.Middelen, New List(Of ElementMiddel)), .AantalLijnen = If(inh?.Lijnen?.Count, 0)}
            End Using
        End Function

        ''' <summary>Schrijven: naam (uniek) als sleutel; insert of update. Tabel wordt voor alles aangemaakt (fail-safe).</summary>
        Public Async Function BewaarAsync(naam As String, lijnen As IEnumerable(Of OfferteLijn), middelen As IEnumerable(Of ElementMiddel)) As Task(Of Integer) Implements IBloklijsten.BewaarAsync
            naam = If(naam, "").Trim
            If naam = "" Then Throw New InvalidOperationException("Geef de bloklijst een naam.")
            ' Cut to the column width of 100; names that share their first 100 characters
            ' therefore save to the same row.
            If naam.Length > 100 Then naam = naam.Substring(0, 100)

            Dim lst = lijnen.ToList
            If lst.Count = 0 Then Throw New InvalidOperationException("Kies eerst de lijnen voor de bloklijst.")
            ' Alleen de middelen die gebonden zijn aan een van die lijnen meenemen (manuele inbreng).
            Dim idsGebonden = lst.Where(Function(x) x.IsElement).Select(Function(x) x.CompositionId).ToHashSet
            ' Example: element lines with CompositionId 7 and 9, and resources with 7, 8 and 9,
            ' keep only the resources with 7 and 9.
            Dim inh As New Inhoud With {.Lijnen = lst, .Middelen = middelen.Where(Function(m) idsGebonden.Contains(m.CompositionId)).ToList}
            Dim inhoudJson = Text.Json.JsonSerializer.Serialize(inh)
            ' The counts are stored next to the JSON so LijstAsync needs no deserialization: five
            ' lines of which two are posts give lijnen 5 and posten 2. The user is cut to 15
            ' characters to fit user_crea and user_modif.
            Dim parameters = New With {.naam = naam, .inhoud = inhoudJson, .lijnen = lst.Count, .posten = lst.Where(Function(x) x.IsPost).Count, .wie = Left(If(_db.Gebruiker, ""), 15)}

            Using conn = Await _db.OpenAsync()
                ' Runs the idempotent create before every save, so the first save on an empty
                ' database also succeeds.
                Await conn.ExecuteAsync(MaakTabel)
                ' Under SERIALIZABLE the update locks the key range of the name, so a concurrent
                ' save of the same new name waits instead of also inserting; the closing SELECT
                ' returns the id for both the update path and the insert path.
                Return Await conn.ExecuteScalarAsync(Of Integer)("
SET TRANSACTION ISOLATION LEVEL SERIALIZABLE;
BEGIN TRAN;
UPDATE TALTENIX.erp_bloklijst SET inhoud = @inhoud, aantal_lijnen = @lijnen, aantal_posten = @posten, ts_modif = GETDATE(), user_modif = @wie WHERE naam = @naam;
IF @@ROWCOUNT = 0
    INSERT INTO TALTENIX.erp_bloklijst (naam, inhoud, aantal_lijnen, aantal_posten, ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@naam, @inhoud, @lijnen, @posten, GETDATE(), @wie, GETDATE(), @wie);
COMMIT;
SELECT id FROM TALTENIX.erp_bloklijst WHERE naam = @naam;",
                                                     parameters)
            End Using
        End Function

        Public Async Function VerwijderAsync(id As Integer) As Task Implements IBloklijsten.VerwijderAsync
            Using conn = Await _db.OpenAsync()
                ' Deleting from a missing table does nothing, and an unknown id deletes no row.
                If Not Await BestaatAsync(conn) Then Return
                Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_bloklijst WHERE id = @id", New With {.id = id})
            End Using
        End Function
    End Class
End Namespace
