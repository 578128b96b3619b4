Imports System.Threading
Imports PrivoNix.Data.Documenten
Imports PrivoNix.Documenten
Imports PrivoNix.Voorraad
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Voorraad

  ''' <summary>SQL-implementatie van <see cref="IScannen"/>: zoekt codes, boekt naar werkbonnen, verplaatst en koppelt EANs.</summary>
  Public Class SqlScannen
    Implements IScannen

    ''' <summary>Bronsoort van een voorraadboeking bij het verplaatsen van voorraad.</summary>
    Private Const BronVoorraad As Integer = 6

    ''' <summary>Bronsoort van een voorraadboeking op een werkbon.</summary>
    Private Const BronWerkbon As Integer = 7

    Private ReadOnly _db As TaltenixDatabase
    Private ReadOnly _werkbonnen As IWerkbonnen
    Private ReadOnly _artikelen As IArtikelen

    Public Sub New(db As TaltenixDatabase, werkbonnen As IWerkbonnen, artikelen As IArtikelen)
      _db = db
      _werkbonnen = werkbonnen
      _artikelen = artikelen
    End Sub

    ''' <summary>Een lege scancode, of een die enkel nullen bevat, zegt niets.</summary>
    Private Shared Function Nietszeggend(code As String) As Boolean
      ' "" and "0000" both count as saying nothing.
      If code <> "" Then Return code.All(Function(c) c = "0"c)
      Return True
    End Function

    ''' <summary>De werkbon moet bestaan, niet geannuleerd en niet vergrendeld zijn om materiaal aan te hangen.</summary>
    Private Shared Function WerkbonFout(nr As String, w As Werkbon) As String
      If w Is Nothing Then Return $"Werkbon {nr} bestaat niet."
      If w.IsGeannuleerd Then Return $"Werkbon {nr} is geannuleerd."
      If w.Vergrendeld <> "" Then Return $"Werkbon {nr} is {w.Vergrendeld}."
      Return ""
    End Function

    ''' <summary>Controleert of er materiaal op de werkbon gescand mag worden; leeg als alles in orde is.</summary>
    Public Async Function WerkbonOkAsync(werkbon As String) As Task(Of String) Implements IScannen.WerkbonOkAsync
      Dim nr = If(werkbon, "").Trim()
      If nr = "" Then Return "Geef het nummer van de werkbon."

      Dim w = Await _werkbonnen.HaalAsync(nr)
      Return WerkbonFout(nr, w)
    End Function

    ''' <summary>
    ''' De gescande lijnen als materiaallijnen, met hun prijzen, op de werkbon zetten en de werkbon bewaren. Daarna wordt
    ''' per lijn de voorraad van zijn locatie en plaats afgeboekt via <see cref="SqlVoorraad.BoekAsync"/>. Kloppen de
    ''' nieuwe lijnen niet meer, omdat de werkbon intussen elders werd gewijzigd, of mislukt de afboeking, dan wordt dat
    ''' als foutmelding gemeld.
    ''' </summary>
    Public Async Function NaarWerkbonAsync(werkbon As String, lijnen As IList(Of ScanLijn)) As Task(Of String) Implements IScannen.NaarWerkbonAsync
      Dim nr = If(werkbon, "").Trim()
      ' Lines without a count or without an article are ignored, so they cannot make the list
      ' non-empty.
      Dim gescand = If(lijnen, New List(Of ScanLijn)()).Where(Function(x) x.Aantal <> 0 AndAlso x.ArtId <> 0).ToList()
      If gescand.Count = 0 Then Return "Er is niets te verwerken."

      If gescand.Any(Function(x) x.ArtType <> 1) Then Return "Enkel materiaal kan gescand worden."
      If gescand.Any(Function(x) x.LocatieId = 0) Then Return "Niet elk artikel heeft een locatie: kies waar het vandaan komt."

      Dim w = Await _werkbonnen.HaalAsync(nr)
      Dim fout = WerkbonFout(nr, w)
      If fout <> "" Then Return fout

      ' The price agreement is only passed when it applies. Otherwise "" is used.
      Dim prijzen = Await _artikelen.PrijzenAsync(gescand.Select(Function(x) x.ArtId), If(w.Prijsbepaling IsNot Nothing AndAlso w.Prijsbepaling.AfspraakGeldt, w.Prijsbepaling.Afspraak, ""))

      ' Sequence numbers of the material lines already on the work order are recorded before
      ' saving. That is how the lines added by this save are told apart afterwards.
      Dim bestaand = New HashSet(Of Integer)(w.Lijnen.Where(Function(x) Not x.IsUren).Select(Function(x) x.Volgnr))

      For Each s In gescand
        Dim p As ArtikelPrijzen = Nothing
        prijzen.TryGetValue(s.ArtId, p)
        ' An article missing from the price lookup is priced from empty prices.
        Dim uit = Prijsregels.Bereken(w.Prijsbepaling, If(p, New ArtikelPrijzen()))
        w.Lijnen.Add(New DocumentLijn With {.ArtikelId = s.ArtId, .ArtikelType = 1, .Artikelcode = s.Code, .Omschrijving = s.Omschrijving, .Eenheid = s.Eenheid, .Aantal = s.Aantal, .Eenheidsprijs = uit.Prijs, .Standaardprijs = uit.Standaardprijs, .Korting = uit.Korting, .Prijstype = If(w.Prijsbepaling?.Prijstype, 0), .Kortingsgroep = If(w.Prijsbepaling?.Kortingsgroep, 0), .Catalogusprijs = If(p?.Catalogusprijs, 0), .Kostprijs = s.Kostprijs})
      Next

      ' bewaren wij volledig weer op
      Dim resultaat = Await _werkbonnen.BewaarAsync(w)
      ' The save happens before the transaction below, so from here on a failure leaves the new
      ' lines on the work order without any stock booked out.
      If resultaat.Fout <> "" Then Return resultaat.Fout

      Using conn = Await _db.OpenAsync(CancellationToken.None)
        Using tx = conn.BeginTransaction()
          Try
            ' Nieuwe werkbonlijnen krijgen pas bij het bewaren een volgnummer.
            Dim volgnrs = Await conn.QueryAsync(Of (Integer, Integer))("SELECT seq_nr, ISNULL(art_id, 0) FROM TALTENIX.workdoc_material WHERE workdoc_id = @nr ORDER BY seq_nr", New With {.nr = nr}, tx)
            Dim nieuw = volgnrs.Where(Function(x) Not bestaand.Contains(x.Item1)).ToList()
            ' New lines are matched to the scanned lines by position, so both lists must have the
            ' same count and the same article at each index. Any mismatch rolls back before
            ' anything is booked.
            If nieuw.Count <> gescand.Count OrElse Enumerable.Range(0, gescand.Count).Any(Function(i) nieuw(i).Item2 <> gescand(i).ArtId) Then
              tx.Rollback()
              Return $"De lijnen staan op werkbon {nr}, maar de voorraad is niet afgeboekt: de werkbon werd intussen ook elders gewijzigd. Boek de voorraad op de werkbon zelf af."
            End If

            ' A work order without a relation books against relation 0.
            Dim relatie = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(relation_id, 0) FROM TALTENIX.workdoc WHERE id = @nr", New With {.nr = nr}, tx)
            For i = 0 To gescand.Count - 1
              Dim s = gescand(i)
              ' The stock is booked out, so a scan of 3 books -3. A negative scan count gets
              ' through the filter and books stock back in.
              Await SqlVoorraad.BoekAsync(conn, tx, s.ArtId, 1, s.LocatieId, s.Plaats, BronWerkbon, nr, relatie, s.Kostprijs, -s.Aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
              ' The position is cut to 20 characters when it is stored on the line.
              Await conn.ExecuteAsync("UPDATE TALTENIX.workdoc_material SET stock = 1, location_id = @LocatieId, position = LEFT(@Plaats, 20) WHERE workdoc_id = @nr AND seq_nr = @seq", New With {s.LocatieId, s.Plaats, .nr = nr, .seq = nieuw(i).Item1}, tx)
            Next

            ' The work order is only flagged as stock-booked after every line has been booked.
            ' This happens in the same transaction.
            Await conn.ExecuteAsync("UPDATE TALTENIX.workdoc SET fl_stockbooked = 1 WHERE id = @nr", New With {.nr = nr}, tx)
            tx.Commit()
            Return ""
          Catch ex As Exception
            tx.Rollback()
            Return $"De lijnen staan op werkbon {nr}, maar de voorraad is niet afgeboekt: {ex.Message}"
          End Try
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Een of meerdere artikelen verplaatsen naar een andere locatie/plaats: een afboeking op de huidige plaats en een
    ''' opboeking op de nieuwe, samen per lijn. Lijnen die al op de nieuwe plaats liggen, worden overgeslagen.
    ''' </summary>
    Public Async Function VerplaatsAsync(naarLocatie As Integer, naarPlaats As String, lijnen As IList(Of ScanLijn)) As Task(Of String) Implements IScannen.VerplaatsAsync
      ' Only positive counts are moved. Zero or negative counts and lines without an article are
      ' dropped silently.
      Dim gescand = If(lijnen, New List(Of ScanLijn)()).Where(Function(x) x.Aantal > 0 AndAlso x.ArtId <> 0).ToList()
      If gescand.Count = 0 Then Return "Er is niets te verplaatsen."
      If naarLocatie = 0 Then Return "Kies naar welke locatie het gaat."
      If gescand.Any(Function(x) x.LocatieId = 0) Then Return "Niet elk artikel heeft een locatie: kies waar het vandaan komt."
      ' This check only applies to an explicit target position. An empty one is resolved per
      ' article in the loop.
      If gescand.Any(Function(x) x.LocatieId = naarLocatie AndAlso String.Equals(x.Plaats, If(naarPlaats, ""), StringComparison.OrdinalIgnoreCase) AndAlso If(naarPlaats, "") <> "") Then Return "Een artikel ligt al op die locatie en plaats."

      Using conn = Await _db.OpenAsync(CancellationToken.None)
        Using tx = conn.BeginTransaction()
          Try
            For Each s In gescand
              Dim naar = If(naarPlaats, "").Trim()
              If naar = "" Then
                ' With no target position given, each article goes to the position where it has
                ' the most stock at the target location. If it has no row there, the position is
                ' "".
                naar = If(Await conn.ExecuteScalarAsync(Of String)("SELECT TOP (1) ISNULL(position, N'') FROM TALTENIX.stock_location WHERE location_id = @naarLocatie AND art_id = @ArtId AND art_type = 1 ORDER BY qty_on_stock DESC", New With {naarLocatie, s.ArtId}, tx), "")
              End If
              ' A line already at the target location and position is skipped, comparing without
              ' case, so it gets no zero-sum pair of bookings.
              If s.LocatieId = naarLocatie AndAlso String.Equals(s.Plaats, naar, StringComparison.OrdinalIgnoreCase) Then Continue For
              ' The booking out and the booking in are in one transaction. One failing line rolls
              ' back every line.
              Await SqlVoorraad.BoekAsync(conn, tx, s.ArtId, 1, s.LocatieId, s.Plaats, BronVoorraad, "", 0, s.Kostprijs, -s.Aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
              Await SqlVoorraad.BoekAsync(conn, tx, s.ArtId, 1, naarLocatie, naar, BronVoorraad, "", 0, s.Kostprijs, s.Aantal, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")
            Next
            tx.Commit()
            Return ""
          Catch ex As Exception
            tx.Rollback()
            Return ex.Message
          End Try
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Een scancode zoeken en zijn artikel met locatie-info terugbrengen. Eerst onder de EAN van de voorraad, dan onder
    ''' de artikelcode van het artikel, dan onder zijn tweede code en tenslotte onder zijn EAN. Nothing indien onbekend.
    ''' </summary>
    Public Async Function ZoekCodeAsync(code As String, Optional locatieId As Integer = 0) As Task(Of ScanArtikel) Implements IScannen.ZoekCodeAsync
      Dim c = If(code, "").Trim()
      ' Empty or all-zero codes, and codes over 100 characters, are not looked up at all.
      If Nietszeggend(c) OrElse c.Length > 100 Then Return Nothing

      Using conn = Await _db.OpenAsync(CancellationToken.None)
        Dim artId = 0, bron = ""
        ' The order of these lookups decides which match wins. Within one lookup, articles that
        ' have a stock record come first, then the highest id.
        Dim zoekingen = {
            ("EAN (voorraad)", "SELECT TOP (1) s.art_id FROM TALTENIX.stock AS s INNER JOIN TALTENIX.material AS m ON m.id = s.art_id WHERE s.art_type = 1 AND s.ref = @c"),
            ("artikelcode", "SELECT TOP (1) m.id FROM TALTENIX.material AS m WHERE m.call_id = @c ORDER BY CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.stock AS s WHERE s.art_id = m.id AND s.art_type = 1) THEN 0 ELSE 1 END, m.id DESC"),
            ("tweede code", "SELECT TOP (1) m.id FROM TALTENIX.material AS m WHERE m.call_id2 = @c ORDER BY CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.stock AS s WHERE s.art_id = m.id AND s.art_type = 1) THEN 0 ELSE 1 END, m.id DESC"),
            ("EAN", "SELECT TOP (1) m.id FROM TALTENIX.material AS m WHERE m.ref = @c ORDER BY CASE WHEN EXISTS (SELECT 1 FROM TALTENIX.stock AS s WHERE s.art_id = m.id AND s.art_type = 1) THEN 0 ELSE 1 END, m.id DESC")}
        For Each z In zoekingen
          ' No row yields 0, so the next lookup is tried.
          artId = Await conn.ExecuteScalarAsync(Of Integer)(z.Item2, New With {.c = c})
          If artId <> 0 Then
            bron = z.Item1
            Exit For
          End If
        Next
        If artId = 0 Then Return Nothing

        Dim artikel = Await ArtikelAsync(conn, artId, locatieId)
        If artikel IsNot Nothing Then artikel.GevondenOp = bron
        Return artikel
      End Using
    End Function

    ''' <summary>Het scan-artikel met zijn locatie: de gevraagde, of anders de standaard- of voorkeurlocatie.</summary>
    Private Shared Async Function ArtikelAsync(conn As SqlConnection, artId As Integer, locatieId As Integer) As Task(Of ScanArtikel)
      ' Code and description prefer the stock record, but the EAN prefers the article's own. Cost
      ' price falls back from stock to the article to 0.
      Dim artikel = Await conn.QueryFirstOrDefaultAsync(Of ScanArtikel)("
SELECT m.id AS ArtId, 1 AS ArtType, COALESCE(NULLIF(s.call_id, N''), NULLIF(m.call_id, N''), N'') AS Code,
       LEFT(COALESCE(NULLIF(s.descr_l1, N''), m.descr_l1, N''), 255) AS Omschrijving, ISNULL(m.unit, N'') AS Eenheid,
       COALESCE(NULLIF(m.ref, N''), NULLIF(s.ref, N''), N'') AS Ean, ISNULL(s.costprice, ISNULL(m.costprice, 0)) AS Kostprijs
FROM TALTENIX.material AS m LEFT JOIN TALTENIX.stock AS s ON s.art_id = m.id AND s.art_type = 1
WHERE m.id = @artId", New With {.artId = artId})
      If artikel Is Nothing Then Return Nothing

      ' With no location asked for, the default flag wins, then the preferred flag, then the most
      ' stock. Free stock is on stock minus reserved, for example 10 - 3 = 7.
      Dim locatie = Await conn.QueryFirstOrDefaultAsync(Of (Integer, String, String, Double))("
SELECT TOP (1) CAST(sl.location_id AS int), ISNULL(l.location, N''), ISNULL(sl.position, N''), ISNULL(sl.qty_on_stock, 0) - ISNULL(sl.qty_on_reservation, 0)
FROM TALTENIX.stock_location AS sl LEFT JOIN TALTENIX.location AS l ON l.id = sl.location_id
WHERE sl.art_id = @artId AND sl.art_type = 1 AND (@locatieId = 0 OR sl.location_id = @locatieId)
ORDER BY CASE WHEN @locatieId = 0 THEN CAST(ISNULL(sl.fl_default, 0) AS int) ELSE 0 END DESC,
         CASE WHEN @locatieId = 0 THEN CAST(ISNULL(sl.fl_prefered, 0) AS int) ELSE 0 END DESC, ISNULL(sl.qty_on_stock, 0) DESC",
        New With {.artId = artId, .locatieId = locatieId})
      ' Without a stock row, the requested location is used, or else the default location with the
      ' lowest id. The position is then empty and free stock is 0. If neither exists, LocatieId
      ' stays 0.
      If locatie.Item1 = 0 Then
        locatie = Await conn.QueryFirstOrDefaultAsync(Of (Integer, String, String, Double))("
SELECT TOP (1) CAST(id AS int), ISNULL(location, N''), N'', CAST(0 AS float) FROM TALTENIX.location
WHERE (@locatieId <> 0 AND id = @locatieId) OR (@locatieId = 0 AND ISNULL(fl_default, 0) <> 0) ORDER BY id",
          New With {.locatieId = locatieId})
      End If
      artikel.LocatieId = locatie.Item1
      artikel.Locatie = If(locatie.Item2, "")
      artikel.Plaats = If(locatie.Item3, "")
      artikel.Vrij = locatie.Item4

      Return artikel
    End Function

    ''' <summary>
    ''' Een EAN aan een bestaand artikel koppelen: op het artikel zelf en op zijn voorraad, zodat er voortaan op deze
    ''' code gescand kan worden. Een EAN die al bij een ander artikel hoort, wordt geweigerd.
    ''' </summary>
    Public Async Function KoppelEanAsync(artId As Integer, ean As String) As Task(Of String) Implements IScannen.KoppelEanAsync
      Dim e = If(ean, "").Trim()
      If Nietszeggend(e) Then Return "Geef een EAN."
      If e.Length > 50 Then Return "Een EAN is hoogstens 50 tekens lang."

      Using conn = Await _db.OpenAsync(CancellationToken.None)
        Using tx = conn.BeginTransaction()
          ' Both the article table and the stock table are checked for another article with this
          ' EAN. The first hit found is reported.
          Dim elders = Await conn.QueryFirstOrDefaultAsync(Of String)("
SELECT TOP (1) ISNULL(NULLIF(m.call_id, N''), CAST(m.id AS nvarchar(20))) FROM TALTENIX.material AS m WHERE m.ref = @e AND m.id <> @artId
UNION ALL
SELECT TOP (1) ISNULL(NULLIF(s.call_id, N''), CAST(s.art_id AS nvarchar(20))) FROM TALTENIX.stock AS s WHERE s.ref = @e AND s.art_type = 1 AND s.art_id <> @artId",
          New With {.e = e, .artId = artId}, tx)
          ' Returning here leaves the transaction uncommitted, so disposing it rolls it back.
          If elders IsNot Nothing Then Return $"EAN {e} hoort al bij artikel {elders.Trim()}."

          Dim bestaat = Await conn.ExecuteAsync("UPDATE TALTENIX.material SET ref = @e, ts_modif = GETDATE(), user_modif = @wie WHERE id = @artId",
              New With {.e = e, .artId = artId, .wie = _db.Gebruiker}, tx)
          ' Zero rows updated means the article id is unknown. The uncommitted transaction is
          ' rolled back on disposal.
          If bestaat = 0 Then Return $"Artikel {artId} bestaat niet (meer)."
          Await conn.ExecuteAsync("UPDATE TALTENIX.stock SET ref = @e, ts_modif = GETDATE(), user_modif = @wie WHERE art_id = @artId AND art_type = 1",
              New With {.e = e, .artId = artId, .wie = _db.Gebruiker}, tx)

          tx.Commit()
          Return ""
        End Using
      End Using
    End Function
  End Class
End Namespace
