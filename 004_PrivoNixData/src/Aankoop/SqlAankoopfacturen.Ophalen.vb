' Loads one purchase invoice by id in full, over a single open connection. The summary row comes
' first from the shared Basis(True) query. The header row follows from the purchase table, joined
' to the supplier relation and to the remark text. One batched call then fetches the booking
' lines, the article lines and the project cost totals. Each step fills a part of the same
' Aankoopfactuur, and the batch results must be read in the order the statements appear.
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop

    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

        ''' <summary>
        ''' Haal een aankoopfactuur op aan de hand van zijn identificatienummer
        ''' </summary>
        ''' <param name="id">Identificatienummer van de factuur</param>
        Public Async Function HaalAsync(id As Integer) As Task(Of Aankoopfactuur) _
            Implements IAankoopfacturen.HaalAsync

            Using verb As SqlConnection = Await _db.OpenAsync

                ' Basis(True) is wrapped as a derived table so its output can be filtered on Id;
                ' QueryFirstOrDefaultAsync yields Nothing when no row matches.
                Dim kort = Await verb.QueryFirstOrDefaultAsync(Of AankoopfactuurKort)(
                    $"SELECT * FROM ({Basis(True)}) AS f WHERE f.Id = @id",
                    New With {.id = id})

                ' A missing invoice returns Nothing instead of raising, and it skips the remaining
                ' queries.
                If kort Is Nothing Then Return Nothing

                Dim f As New Aankoopfactuur With {
                    .Kort = kort
                }

                ' Koprij ophalen
                Dim koprij = Await verb.QueryFirstAsync(Of KopRij)("
SELECT ISNULL(r.ref, N'') AS LeverancierNummer, CAST(p.invoice_book_date AS date) AS Boekdatum, ISNULL(p.vat_amount, 0) AS Btw, ISNULL(p.ogm, N'') AS Ogm,
       ISNULL(p.ref, N'') AS Referentie, LTRIM(RTRIM(CONCAT(ISNULL(CAST(t.txt AS nvarchar(400)), N''), N' ', ISNULL(p.remark1, N''), N' ', ISNULL(p.remark2, N'')))) AS Opmerking,
       ISNULL(p.approve_name1, N'') AS Naam1, CAST(ISNULL(p.approve1, 0) AS bit) AS Goed1, ISNULL(p.approve_remark1, N'') AS Opm1,
       ISNULL(p.approve_name2, N'') AS Naam2, CAST(ISNULL(p.approve2, 0) AS bit) AS Goed2, ISNULL(p.approve_remark2, N'') AS Opm2,
       ISNULL(p.approve_name3, N'') AS Naam3, CAST(ISNULL(p.approve3, 0) AS bit) AS Goed3, ISNULL(p.approve_remark3, N'') AS Opm3,
       CAST(ISNULL(p.fl_approve_accountancy, 0) AS bit) AS GoedBoekhouding, CAST(ISNULL(p.fl_transfered_accountancy, 0) AS bit) AS NaarBoekhouding
FROM TALTENIX.purchase AS p LEFT JOIN TALTENIX.relation AS r ON r.id = p.supplier_id LEFT JOIN TALTENIX.txt AS t ON t.txt_id = p.remark AND p.remark > 0 WHERE p.id = @id",
                    New With {.id = id})

                ' The header came from QueryFirstAsync, which throws rather than returning Nothing
                ' if the purchase table has no row for this id. The ISNULL defaults in the header
                ' SQL keep every string non-null, so the later Trim calls cannot fail on a
                ' database NULL.
                With f
                    .LeverancierNummer = koprij.LeverancierNummer
                    .Boekdatum = koprij.Boekdatum
                    .Btw = koprij.Btw
                    .Ogm = koprij.Ogm
                    .Referentie = koprij.Referentie
                    .Opmerking = koprij.Opmerking

                    ' The counter numbers the approval slots in column order, so slots 1, 2 and 3
                    ' get Plaats values 1, 2 and 3.
                    Dim plaats As Integer = 0
                    ' Each of the three fixed header slots adds one Goedkeuring, even when its
                    ' name is empty, so the list always grows by three.
                    For Each j In {(koprij.Naam1, koprij.Goed1, koprij.Opm1),
                                   (koprij.Naam2, koprij.Goed2, koprij.Opm2),
                                   (koprij.Naam3, koprij.Goed3, koprij.Opm3)}

                        plaats += 1

                        .Goedkeuringen.Add(New Goedkeuring With {
                            .Plaats = plaats,
                            .Naam = j.Item1.Trim,
                            .Goed = j.Item2,
                            .Opmerking = j.Item3.Trim
                        })

                    Next

                    .GoedgekeurdBoekhouding = koprij.GoedBoekhouding
                    .NaarBoekhouding = koprij.NaarBoekhouding

                End With

                ' All three statements share @id and run in one round trip. The project query
                ' takes costs with source 4 whose document_id equals the invoice's acc_journal,
                ' plus costs with source 2 whose document_id is an order number on this invoice's
                ' order lines. It groups them per project, source and document.
                Using multi = Await verb.QueryMultipleAsync("
SELECT ISNULL(account, N'') AS Rekening, seq_nr AS SeqNr, ISNULL(CAST(descr AS nvarchar(400)), N'') AS Omschrijving, ISNULL(debet, 0) AS Debet, ISNULL(credit, 0) AS Credit,
       ISNULL(vat_amount, 0) AS Btw, ISNULL(project_id, N'') AS ProjectId, ISNULL(project_stage, 0) AS Fase, ISNULL(art_type, 0) AS Kostsoort,
       CAST(ISNULL(transfer_type, 0) AS int) AS Doorgeboekt
FROM TALTENIX.purchase_account_line WHERE purchase_id = @id ORDER BY account, seq_nr;
SELECT seq_nr AS SeqNr, ISNULL(invoice_id, N'') AS Bestelbon, ISNULL(order_seq_nr, 0) AS BestelLijn, ISNULL(call_id, N'') AS Code,
       ISNULL(CAST(descr AS nvarchar(400)), N'') AS Omschrijving, ISNULL(quantity, 0) AS Aantal, ISNULL(unit, N'') AS Eenheid,
       ISNULL(costprice, 0) AS Prijs, ISNULL(orderprice, 0) AS Bestelprijs, ISNULL(project_id, N'') AS ProjectId
FROM TALTENIX.purchase_order_line WHERE purchase_id = @id ORDER BY seq_nr;
SELECT f.project_id AS Project, CASE f.source WHEN 4 THEN N'Aankoopfactuur' ELSE N'Bestelbon ' + f.document_id END AS Bron, SUM(ISNULL(f.total_costprice, 0)) AS Bedrag
FROM TALTENIX.followup_cost AS f
WHERE (f.source = 4 AND f.document_id = (SELECT acc_journal FROM TALTENIX.purchase WHERE id = @id))
   OR (f.source = 2 AND f.document_id IN (SELECT DISTINCT invoice_id FROM TALTENIX.purchase_order_line WHERE purchase_id = @id))
GROUP BY f.project_id, f.source, f.document_id ORDER BY 1;",
                        New With {.id = id})

                    ' The booking lines arrive sorted by account and then by sequence number, as
                    ' the first statement orders them.
                    f.Boekingslijnen = (Await multi.ReadAsync(Of Boekingslijn)).ToList
                    f.Artikels = (Await multi.ReadAsync(Of Factuurartikel)).ToList
                    ' The columns Project, Bron and Bedrag map by position onto the tuple, giving
                    ' entries such as a project id, "Bestelbon " followed by the order number, and
                    ' the summed cost price.
                    f.OpProjecten = (Await multi.ReadAsync(Of (String, String, Double))).Select(
                        Function(x) (x.Item1, x.Item2, x.Item3)).ToList
                End Using


                ' Returning inside Using still disposes the connection after the result is handed
                ' back.
                Return f

            End Using

        End Function

    End Class

End Namespace
