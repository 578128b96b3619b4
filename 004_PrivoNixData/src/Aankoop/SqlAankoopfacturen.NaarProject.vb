' Moves chosen account lines of a purchase invoice into project cost records, all within one
' database transaction. NaarProjectAsync locks the invoice header and refuses invoices that have
' article lines. For each chosen line it checks the line's state, creates a followup_cost row with
' a new counter id and marks the line as transferred. A refusal returns zero with a reason, and
' any return before Commit leaves the work uncommitted.
Imports System.Data.Common
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Aankoop
Imports PrivoNix.Lijsten

Namespace Aankoop

    Partial Public Class SqlAankoopfacturen
        Implements PrivoNix.Aankoop.IAankoopfacturen, PrivoNix.Lijsten.IWeergavebron

#Region "Overzicht + details (IAankoopfacturen)"

        ''' <summary>
        ''' Returns the number of lines transferred and a message, which is empty on success. Each
        ''' line is identified by its account and sequence number.
        ''' </summary>
        Public Async Function NaarProjectAsync(id As Integer, lijnen As IEnumerable(Of (Rekening As String, SeqNr As Integer))) As Task(Of (Integer, String)) Implements PrivoNix.Aankoop.IAankoopfacturen.NaarProjectAsync
            Dim teOverboeken = lijnen.ToList()
            ' An empty selection returns before any connection is opened.
            If teOverboeken.Count = 0 Then Return (0, "geen lijnen aangeduid")

            Using db = Await _db.OpenAsync()
                Using txn = db.BeginTransaction()
                    Try
                        ' UPDLOCK holds the header row until the transaction ends, so concurrent
                        ' transfers on the same invoice wait for each other. ISNULL keeps the
                        ' journal non-null for an existing row, so Nothing here means no row was
                        ' found.
                        Dim kop = Await db.QueryFirstOrDefaultAsync(Of (leveranciersfactuur As String, factuurdatum As Date?, boekdatum As Date?, leverancier As Integer)) _
                            ("SELECT ISNULL(acc_journal, N''), invoice_date, invoice_book_date, ISNULL(supplier_id, 0) FROM TALTENIX.purchase WITH (UPDLOCK) WHERE id = @id",
                             New With {.id = id}, txn)
                        If kop.leveranciersfactuur Is Nothing Then Return (0, "de aankoopfactuur bestaat niet meer")

                        Dim heeftLijn = Await db.ExecuteScalarAsync(Of Integer) _
                            ("SELECT COUNT(*) FROM TALTENIX.purchase_order_line WHERE purchase_id = @id",
                             New With {.id = id}, txn)
                        ' Any article line blocks the whole invoice, not just the affected lines.
                        If heeftLijn > 0 Then Return (0, "deze factuur heeft artikellijnen: die gaan via de bestelbon naar het project (in TALTENIX), anders zou de kost dubbel tellen")

                        Dim overgeboekt = 0
                        For Each lijn In teOverboeken

                            Dim rij = Await db.QueryFirstOrDefaultAsync(Of LijnRij) _
                                ("
SELECT ISNULL(CAST(descr AS nvarchar(400)), N'') AS Omschrijving, ISNULL(debet, 0) AS Debet, ISNULL(credit, 0) AS Credit, ISNULL(project_id, N'') AS ProjectId,
       ISNULL(project_stage, 0) AS Fase, ISNULL(art_type, 0) AS Kostsoort, ISNULL(vat_code, 0) AS Btw, CAST(ISNULL(transfer_type, 0) AS int) AS Doorgeboekt,
       CAST(ISNULL(fl_division, 0) AS bit) AS Verdeeld
FROM TALTENIX.purchase_account_line WITH (UPDLOCK) WHERE purchase_id = @id AND account = @Rekening AND seq_nr = @SeqNr", New With {.id = id, .Rekening = lijn.Rekening, .SeqNr = lijn.SeqNr}, txn)

                            If rij Is Nothing Then Return (0, $"lijn {lijn.Rekening}/{lijn.SeqNr} bestaat niet meer")
                            ' Skipped lines are not counted. For example, selecting three lines
                            ' where one is already transferred returns 2.
                            If rij.Doorgeboekt <> 0 Then Continue For 'al verwerkt: overslaan, geen dubbele kost
                            ' This return and the next one can happen after earlier lines were
                            ' inserted, but Commit is never reached, so those inserts are not
                            ' kept.
                            If rij.Verdeeld Then Return (0, $"lijn {lijn.Rekening}/{lijn.SeqNr} is verdeeld over meerdere projecten: doe dat (nog) in TALTENIX")
                            If rij.ProjectId = "" Then Return (0, $"lijn {lijn.Rekening}/{lijn.SeqNr} heeft geen project")

                            ' If the project has no standard values row, the defaults are
                            ' validation 0 and no invoicing.
                            Dim standaard = Await db.QueryFirstOrDefaultAsync(Of (validatie As Integer, doorrekenen As Boolean)) _
                                ("SELECT ISNULL(validationtype, 0), CAST(ISNULL(invoice, 0) AS bit) FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @p", New With {.p = rij.ProjectId}, txn)

                            ' Debit wins over credit, and credit becomes a negative cost. For
                            ' example, debit 0 and credit 120 give -120, and both zero give 0.
                            Dim kost = If(rij.Debet <> 0.0, rij.Debet, If(rij.Credit <> 0.0, -rij.Credit, 0.0))

                            ' The counter is taken on the same connection and transaction, so it
                            ' follows the same commit or rollback.
                            Dim fid = Await Nummering.VolgendeTellerAsync(db, txn, "followup_cost", Login)

                            ' Setting transfer_type to 5 makes Doorgeboekt non-zero, so a repeated
                            ' call skips this line.
                            Await db.ExecuteAsync(
                                "
INSERT INTO TALTENIX.followup_cost (id, art_id, art_type, call_id, descr, quantity, unit, account, [date], project_date, document_date, document_id, source,
    costprice, total_costprice, project_id, vat_code, validation_type, invoice, project_stage, already_invoiced, supplier_id, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@fid, 0, @Kostsoort, N'', @Omschrijving, 1, N'sog', @Rekening, CAST(GETDATE() AS date), CAST(@boekdatum AS date), @datum, @journaal, 4,
    @kost, @kost, @ProjectId, @Btw, @validatie, @doorrekenen, @Fase, 1, @leverancier, GETDATE(), @wie, GETDATE(), @wie);
UPDATE TALTENIX.purchase_account_line SET transfer_type = 5, transfer_id = @ProjectId, ts_modif = GETDATE(), user_modif = @wie
WHERE purchase_id = @id AND account = @Rekening AND seq_nr = @SeqNr;",
                                New With {.fid = fid, .Kostsoort = rij.Kostsoort, .Omschrijving = rij.Omschrijving, .Rekening = lijn.Rekening,
                                          .boekdatum = kop.boekdatum, .datum = kop.factuurdatum, .journaal = kop.leveranciersfactuur, .kost = kost, .ProjectId = rij.ProjectId, .Btw = rij.Btw,
                                          .validatie = standaard.validatie, .doorrekenen = standaard.doorrekenen, .Fase = rij.Fase, .leverancier = kop.leverancier, .wie = Login, .id = id, .SeqNr = lijn.SeqNr},
                                txn)
                            overgeboekt += 1

                        Next

                        txn.Commit()

                        Return (overgeboekt, "")

                    Catch ex As SqlException
                        ' Only SqlException is rolled back and turned into a message; other
                        ' exceptions propagate to the caller.
                        txn.Rollback()
                        Return (0, ex.Message)
                    End Try
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
