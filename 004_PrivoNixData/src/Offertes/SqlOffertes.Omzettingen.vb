' Saves and deletes named conversion records in the erp_omzetting table, looks up article
' descriptions in one language, and supplies rows for an estimate view. Each method opens its own
' connection from _db, which is closed when its Using block ends. Saving creates the table first
' through MaakOmzettingTabel. Deleting checks that the table exists and does nothing if it is
' missing. Descriptions are fetched per article kind, in batches of at most 1000 ids.
Imports System.Threading
Imports PrivoNix.Data.Lijsten
Imports PrivoNix.Lijsten
Imports PrivoNix.Offertes
Imports Dapper

Namespace Offertes

    Partial Public Class SqlOffertes
        Implements IOffertes, IWeergavebron

        Public Async Function BewaarOmzettingAsync(o As Omzetting) As Threading.Tasks.Task(Of Integer) Implements IOffertes.BewaarOmzettingAsync
            ' The audit user is GebruikerNaam when it is not empty, otherwise the connection's
            ' user, cut to 30 characters.
            Dim wie = Kort(If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), 30)
            ' The pairs are stored as JSON, and a Nothing list is saved as an empty array with
            ' Aantal 0, so the count matches the stored pairs.
            Dim parameters = New With {.Id = o.Id, .Naam = Kort(o.Naam.Trim, 150), .Zoek = Kort(o.Zoek, 200), .Vervang = Kort(o.Vervang, 200), .Paren = Text.Json.JsonSerializer.Serialize(If(o.Paren, New List(Of OmzettingPaar))), .Aantal = If(o.Paren?.Count, 0), wie}
            Using db = Await _db.OpenAsync(CancellationToken.None)
                Await db.ExecuteAsync(MaakOmzettingTabel)
                ' A non-zero Id that exists is updated; otherwise a row with the same name is
                ' matched under UPDLOCK/HOLDLOCK, so two concurrent saves of a new name cannot
                ' both insert it. For example, with Id 7 absent and the name found on row 3, row 3
                ' is updated and 3 is returned.
                Return Await db.ExecuteScalarAsync(Of Integer)(
"
SET XACT_ABORT ON;
BEGIN TRANSACTION;
DECLARE @bestaand int = CASE WHEN @Id <> 0 AND EXISTS (SELECT 1 FROM TALTENIX.erp_omzetting WHERE id = @Id) THEN @Id
                             ELSE (SELECT id FROM TALTENIX.erp_omzetting WITH (UPDLOCK, HOLDLOCK) WHERE naam = @Naam) END;
IF @bestaand IS NULL
BEGIN
    INSERT INTO TALTENIX.erp_omzetting (naam, zoek, vervang, paren, aantal_paren, ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@Naam, @Zoek, @Vervang, @Paren, @Aantal, GETDATE(), @wie, GETDATE(), @wie);
    SET @bestaand = SCOPE_IDENTITY();
END
ELSE
    UPDATE TALTENIX.erp_omzetting SET naam = @Naam, zoek = @Zoek, vervang = @Vervang, paren = @Paren, aantal_paren = @Aantal, ts_modif = GETDATE(), user_modif = @wie
    WHERE id = @bestaand;
COMMIT TRANSACTION;
SELECT @bestaand;",
                    parameters)
            End Using
        End Function

        Public Async Function VerwijderOmzettingAsync(id As Integer) As Threading.Tasks.Task Implements IOffertes.VerwijderOmzettingAsync
            Using db = Await _db.OpenAsync(CancellationToken.None)
                ' OBJECT_ID with type 'U' checks for a user table, so deleting before any save
                ' returns without an error.
                Dim bestaat = Await db.ExecuteScalarAsync(Of Integer)("SELECT CASE WHEN OBJECT_ID(N'TALTENIX.erp_omzetting', N'U') IS NULL THEN 0 ELSE 1 END")
                If bestaat = 0 Then Exit Function
                Await db.ExecuteAsync("DELETE FROM TALTENIX.erp_omzetting WHERE id = @id", New With {.id = id})
            End Using
        End Function

        Public Async Function OmschrijvingenAsync(artikels As IEnumerable(Of (soort As Integer, id As Integer)), taal As Integer) As Task(Of Dictionary(Of String, String)) Implements IOffertes.OmschrijvingenAsync
            Dim resultaat As New Dictionary(Of String, String)
            ' taal is clamped to 1..4, so taal 0 reads descr_l1 and taal 6 reads descr_l4.
            Dim kolom = $"descr_l{Math.Max(1, Math.Min(4, taal))}"
            ' Articles whose kind is not one of these five numbers are never queried.
            Dim soorten = New (soort As Integer, tabel As String)() {
                (1, "material"), (2, "labor"), (3, "equipment"), (4, "subcontract"), (5, "element")}
            Using db = Await _db.OpenAsync(CancellationToken.None)
                For Each s In soorten
                    Dim deel = artikels.Where(Function(a) a.soort = s.soort).Select(Function(a) a.id).Distinct().ToList()
                    ' Batching limits the list that Dapper expands into IN parameters; 2500 ids
                    ' are read as batches starting at 0, 1000 and 2000.
                    For i = 0 To deel.Count - 1 Step 1000
                        Dim stuk = deel.Skip(i).Take(1000).ToList()
                        ' Null or blank descriptions are filtered out, so those articles are
                        ' missing from the result rather than mapped to empty text.
                        Dim rijen = Await db.QueryAsync(Of (id As Integer, oms As String))($"SELECT id, CAST({kolom} AS nvarchar(max)) FROM TALTENIX.{s.tabel} WHERE id IN @deel AND LTRIM(RTRIM(ISNULL(CAST({kolom} AS nvarchar(max)), N''))) <> N''", New With {.deel = stuk})
                        For Each rij In rijen
                            ' The same key is built by Offerteacties.ArtikelSleutel, so callers
                            ' can look up entries with it.
                            resultaat(Offerteacties.ArtikelSleutel(s.soort, rij.id)) = rij.oms
                        Next
                    Next
                Next
            End Using
            Return resultaat
        End Function

        Public Async Function WeergaveAsync(kolommen As IList(Of String), vanaf As Date?, maximum As Integer, Optional annuleer As CancellationToken = Nothing) As Task(Of WeergaveData) Implements IWeergavebron.WeergaveAsync
            Using db = Await _db.OpenAsync(annuleer)
                ' Estimates are joined to their status text from system code 21 and ordered newest
                ' first, with id breaking ties between equal dates.
                Return Await SqlWeergave.LaadAsync(db, WeergaveCatalogus(), kolommen, "e.id", $"FROM TALTENIX.estimate AS e LEFT JOIN {_db.Sys}code AS c21 ON c21.code = 21 AND c21.value = e.status", "", "e.[date]", "e.[date] DESC, e.id DESC", vanaf, maximum, annuleer)
            End Using
        End Function

    End Class
End Namespace
