Imports PrivoNix.Documenten
Imports PrivoNix.Documenten.Validatie
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Documenten
Partial Public Class SqlVoorraad
  Implements IVoorraad

  ''' <summary>
  ''' Picking: er werd net geleverd vanop stock; declareer voor elke lijn in <paramref name="picks"/>
  ''' het aantal dat werd gepickt. Schrijft een negatieve voorraadbeweging (picking) op de bron,
  ''' kort de reservatie in via <see cref="ReservatieMinAsync"/> en verhoogt het gepickte aantal
  ''' in de lijn. Wanneer de hele lijn gepickt is gaat de vlag fl_reserved op 0.
  ''' Een werkbon zonder openstaande gereserveerde artikellijnen krijgt fl_stockbooked = 1.
  ''' </summary>
  ''' <param name="picks">Lijst met (werkbon, volgnr, aantal) per gepickte lijn</param>
  ''' <returns>(aantal verwerkte lijnen, foutboodschap)</returns>
  Public Async Function PickenAsync(picks As IEnumerable(Of (Werkbon As String, Volgnr As Integer, Aantal As Double))) As Task(Of (Integer, String)) Implements IVoorraad.PickenAsync

    ' Lines with zero or negative quantities are dropped here, so only positive picks are booked
    ' and counted.
    Dim ps = picks.Where(Function(p) p.Aantal > 0).ToList()
    If ps.Count = 0 Then Return (0, "geef bij minstens één lijn een aantal")

    ' All lines and work-order flags share one transaction. A failure on any line rolls back every
    ' line booked before it.
    Using conn As SqlConnection = Await _db.OpenAsync(Nothing)
      Using tx = conn.BeginTransaction()
        For Each p In ps
          ' UPDLOCK keeps the material row locked until commit. A concurrent pick of the same line
          ' therefore waits and reads the updated quantity_picked.
          Dim materiaal = Await conn.QuerySingleOrDefaultAsync(Of (Artikel As Integer, Plaats As Integer, Positie As String, Kostprijs As Double, Gereserveerd As Double, Gepickt As Double, Relatie As Integer, IsGereserveerd As Boolean))("
SELECT ISNULL(m.art_id, 0), ISNULL(m.location_id, 0), ISNULL(m.position, N''), ISNULL(m.costprice, 0), ISNULL(m.quantity_to_reserve, 0), ISNULL(m.quantity_picked, 0),
       ISNULL(w.relation_id, 0), CAST(ISNULL(m.fl_reserved, 0) AS bit)
FROM TALTENIX.workdoc_material AS m WITH (UPDLOCK) INNER JOIN TALTENIX.workdoc AS w ON w.id = m.workdoc_id
WHERE m.workdoc_id = @Werkbon AND m.seq_nr = @Volgnr", New With {p.Werkbon, p.Volgnr}, tx)
          ' A missing line also lands here: the default tuple has IsGereserveerd False.
          If Not materiaal.IsGereserveerd Then
            tx.Rollback()
            Return (0, $"lijn {p.Volgnr} van werkbon {p.Werkbon} is niet (meer) gereserveerd")
          End If

          ' Picking is capped at the reserved remainder. For example, reserved 10, already picked
          ' 7 and asked 5 gives 3.
          Dim nieuwPickings = Math.Min(p.Aantal, materiaal.Gereserveerd - materiaal.Gepickt)
          If nieuwPickings <= 0 Then Continue For

          ' negatieve voorraadbeweging (picking) op de bron
          Await BoekAsync(conn, tx, materiaal.Artikel, ArtikelSoort.iMat, materiaal.Plaats, materiaal.Positie, VoorraadDocument.Werkbon, p.Werkbon, materiaal.Relatie, materiaal.Kostprijs, -nieuwPickings, _db.Gebruiker, 0, False, Nothing, Nothing, "", "")

          ' inkorting van de reservatie (verwijderd zodra er niets meer gereserveerd blijft)
          Await ReservatieMinAsync(conn, tx, materiaal.Artikel, p.Werkbon, materiaal.Plaats, materiaal.Positie, materiaal.Relatie, nieuwPickings)

          ' verhoging aantal gepickt in lijn
          Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc_material SET quantity_picked = ISNULL(quantity_picked, 0) + @aantal,
    fl_reserved = CASE WHEN ISNULL(quantity_picked, 0) + @aantal >= ISNULL(quantity_to_reserve, 0) - 0.0001 THEN 0 ELSE 1 END,
    ts_modif = GETDATE(), user_modif = @gebruiker
WHERE workdoc_id = @Werkbon AND seq_nr = @Volgnr", New With {.aantal = nieuwPickings, p.Werkbon, p.Volgnr, .gebruiker = _db.Gebruiker}, tx)
        Next

        ' This runs once per distinct work order, after all lines. The flag is set only when every
        ' stock article line has non-zero stock and fl_reserved 0.
        For Each werkbon In ps.Select(Function(p) p.Werkbon).Distinct()
          Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc SET fl_stockbooked = 1
WHERE id = @wb AND NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_material WHERE workdoc_id = @wb AND ISNULL(art_type, 0) = 1 AND ISNULL(art_id, 0) <> 0
                                AND (ISNULL(stock, 0) = 0 OR ISNULL(fl_reserved, 0) <> 0))", New With {.wb = werkbon}, tx)
        Next

        ' Commit happens only after every line and flag update succeeded.
        tx.Commit()
        Return (ps.Count, "")
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Vermindert de voorraadreservatie voor artikel <paramref name="artId"/> van werkbon
  ''' <paramref name="werkbon"/> op locatie/positie/relatie met <paramref name="aantal"/>.
  ''' Reservaties die op 0 uitkomen worden verwijderd uit stock_reservation.
  ''' Enkel art_type 1.
  ''' </summary>
  Private Shared Async Function ReservatieMinAsync(conn As SqlConnection, tx As SqlTransaction, artId As Integer, werkbon As String,
                                               locatie As Integer, positie As String, relatie As Integer, aantal As Double) As Task

    ' The update and delete run as one batch. The 0.0001 tolerance removes rows left with a tiny
    ' floating-point remainder.
    Await conn.ExecuteAsync("
UPDATE TALTENIX.stock_reservation SET qty_reserved = ISNULL(qty_reserved, 0) - @aantal, ts_modif = GETDATE()
WHERE art_id = @artId AND art_type = 1 AND doc_id = @werkbon AND doc_type = @doc AND location_id = @locatie AND ISNULL(position, N'') = @positie AND relation_id = @relatie;
DELETE FROM TALTENIX.stock_reservation
WHERE art_id = @artId AND art_type = 1 AND doc_id = @werkbon AND doc_type = @doc AND location_id = @locatie AND ISNULL(position, N'') = @positie AND relation_id = @relatie
  AND ISNULL(qty_reserved, 0) <= 0.0001;",
      New With {.artId = artId, .werkbon = werkbon, .doc = DocWerkbon, .locatie = locatie, .positie = Left(If(positie, ""), 20), .relatie = relatie, .aantal = aantal}, tx)

  End Function

  ''' <summary>
  ''' Verwijdert de voorraadreservatie voor lijn <paramref name="volgnr"/> van werkbon <paramref name="werkbon"/>;
  ''' een reeds gepickt aantal wordt met een tegenboeking teruggezet op de locatie.
  ''' </summary>
  Friend Shared Async Function ReservatieWegAsync(conn As SqlConnection, tx As SqlTransaction, werkbon As String, volgnr As Integer, gebruiker As String) As Task

    ' No matching line yields artId 0, and then nothing is done.
    Dim m = Await conn.QuerySingleOrDefaultAsync(Of (artId As Integer, locatie As Integer, positie As String, kostprijs As Double, gereserveerd As Double, gepickt As Double, relatie As Integer))("
SELECT ISNULL(m.art_id, 0), ISNULL(m.location_id, 0), ISNULL(m.position, N''), ISNULL(m.costprice, 0), ISNULL(m.quantity_to_reserve, 0), ISNULL(m.quantity_picked, 0), ISNULL(w.relation_id, 0)
FROM TALTENIX.workdoc_material AS m INNER JOIN TALTENIX.workdoc AS w ON w.id = m.workdoc_id WHERE m.workdoc_id = @werkbon AND m.seq_nr = @volgnr", New With {werkbon, volgnr}, tx)
    If m.artId <> 0 Then

      ' reservatie wegdoen in de generieke tabel
      If m.gereserveerd - m.gepickt > 0 Then
        ' Only the unpicked part is released, because picking already shrank the reservation. For
        ' example, reserved 10 and picked 4 releases 6.
        Await ReservatieMinAsync(conn, tx, m.artId, werkbon, m.locatie, m.positie, m.relatie, m.gereserveerd - m.gepickt)
      End If

      ' A positive quantity offsets the earlier negative picking booking. Lines with no location
      ' never had one.
      If m.gepickt > 0 AndAlso m.locatie <> 0 Then
        ' indien gepickt vanop een locatie dan bestaat er een voorraadbeweging ("nulliseren")
        Await BoekAsync(conn, tx, m.artId, ArtikelSoort.iMat, m.locatie, m.positie, VoorraadDocument.Werkbon, werkbon, m.relatie, m.kostprijs, m.gepickt, gebruiker, 0, False, Nothing, Nothing, "", "")
      End If

    End If

  End Function

End Class
End Namespace
