' Moves selected material and labour lines from one work order to another and lists the open work
' orders that can receive them. VerplaatsDoelenAsync supplies candidate targets;
' VerplaatsLijnenAsync does the move inside one transaction. The move locks both work order rows,
' checks their flags and checks the chosen lines. It then renumbers and reassigns the lines, calls
' TotaalAsync for both orders and stamps both headers. Every rejection comes back as a Dutch
' message, and an empty string means success.
Imports PrivoNix.Documenten
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports System.Threading

Namespace Documenten

Partial Public Class SqlWerkbonnen
  Implements PrivoNix.Documenten.IWerkbonnen

  ''' <summary>
  ''' Geeft de open werkbonnen waarnaar lijnen van een werkbon verplaatst kunnen worden
  ''' </summary>
  ''' <param name="werkbon">Werkbonnummer (ID van werkbon)</param>
  ''' <returns>Maximaal 300 werkbonnen; die van dezelfde klant eerst, daarna de recentste</returns>
  Public Async Function VerplaatsDoelenAsync(werkbon As String) As Task(Of List(Of WerkbonKort)) Implements PrivoNix.Documenten.IWerkbonnen.VerplaatsDoelenAsync
    ' The CROSS JOIN needs the source row, so an unknown source id gives an empty list. A source
    ' with a NULL relation_id matches no customer, so the list is ordered by date alone.
    Using cn = Await _db.OpenAsync(CancellationToken.None)
      Return (Await cn.QueryAsync(Of WerkbonKort)(
        "
SELECT TOP (300) w.id AS Nummer, CAST(w.[date] AS date) AS Datum, ISNULL(w.name, N'') AS Klant, ISNULL(w.city, N'') AS Gemeente,
       LEFT(ISNULL(CAST(t.txt AS nvarchar(max)), N''), 120) AS Beschrijving, ISNULL(w.total_price, 0) AS Totaal,
       CAST(ISNULL(w.fl_finished, 0) AS bit) AS IsAfgewerkt
FROM TALTENIX.workdoc AS w
LEFT JOIN TALTENIX.txt AS t ON t.txt_id = w.workdescr AND w.workdescr > 0
CROSS JOIN (SELECT relation_id FROM TALTENIX.workdoc WHERE id = @werkbon) AS bron
WHERE w.id <> @werkbon AND ISNULL(w.fl_canceled, 0) = 0 AND ISNULL(w.fl_locked, 0) = 0 AND ISNULL(w.fl_invoice, 0) = 0
ORDER BY CASE WHEN w.relation_id = bron.relation_id THEN 0 ELSE 1 END, w.[date] DESC, w.id DESC",
        New With {.werkbon = werkbon})).ToList
    End Using
  End Function

  ''' <summary>
  ''' Verplaats materiaal- en urenlijnen van de ene werkbon naar de andere.
  ''' </summary>
  ''' <param name="van">Werkbonnummer (ID van werkbon)</param>
  ''' <param name="naar">Werkbonnummer (ID van werkbon)</param>
  ''' <param name="materiaal">SeqID's van de materiaallijnen</param>
  ''' <param name="uren">SeqID's van de urenlijnen</param>
  ''' <returns> "" bij geslaagde operatie, anders de foutmelding</returns>
  Public Async Function VerplaatsLijnenAsync(van As String, naar As String,
                                            materiaal As IEnumerable(Of Integer),
                                            uren As IEnumerable(Of Integer)) As Task(Of String) Implements PrivoNix.Documenten.IWerkbonnen.VerplaatsLijnenAsync
    ' A Nothing argument counts as an empty selection. Distinct removes repeated seq numbers, so
    ' the IN lists and the renumbering see each line only once.
    Dim mat = If(materiaal, Enumerable.Empty(Of Integer)()).Distinct.ToList
    Dim urn = If(uren, Enumerable.Empty(Of Integer)()).Distinct.ToList
    If mat.Count = 0 AndAlso urn.Count = 0 Then Return "Kies eerst de lijnen die mee moeten."

    ' The comparison ignores case, so "WB1" and "wb1" count as the same work order.
    If String.Equals(van, naar, StringComparison.OrdinalIgnoreCase) Then Return "Kies een andere werkbon."

    ' Falls back to the connection's user when no GebruikerNaam is set. The name is then cut to at
    ' most 15 characters for user_modif.
    Dim user = If(GebruikerNaam = "", If(_db.Gebruiker, ""), GebruikerNaam)
    Dim wie = Left(user, 15)

    Using cn = Await _db.OpenAsync(CancellationToken.None)
      Dim sql As String

      Using tr = cn.BeginTransaction
        ' UPDLOCK keeps the target row locked until the transaction ends. The tuple has more than
        ' seven fields, so fields 8 to 11 (kminvoice, canceled, locked, invoiced) are read through
        ' Rest.Item1 to Rest.Item4.
        Dim doel = Await cn.QueryFirstOrDefaultAsync(Of (String, Integer, Integer, Integer, Integer, Boolean, Boolean, Boolean, Boolean, Boolean, Boolean))(
          "
SELECT id, ISNULL(id_identity, 0), ISNULL(vat_type, 0), ISNULL(vat_code, 0), ISNULL(validationtype, 0),
       CAST(ISNULL(invoice_materials, 0) AS bit), CAST(ISNULL(invoice_hours, 0) AS bit), CAST(ISNULL(kminvoice, 0) AS bit),
       CAST(ISNULL(fl_canceled, 0) AS bit), CAST(ISNULL(fl_locked, 0) AS bit), CAST(ISNULL(fl_invoice, 0) AS bit)
FROM TALTENIX.workdoc WITH (UPDLOCK) WHERE id = @naar",
          New With {.naar = naar}, tr)
        ' With no matching row, QueryFirstOrDefaultAsync returns a default tuple, whose Item1 is
        ' Nothing.
        If doel.Item1 Is Nothing Then Return $"Werkbon {naar} bestaat niet."
        If doel.Rest.Item2 Then Return $"Werkbon {naar} is geannuleerd."
        If doel.Rest.Item3 Then Return $"Werkbon {naar} is vergrendeld."
        If doel.Rest.Item4 Then Return $"Werkbon {naar} is al gefactureerd."

        ' This locks the source row for the transaction and reads its state.
        Dim bron = Await cn.QueryFirstOrDefaultAsync(Of (String, Boolean, Boolean))(
          "SELECT id, CAST(ISNULL(fl_locked, 0) AS bit), CAST(ISNULL(fl_invoice, 0) AS bit) FROM TALTENIX.workdoc WITH (UPDLOCK) WHERE id = @van",
          New With {.van = van}, tr)
        ' A missing or blocked source is rejected before anything is written. A cancelled source
        ' is not checked here.
        If bron.Item1 Is Nothing Then Return $"Werkbon {van} bestaat niet."
        If bron.Item2 Then Return $"Werkbon {van} is vergrendeld."
        If bron.Item3 Then Return $"Werkbon {van} is al gefactureerd."

        If mat.Count > 0 Then
          ' Only reserved or transferred lines pass the filter. Item2 is therefore Nothing when
          ' every chosen line may move.
          Dim onmogelijk = Await cn.QueryFirstOrDefaultAsync(Of (Integer, String))(
            "
SELECT TOP (1) seq_nr, CASE WHEN ISNULL(transfer_type, 0) <> 0 THEN N'doorgeboekt' WHEN ISNULL(fl_reserved, 0) <> 0 THEN N'gereserveerd' ELSE N'' END
FROM TALTENIX.workdoc_material WHERE workdoc_id = @van AND seq_nr IN @mat AND (ISNULL(transfer_type, 0) <> 0 OR ISNULL(fl_reserved, 0) <> 0)",
            New With {.van = van, .mat = mat}, tr)
          If onmogelijk.Item2 IsNot Nothing Then
            Return $"Lijn {onmogelijk.Item1} is {onmogelijk.Item2}: die kan niet mee." &
                   If(onmogelijk.Item2 = "gereserveerd", " Haal eerst de reservatie weg (knop Voorraad…).", " Verwijder eerst de doorboeking.")
          End If

          sql =
          "
WITH nieuw AS (SELECT seq_nr AS oud, ROW_NUMBER() OVER (ORDER BY seq_nr) + ISNULL((SELECT MAX(seq_nr) FROM TALTENIX.workdoc_material WHERE workdoc_id = @naar), 0) AS nr
               FROM TALTENIX.workdoc_material WHERE workdoc_id = @van AND seq_nr IN @mat)
UPDATE m SET workdoc_id = @naar, id_workdoc = @Identiteit, seq_nr = n.nr, vat_code = @BtwCode, vat_type = @BtwType, validation_type = @Validatie,
             invoice = @Materiaal, ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.workdoc_material AS m JOIN nieuw AS n ON n.oud = m.seq_nr
WHERE m.workdoc_id = @van"

          ' The moved lines take the target's identity, VAT type and code, validation type and
          ' material invoicing flag.
          Await cn.ExecuteAsync(sql, New With {.van = van, .naar = naar, .mat = mat,
                                               .Identiteit = doel.Item2, .BtwCode = doel.Item4, .BtwType = doel.Item3, .Validatie = doel.Item5,
                                               .Materiaal = doel.Item6, .wie = wie}, tr)
        End If

        If urn.Count > 0 Then
          ' This check runs after the material update. An early return here leaves the transaction
          ' uncommitted, so its disposal rolls that update back.
          Dim onmogelijk = Await cn.ExecuteScalarAsync(Of Integer?)(
            "
SELECT TOP (1) seq_nr FROM TALTENIX.workdoc_labor WHERE workdoc_id = @van AND seq_nr IN @urn AND ISNULL(transfer_type, 0) <> 0",
            New With {.van = van, .urn = urn}, tr)
          If onmogelijk.HasValue Then
            Return $"Urenlijn {onmogelijk.Value} is doorgeboekt: die kan niet mee. Verwijder eerst de doorboeking."
          End If

          ' The labour lines are renumbered the same way, against the target's own labour lines.
          sql =
          "
WITH nieuw AS (SELECT seq_nr AS oud, ROW_NUMBER() OVER (ORDER BY seq_nr) + ISNULL((SELECT MAX(seq_nr) FROM TALTENIX.workdoc_labor WHERE workdoc_id = @naar), 0) AS nr
               FROM TALTENIX.workdoc_labor WHERE workdoc_id = @van AND seq_nr IN @urn)
UPDATE l SET workdoc_id = @naar, id_workdoc = @Identiteit, seq_nr = n.nr, vatcode = @BtwCode, vattype = @BtwType, validation_type = @Validatie,
             fl_invoice = @Uren, fl_kminvoice = @Km, ts_modif = GETDATE(), user_modif = @wie
FROM TALTENIX.workdoc_labor AS l JOIN nieuw AS n ON n.oud = l.seq_nr
WHERE l.workdoc_id = @van"

          ' The labour lines also take the target's hours and mileage invoicing flags, from Item7
          ' and Rest.Item1.
          Await cn.ExecuteAsync(sql, New With {.van = van, .naar = naar, .urn = urn,
                                               .Identiteit = doel.Item2, .BtwCode = doel.Item4, .BtwType = doel.Item3, .Validatie = doel.Item5,
                                               .Uren = doel.Item7, .Km = doel.Rest.Item1, .wie = wie}, tr)
        End If

        ' TotaalAsync runs for both orders on the same transaction after the moves, so it sees the
        ' lines in their new places.
        Await TotaalAsync(cn, tr, van)
        Await TotaalAsync(cn, tr, naar)

        ' Both headers get the same modification time and user.
        Await cn.ExecuteAsync(
          "UPDATE TALTENIX.workdoc SET ts_modif = GETDATE(), user_modif = @wie WHERE id IN (@van, @naar)",
          New With {.van = van, .naar = naar, .wie = wie}, tr)

        ' Nothing is kept until this commit. Any earlier return disposes the uncommitted
        ' transaction, which rolls back every change.
        tr.Commit()
        Return ""
      End Using

    End Using
  End Function


End Class

End Namespace
