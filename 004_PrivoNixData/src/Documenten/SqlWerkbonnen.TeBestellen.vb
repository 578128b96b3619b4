' Reads what still has to be ordered for a work order, and gives shared helpers that copy table
' rows and read work-order header data inside a caller's transaction. TeBestellenAsync opens its
' own connection and reads in three steps: the header, then the open material lines, then the
' supplier prices for the articles on those lines. It stops early when the order is missing,
' cancelled or has no lines. KopieerRijenAsync and KopNaarProjectAsync do not open anything
' themselves. They run on the connection and transaction passed to them.
Imports Dapper
Imports PrivoNix.Documenten
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

Namespace Documenten

Partial Public Class SqlWerkbonnen
   Implements IWerkbonnen

   ''' <summary>
   ''' Copies the rows of TALTENIX.&lt;tabel&gt; that match waar back into the same table, inside
   ''' tx, so the copies roll back with the rest of the transaction. waar is SQL text over the
   ''' source alias w. Its parameters come from p.
   ''' </summary>
   Private Shared Async Function KopieerRijenAsync(conn As SqlConnection, tx As SqlTransaction, tabel As String,
                                                   vast As Dictionary(Of String, String), waar As String, p As DynamicParameters) As Task
      ' Computed and identity columns are left out because the server fills them itself, and
      ' columns of system type 189 are left out too. Ordering by column_id keeps the target list
      ' and the select list aligned.
      Dim kolommen = Await conn.QueryAsync(Of String)("
SELECT c.name FROM sys.columns AS c
WHERE c.object_id = OBJECT_ID(@tabel) AND c.is_computed = 0 AND c.is_identity = 0 AND c.system_type_id <> 189
ORDER BY c.column_id", New With {.tabel = "TALTENIX." & tabel}, tx)

      ' The column names are materialized once so that both joined lists are built from the same
      ' sequence in the same order.
      Dim kol = kolommen.ToList
      Dim doelkol = String.Join(", ", kol.Select(Function(k) "[" & k & "]"))
      ' A listed column takes the SQL expression vast gives it, whose parameters p must hold.
      ' Every other column is copied from the source row.
      Dim selkol = String.Join(", ", kol.Select(Function(k) If(vast IsNot Nothing AndAlso vast.ContainsKey(k), vast(k), "w.[" & k & "]")))
      ' With columns a and b and vast mapping b to "@x", doelkol is "[a], [b]" and selkol is
      ' "w.[a], @x". Each matched row is inserted again with b set to @x.
      Await conn.ExecuteAsync($"INSERT INTO TALTENIX.{tabel} ({doelkol}) SELECT {selkol} FROM TALTENIX.{tabel} AS w WHERE {waar}", p, tx)
   End Function

   Public Async Function TeBestellenAsync(werkbon As String) As Task(Of WerkbonTeBestellen) Implements IWerkbonnen.TeBestellenAsync
      ' The connection is disposed on every return path, the early ones included.
      Using conn = Await _db.OpenAsync()

         ' Hoofding
         Dim kop = Await conn.QueryFirstOrDefaultAsync(Of (Klant As Integer, Naam As String, Project As String, Datum As Date?, Geannuleerd As Boolean, Leveradres As String)) _
            ("
SELECT ISNULL(w.relation_id, 0), ISNULL(w.name, N''), LTRIM(RTRIM(ISNULL(w.project_id, N''))), CAST(w.[date] AS date), CAST(ISNULL(w.fl_canceled, 0) AS bit),
       ISNULL(CAST(t.txt AS nvarchar(max)), N'')
FROM TALTENIX.workdoc AS w LEFT JOIN TALTENIX.txt AS t ON t.txt_id = w.project_address AND w.project_address > 0
WHERE w.id = @werkbon", New With {.werkbon = werkbon})

         ' When no row is found, the tuple comes back as its default, with Naam Nothing. ISNULL
         ' turns Naam into an empty string for any row that exists, so Nothing can only mean the
         ' work order is missing.
         If kop.Naam Is Nothing Then
            Return New WerkbonTeBestellen() With {.Fout = "De werkbon bestaat niet."}
         End If

         ' Datum stays Nothing when the work order has no date.
         Dim resultaat = New WerkbonTeBestellen With {.RelatieId = kop.Klant, .Naam = kop.Naam, .ProjectId = kop.Project, .Datum = kop.Datum, .Leveradres = kop.Leveradres.Trim}

         ' A cancelled work order still returns its header fields, with Fout set and no lines.
         If kop.Geannuleerd Then
            resultaat.Fout = "De werkbon is geannuleerd."
            Return resultaat
         End If

         ' Lijnen van materiaal: enkel artikels die niet als “besteld” zijn aangeduid.
         ' Voor voorraadartikels en gereserveerde artikels moet eerst de transfer gebeuren.
         resultaat.Lijnen = (Await conn.QueryAsync(Of TeBestellenLijn)("
SELECT l.seq_nr AS Volgnr, 1 AS ArtType, l.art_id AS ArtId, ISNULL(l.call_id, N'') AS Code, ISNULL(CAST(l.descr AS nvarchar(max)), N'') AS Omschrijving,
       ISNULL(l.unit, N'') AS Eenheid, CASE WHEN ISNULL(l.quantity_to_order, 0) > 0 THEN l.quantity_to_order ELSE ISNULL(l.quantity, 0) END AS Aantal,
       ISNULL(l.costprice, 0) AS Kostprijs, CAST(ISNULL(l.[order], 0) AS bit) AS Aangeduid
FROM TALTENIX.workdoc_material AS l
WHERE l.workdoc_id = @werkbon AND ISNULL(l.art_type, 0) = 1 AND ISNULL(l.art_id, 0) <> 0 AND ISNULL(l.fl_ordered, 0) = 0
  AND (ISNULL(l.[order], 0) <> 0 OR (ISNULL(l.stock, 0) = 0 AND ISNULL(l.fl_reserved, 0) = 0 AND ISNULL(l.transfer_type, 0) = 0))
  AND (CASE WHEN ISNULL(l.quantity_to_order, 0) > 0 THEN l.quantity_to_order ELSE ISNULL(l.quantity, 0) END) > 0
ORDER BY l.seq_nr", New With {.werkbon = werkbon})).ToList
         ' Aantal is quantity_to_order when that is above zero, otherwise quantity. For example, 0
         ' and 5 give 5, and 0 and 0 drop the line. Returning here when there are no lines means
         ' the supplier query never receives an empty IN list.
         If resultaat.Lijnen.Count = 0 Then Return resultaat

         ' Suggesties
         Dim artikels = resultaat.Lijnen.Select(Function(l) l.ArtId).Distinct.ToList
         ' Voorkeur marks the material's default supplier. The sort puts that supplier first, then
         ' the others by seq_nr. The lookup gives an empty sequence for an article with no
         ' suppliers.
         Dim suggesties = (Await conn.QueryAsync(Of (Mat As Integer, Lever As Integer, Naam As String, Kost As Double, Catalogus As Double, Korting As Double, Code As String, Voorkeur As Boolean)) _
            ("
SELECT s.mat_id, s.supplier_id, ISNULL(r.name, N''), ISNULL(s.cost_price, 0), ISNULL(s.catalog_price, 0), ISNULL(s.discount, 0), ISNULL(s.supp_ref, N''), CAST(CASE WHEN s.supplier_id = m.supplier_id THEN 1 ELSE 0 END AS bit)
FROM TALTENIX.mat_supplier AS s JOIN TALTENIX.material AS m ON m.id = s.mat_id LEFT JOIN TALTENIX.relation AS r ON r.id = s.supplier_id
WHERE s.mat_id IN @artikels AND ISNULL(s.supplier_id, 0) <> 0
ORDER BY s.mat_id, CASE WHEN s.supplier_id = m.supplier_id THEN 0 ELSE 1 END, s.seq_nr",
            New With {.artikels = artikels})).ToLookup(Function(x) x.Mat)

         For Each l In resultaat.Lijnen
            ' Only the first row per supplier is kept, which the sort makes the preferred or
            ' lowest-seq_nr row. TeBestellen preselects the default supplier.
            l.Leveranciers =
               suggesties(l.ArtId).GroupBy(Function(x) x.Lever).Select(Function(g) g.First).Select(
                  Function(x) New LeverancierPrijs() With {.Id = x.Lever, .Naam = x.Naam, .Kostprijs = x.Kost, .Catalogusprijs = x.Catalogus,
                                                           .Korting = x.Korting, .Ref = x.Code, .TeBestellen = x.Voorkeur}).ToList
         Next

         Return resultaat
      End Using
   End Function

   ''' <summary>
   ''' Reads one work order with its project and customer flags inside tx. Bestaat is false when
   ''' project_id matches no project, and the default of KopNaarProject comes back when the work
   ''' order is missing.
   ''' </summary>
   Private Shared Async Function KopNaarProjectAsync(conn As SqlConnection, tx As SqlTransaction, wb As String) As Task(Of KopNaarProject)
      Return Await conn.QueryFirstOrDefaultAsync(Of KopNaarProject)("
SELECT ISNULL(w.project_id, N'') AS ProjectId, ISNULL(p.name, N'') AS Project, CAST(CASE WHEN p.id IS NULL THEN 0 ELSE 1 END AS bit) AS Bestaat,
       CAST(ISNULL(p.fl_locked, 0) AS bit) AS Vergrendeld, CAST(ISNULL(r.fl_blocked, 0) AS bit) AS KlantGeblokkeerd, CAST(ISNULL(w.fl_canceled, 0) AS bit) AS Geannuleerd,
       ISNULL(w.id_identity, 0) AS Identiteit, CAST(w.[date] AS date) AS Datum, ISNULL(w.name, N'') AS Klant, ISNULL(w.relation_id, 0) AS RelatieId,
       ISNULL(w.validationtype, 0) AS Validatie, ISNULL(w.estimate_id, N'') AS Offerte, CAST(ISNULL(w.invoice, 0) AS bit) AS Factureren,
       ISNULL(w.price_type, 0) AS PriceType, ISNULL(w.reduction_group, 0) AS ReductionGroup
FROM TALTENIX.workdoc AS w LEFT JOIN TALTENIX.project AS p ON p.id = w.project_id LEFT JOIN TALTENIX.relation AS r ON r.id = w.relation_id
WHERE w.id = @wb", New With {.wb = wb}, tx)
   End Function

End Class

End Namespace
