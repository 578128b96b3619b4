' Removes one placement of an article (location plus position) from stock, and searches active
' stock placements quickly. Removal runs in a single transaction: it locks the matching placement
' rows, refuses while any quantity or reservation remains, deletes the placement, and then clears
' the article from all stock tables once nothing meaningful is left. The search escapes LIKE
' wildcards in the input, matches codes and EAN by prefix and the description anywhere, and ranks
' exact code or EAN hits first.
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Voorraad
  Partial Public Class SqlVoorraadbeheer
    Implements IVoorraadbeheer
    Implements IVoorraadActies
    Implements IBibliotheekMatch
    Implements IBeginvoorraad

    ''' <summary>
    ''' Returns an empty string on success and a user message on refusal; an early Return leaves the
    ''' Using blocks without Commit, so nothing is changed.
    ''' </summary>
    Public Async Function VanLocatieVerwijderenAsync(artId As Integer, artType As Integer, locatieId As Integer, plaats As String) As Task(Of String) Implements IVoorraadActies.VanLocatieVerwijderenAsync

      ' A missing position counts as empty, matching the ISNULL([position], N'') comparisons in
      ' every query below.
      Dim pl As String = If(plaats, "")

      Using db As SqlConnection = Await _db.OpenAsync(Threading.CancellationToken.None)

        Using txn = db.BeginTransaction

          ' Controleer of het artikel nog op deze plaats ligt
          Dim huidig = Await db.QuerySingleOrDefaultAsync(Of (Aantal As Double, Gereserveerd As Double)?)("
SELECT ISNULL(SUM(qty_on_stock), 0), ISNULL(SUM(qty_on_reservation), 0) FROM TALTENIX.stock_location WITH (UPDLOCK)
WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @pl HAVING COUNT(*) > 0", New With {artId, artType, locatieId, pl}, txn)

          ' HAVING COUNT(*) > 0 makes the aggregate return no row when the placement does not
          ' exist, so the nullable tuple stays empty; UPDLOCK holds the rows until the transaction
          ' ends.
          If Not huidig.HasValue Then
            Return "Dit artikel ligt niet (meer) op deze locatie en plaats."
          End If

          ' Math.Abs with a 0.0000001 tolerance ignores rounding residue, while negative
          ' quantities block removal as well.
          If Math.Abs(huidig.Value.Aantal) > 0.0000001 Then
            Return $"Er ligt nog {huidig.Value.Aantal:#,##0.##} op deze plaats; boek dat eerst af of verplaats het."
          End If

          Dim heeftReservaties As Integer = Await db.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.stock_reservation WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @pl", New With {artId, artType, locatieId, pl}, txn)
          ' Either a reservation row or a reserved quantity on the placement itself is enough to
          ' refuse.
          If heeftReservaties > 0 OrElse huidig.Value.Gereserveerd > 0.0000001 Then
            Return "Er is nog iets gereserveerd op deze plaats; geef de reservatie eerst vrij."
          End If

          ' We kunnen deze plaatsing (locatie + positie) verwijderen
          Await db.ExecuteAsync("DELETE FROM TALTENIX.stock_location WHERE art_id = @artId AND art_type = @artType AND location_id = @locatieId AND ISNULL([position], N'') = @pl", New With {artId, artType, locatieId, pl}, txn)

          ' Als er nu helemaal geen posities meer van dit artikel zijn, dan haal deze ook helemaal uit de voorraad
          Dim aantallen As (Locaties As Integer, Aantal As Double) = Await db.QuerySingleAsync(Of (Locaties As Integer, Aantal As Double))("SELECT COUNT(*), ISNULL(SUM(qty_on_stock), 0) FROM TALTENIX.stock_location WHERE art_id = @artId AND art_type = @artType", New With {artId, artType}, txn)
          ' Full cleanup happens when no placements remain, or when the remaining ones sum to zero
          ' and the article has no reservations anywhere. For example, two other positions holding
          ' 0 each with no reservations remove the whole article. The reservation count only runs
          ' when the sum check passes.
          If aantallen.Locaties = 0 OrElse (Math.Abs(aantallen.Aantal) < 0.0000001 AndAlso Await db.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.stock_reservation WHERE art_id = @artId AND art_type = @artType", New With {artId, artType}, txn) = 0) Then
            ' For art_type 1, the material's stock flag is also reset.
            Await db.ExecuteAsync("
DELETE FROM TALTENIX.stock_location WHERE art_id = @artId AND art_type = @artType;
DELETE FROM TALTENIX.stock_loc WHERE art_id = @artId AND art_type = @artType;
DELETE FROM TALTENIX.stock WHERE art_id = @artId AND art_type = @artType;
IF @artType = 1 UPDATE TALTENIX.material SET fl_stock = 0 WHERE id = @artId;", New With {artId, artType}, txn)
          End If

          ' Commit is reached only after every check has passed.
          txn.Commit()
        End Using

      End Using

      Return ""

    End Function

    Public Overloads Async Function ZoekSnelAsync(tekst As String, maximum As Integer, Optional annuleer As Threading.CancellationToken = Nothing) As Task(Of List(Of VoorraadRij)) Implements IVoorraadActies.ZoekSnelAsync

      ' Brackets are escaped first so that the brackets added for % and _ are not escaped again;
      ' "10%_a" becomes "10[%][_]a".
      Dim patroon As String = If(tekst, "").Trim.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
      ' Blank or null text returns an empty list without opening a connection.
      If patroon = "" Then
        Return New List(Of VoorraadRij)
      End If

      Using db As SqlConnection = Await _db.OpenAsync(annuleer)

        ' Each row is one placement, so an article on three positions yields three rows. The
        ' maximum is raised to at least 1, @t holds the unescaped trimmed text for exact-match
        ' ranking, and a null fl_active counts as active.
        Dim lijst = Await db.QueryAsync(Of VoorraadRij)(New CommandDefinition("
SELECT TOP (@maximum) s.art_id AS ArtId, s.art_type AS ArtType, ISNULL(s.call_id, N'') AS Code, ISNULL(s.call_id2, N'') AS Code2, ISNULL(s.ref, N'') AS Ean,
       ISNULL(s.descr_l1, N'') AS Omschrijving, ISNULL(s.unit, N'') AS Eenheid, sl.location_id AS LocatieId, ISNULL(l.location, N'') AS Locatie,
       ISNULL(sl.[position], N'') AS Plaats, ISNULL(sl.qty_on_stock, 0) AS Aantal
FROM TALTENIX.stock AS s
INNER JOIN TALTENIX.stock_location AS sl ON sl.art_id = s.art_id AND sl.art_type = s.art_type
INNER JOIN TALTENIX.location AS l ON l.id = sl.location_id
WHERE ISNULL(s.fl_active, 1) = 1
  AND (s.call_id LIKE @begin OR s.call_id2 LIKE @begin OR s.ref LIKE @begin OR s.descr_l1 LIKE @patroon)
ORDER BY CASE WHEN s.call_id = @t OR s.ref = @t THEN 0 ELSE 1 END, s.call_id, l.location, sl.[position]",
New With {.maximum = Math.Max(1, maximum), .t = If(tekst, "").Trim, .begin = patroon & "%", .patroon = "%" & patroon & "%"}, commandTimeout:=30, flags:=CommandFlags.Buffered, cancellationToken:=annuleer))

        ' The query is buffered, so the rows are already loaded before the connection closes.
        Return lijst.ToList
      End Using

    End Function

  End Class
End Namespace
