' Copies a work order's material and labour lines into project follow-up tables inside one SQL
' transaction, as the partial-class implementation of IWerkbonnen.NaarProjectAsync. The flags
' choose which kinds of lines are copied. It locks the work order row, reads the header through
' KopNaarProjectAsync, and stops early when WaaromNiet returns a reason. Each selected line is
' inserted into followup_cost or followup_labor_analytical and then marked with transfer_type 5
' and the project id. It records history, flags the work order as transferred when nothing is
' left, and commits. The returned object carries the line counts or the error text.
Imports PrivoNix.Data.Utilities
Imports System.Data.Common
Imports PrivoNix.Models
Imports PrivoNix.Contract.Contract
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Utilities
Imports PrivoNix.Contract.Database

Namespace Documenten
    Partial Public Class SqlWerkbonnen
        Implements PrivoNix.Documenten.IWerkbonnen


        'Schrijven van project
        Public Async Function NaarProjectAsync(werkbon As String, materiaal As Boolean, uren As Boolean) As Task(Of PrivoNix.Documenten.WerkbonNaarProject) Implements PrivoNix.Documenten.IWerkbonnen.NaarProjectAsync
            'Afhankelijk van beide bitjes wordt de relevante info gekopieerd van de werkbon naar het project

            'Gebruiker bepalen
            Dim uname As String = If(GebruikerNaam = "", If(_db.Gebruiker, ""), GebruikerNaam)
            ' The name is taken from GebruikerNaam, or from _db.Gebruiker when that is empty, and
            ' then passed through KortVoorProject with 15. This value fills user_crea and
            ' user_modif and is also passed to numbering and history.
            Dim user As String = KortVoorProject(uname, 15)

            'Overige parameters van KopNaarProject ophalen
            Using conn As SqlConnection = Await _db.OpenAsync(Nothing)
                ' Every read and write below shares this transaction. An early Return disposes it
                ' without Commit, which in ADO.NET rolls it back, so nothing is left half-copied.
                Using tx = conn.BeginTransaction()
                    ' The result is discarded. The UPDLOCK is held until the transaction ends, so
                    ' two concurrent transfers of the same work order run one after the other
                    ' instead of both copying the same lines.
                    Await conn.ExecuteScalarAsync(Of String)("SELECT id FROM TALTENIX.workdoc WITH (UPDLOCK) WHERE id = @wb", New With {.wb = werkbon}, transaction:=tx)

                    ' The header is read after the lock is taken and within the transaction, so it
                    ' cannot change before the copy.
                    Dim p As KopNaarProject = Await KopNaarProjectAsync(conn, tx, werkbon)

                    ' The null-conditionals keep ProjectId and Project as empty strings when no
                    ' header is found. Fout holds whatever WaaromNiet(p) returns.
                    Dim r = New PrivoNix.Documenten.WerkbonNaarProject With {.ProjectId = If(p?.ProjectId, ""), .Project = If(p?.Project, ""), .Fout = WaaromNiet(p)}

                    ' Any non-empty reason aborts the whole transfer before any line is touched.
                    If r.Fout <> "" Then
                        Return r
                    End If

                    ' The trimmed id is used as @project and as transfer_id on the source lines.
                    Dim pid As String = p.ProjectId.Trim

                    'Materiaal kopieren
                    Dim param = New DynamicParameters(New With {.wb = werkbon, .project = pid, .wie = user, .datum = p.Datum, .klant = KortVoorProject(p.Klant, 100), .relatie = p.RelatieId,
                        .bron = BronWerkbon, .regie = p.Validatie = 3 OrElse p.Factureren, .offerte = p.Offerte, .wbValidatie = p.Validatie, .prijstype = p.PriceType, .kortingsgroep = p.ReductionGroup})
                    ' The shared param set also feeds the MateriaalNaarProject and UrenNaarProject
                    ' filters. regie is true when Validatie is 3 or Factureren is set.
                    If materiaal Then
                        ' The filter text comes from MateriaalNaarProject and is evaluated with
                        ' the header parameters. Sorting by seq_nr means new ids are taken in line
                        ' order.
                        Dim recs = (Await conn.QueryAsync(Of Integer)($"SELECT l.seq_nr FROM TALTENIX.workdoc_material AS l WHERE {MateriaalNaarProject} ORDER BY l.seq_nr", param, tx)).ToList
                        ' Each line is copied with its own insert and update, so each line gets
                        ' its own counter value.
                        For Each seq As Integer In recs
                            ' The counter is fetched on the same connection and transaction, once
                            ' per material line, and becomes the followup_cost id.
                            Dim id = Await Nummering.VolgendeTellerAsync(conn, tx, "followup_cost", user)
                            ' A new parameter set is built for each row so the per-row id and seq
                            ' are added beside the header values.
                            Dim ps = New DynamicParameters(param)
                            ps.Add("id", id)
                            ps.Add("seq", seq)
                            ' The inserted quantity is what remains open: quantity 10, delivered
                            ' 3, backorder 2 gives q = 5. The update then sets quantity_delivered
                            ' to 10 - 2 = 8, so q would be 0 on a later pass. The invoice flag is
                            ' 0 for validation types 1 and 2, otherwise 1 under regie, otherwise
                            ' the line's own value. Estimate fields fall back to @offerte only for
                            ' validation types 1 and 2.
                            Await conn.ExecuteAsync("
INSERT INTO TALTENIX.followup_cost (id, project_id, art_id, art_type, call_id, descr, quantity, costprice, total_costprice, salesprice, total_salesprice, unit,
    vat_code, vat_type, [date], document_date, document_id, document_seq_nr, invoice, project_date, project_stage, source, supplier_id, name, relation_id,
    fl_booked_to_invoice, transfer_invoice_id, recupel, recupel_excl, auvibel, bebat, validation_type, estimate_id, estimate_seq_nr, price_type, reduction_group,
    addition_cp, addition_factor_equipment, addition_factor_labor, addition_factor_material, addition_factor_subcontract, addition_group, addition_sp,
    ts_crea, user_crea, ts_modif, user_modif)
SELECT @id, @project, l.art_id, l.art_type, l.call_id, LEFT(CAST(l.descr AS nvarchar(max)), 255), x.q, ISNULL(l.costprice, 0), ISNULL(l.costprice, 0) * x.q,
       ISNULL(l.unit_price, 0), ISNULL(l.unit_price, 0) * x.q, l.unit, l.vat_code, l.vat_type, GETDATE(), @datum, l.workdoc_id, l.seq_nr,
       CASE WHEN ISNULL(l.validation_type, 0) IN (1, 2) THEN 0 WHEN @regie = 1 THEN 1 ELSE ISNULL(l.invoice, 0) END,
       CAST(ISNULL(l.delivery_date, GETDATE()) AS date), ISNULL(l.project_stage, 0), @bron, 0, @klant, @relatie,
       CASE WHEN ISNULL(l.invoice, 0) <> 0 AND ISNULL(l.transfer_type, 0) = 3 THEN 1 ELSE 0 END,
       CASE WHEN ISNULL(l.invoice, 0) <> 0 AND ISNULL(l.transfer_type, 0) = 3 THEN ISNULL(l.transfer_id, N'') ELSE N'' END,
       l.recupel, ISNULL(l.recupel_excl, 0), ISNULL(l.auvibel, 0), ISNULL(l.bebat, 0), ISNULL(l.validation_type, 0),
       CASE WHEN ISNULL(l.validation_type, 0) IN (1, 2) THEN ISNULL(NULLIF(l.estimate_id, N''), @offerte) END,
       CASE WHEN ISNULL(l.validation_type, 0) IN (1, 2) THEN l.estimate_seq_nr END, @prijstype, @kortingsgroep,
       w.addition_cp, w.addition_factor_equipment, w.addition_factor_labor, w.addition_factor_material, w.addition_factor_subcontract, w.addition_group, w.addition_sp,
       GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.workdoc_material AS l JOIN TALTENIX.workdoc AS w ON w.id = l.workdoc_id
CROSS APPLY (SELECT ISNULL(l.quantity, 0) - ISNULL(l.quantity_delivered, 0) - ISNULL(l.backorder, 0) AS q) AS x
WHERE l.workdoc_id = @wb AND l.seq_nr = @seq;
UPDATE TALTENIX.workdoc_material SET quantity_delivered = ISNULL(quantity, 0) - ISNULL(backorder, 0), transfer_type = 5, transfer_id = @project,
    ts_modif = GETDATE(), user_modif = @wie
WHERE workdoc_id = @wb AND seq_nr = @seq;", ps, tx)
                        Next seq
                        ' This counts the lines the filter selected, which is not necessarily the
                        ' number of rows inserted.
                        r.Materiaal = recs.Count
                        If recs.Count > 0 Then
                            ' History code 19 is written only when at least one material line was
                            ' moved.
                            Await GeschiedenisNaarProjectAsync(conn, tx, 19, werkbon, p.Identiteit, pid, user)
                        End If
                    End If

                    'Uren kopieren
                    If uren Then
                        'Itereer op uren
                        Dim recs = (Await conn.QueryAsync(Of (Integer, Integer, Date))($"SELECT l.seq_nr, l.employee_id, CAST(ISNULL(l.[date], GETDATE()) AS date) FROM TALTENIX.workdoc_labor AS l WHERE {UrenNaarProject} ORDER BY l.seq_nr", param, tx)).ToList
                        ' The tuple elements are filled by position from the three selected
                        ' columns: seq_nr, employee_id and the date with today as the fallback.
                        For Each rec As (seq As Integer, werknemer As Integer, datum As Date) In recs
                            ' seqnr is numbered per employee and day. With existing rows 1 and 2
                            ' the new row gets 3. UPDLOCK and HOLDLOCK keep that range locked, so
                            ' a concurrent insert cannot take the same number.
                            Dim nr As Integer = Await conn.ExecuteScalarAsync(Of Integer)("
SELECT ISNULL(MAX(seqnr), 0) + 1 FROM TALTENIX.followup_labor_analytical WITH (UPDLOCK, HOLDLOCK) WHERE employee_id = @Werknemer AND [date] = @Datum",
                                New With {.Werknemer = rec.werknemer, .Datum = rec.datum}, tx)
                            ' Same per-row parameter pattern as for material, here with seq and
                            ' the computed seqnr.
                            Dim ps = New DynamicParameters(param)
                            ps.Add("seq", rec.seq)
                            ps.Add("nr", nr)

                            ' kost is grossWage × (1 + addition/100) × (1 + factor_costprice/100),
                            ' rounded to 4 decimals. For example 20 × 1.5 × 1.1 = 33, and 4 hours
                            ' give 132.00. A non-zero fixtransport replaces the km-based cost,
                            ' stores distance as 1, and is charged only when fl_invoice is set.
                            ' kmKost is chosen by transport_type 1, 2, 3 or 5 and is otherwise 0.
                            ' The update only marks the labour line as transferred.
                            Await conn.ExecuteAsync($"
INSERT INTO TALTENIX.followup_labor_analytical ([date], employee_id, seqnr, project_id, project_stage, h_from_1, h_to_1, h_from_2, h_to_2, hours, labor_type, labor_id,
    labor_descr, labor_descr_long, fl_printlonglabordescr, contract_nr, validation_type, estimate_id, estimate_seq_nr, invoice, km_invoice, distance, transport_type,
    costprice, total_costprice, salesprice, total_salesprice, transport_costprice, transport_salesprice, total_transport_costprice, total_transport_salesprice,
    vat_code, vat_type, relation_id, name, source, document_id, document_date, entry_date, [type], fl_booked_to_invoice, transfer_invoice_id,
    fl_KM_booked_to_invoice, transfer_km_invoice_id, fl_approved, ts_crea, user_crea, ts_modif, user_modif)
SELECT CAST(ISNULL(l.[date], GETDATE()) AS date), l.employee_id, @nr, @project, ISNULL(l.project_stage, 0), l.h_from_1, l.h_to_1, l.h_from_2, l.h_to_2, ISNULL(l.hours, 0),
       ISNULL(l.labor_type, 0), ISNULL(l.labor_id, 0), LEFT(ISNULL(l.labor_descr, N''), 255), l.labor_descr_long, ISNULL(l.fl_printlonglabordescr, 0), ISNULL(l.contract_id, 0),
       ISNULL(l.validation_type, 0), CASE WHEN ISNULL(l.validation_type, 0) = 1 THEN ISNULL(NULLIF(l.estimate_id, N''), @offerte) END,
       CASE WHEN ISNULL(l.validation_type, 0) = 1 THEN l.estimate_seq_nr END,
       CAST(ISNULL(l.fl_invoice, 0) AS bit), CAST(ISNULL(l.fl_kminvoice, 0) AS bit),
       CASE WHEN ISNULL(l.fixtransport, 0) <> 0 THEN 1 ELSE ISNULL(l.distance, 0) END, ISNULL(l.transport_type, 0),
       k.kost, ROUND(k.kost * ISNULL(l.hours, 0), 2), ISNULL(l.salesprice, 0), ISNULL(l.totalsalesprice, 0),
       CASE WHEN ISNULL(l.fixtransport, 0) <> 0 THEN l.fixtransport ELSE k.kmKost END,
       CASE WHEN ISNULL(l.fixtransport, 0) <> 0 THEN CASE WHEN ISNULL(l.fl_invoice, 0) <> 0 THEN l.fixtransport ELSE 0 END ELSE ISNULL(l.km_salesprice, 0) END,
       CASE WHEN ISNULL(l.fixtransport, 0) <> 0 THEN l.fixtransport ELSE ROUND(k.kmKost * ISNULL(l.distance, 0), 2) END,
       CASE WHEN ISNULL(l.fixtransport, 0) <> 0 THEN CASE WHEN ISNULL(l.fl_invoice, 0) <> 0 THEN l.fixtransport ELSE 0 END ELSE ISNULL(l.km_totalsalesprice, 0) END,
       ISNULL(l.vatcode, 0), ISNULL(l.vattype, 0), @relatie, @klant, @bron, l.workdoc_id, CAST(ISNULL(l.[date], GETDATE()) AS date), CAST(GETDATE() AS date), 0,
       CASE WHEN ISNULL(l.fl_invoice, 0) <> 0 AND ISNULL(l.transfer_type, 0) = 3 THEN 1 ELSE 0 END,
       CASE WHEN ISNULL(l.fl_invoice, 0) <> 0 AND ISNULL(l.transfer_type, 0) = 3 THEN ISNULL(l.transfer_id, N'') ELSE N'' END,
       CASE WHEN ISNULL(l.fl_kminvoice, 0) <> 0 AND ISNULL(l.transfer_type, 0) = 3 THEN 1 ELSE 0 END,
       CASE WHEN ISNULL(l.fl_kminvoice, 0) <> 0 AND ISNULL(l.transfer_type, 0) = 3 THEN ISNULL(l.transfer_id, N'') ELSE N'' END,
       0, GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.workdoc_labor AS l
LEFT JOIN TALTENIX.employee AS e ON e.id = l.employee_id
LEFT JOIN {_db.Sys}labor_type AS lt ON lt.id = l.labor_type
CROSS APPLY (SELECT ROUND(ISNULL(e.grossWage, 0) * (1 + ISNULL(e.addition, 0) / 100.0) * (1 + CAST(ISNULL(lt.factor_costprice, 0) AS float) / 100.0), 4) AS kost,
                    CASE ISNULL(l.transport_type, 0) WHEN 1 THEN ISNULL(e.driver_cp, 0) WHEN 2 THEN ISNULL(e.passenger_cp, 0) WHEN 3 THEN ISNULL(e.owncar_cp, 0)
                                                     WHEN 5 THEN ISNULL(e.driver_wop_cp, 0) ELSE 0 END AS kmKost) AS k
WHERE l.workdoc_id = @wb AND l.seq_nr = @seq;
UPDATE TALTENIX.workdoc_labor SET transfer_type = 5, transfer_id = @project, ts_modif = GETDATE(), user_modif = @wie WHERE workdoc_id = @wb AND seq_nr = @seq;", ps, tx)
                        Next
                        ' This is the number of labour lines the filter selected.
                        r.Uren = recs.Count
                        ' History code 20 is written only when labour lines were moved.
                        If recs.Count > 0 Then
                            Await GeschiedenisNaarProjectAsync(conn, tx, 20, werkbon, p.Identiteit, pid, user)
                        End If
                    End If

                    'Werkbon markeren als overgedragen
                    Await conn.ExecuteAsync("
UPDATE TALTENIX.workdoc SET fl_transfered = CASE WHEN NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_material WHERE workdoc_id = @wb AND ISNULL(transfer_type, 0) = 0 AND ISNULL(quantity, 0) <> 0)
                                              AND NOT EXISTS (SELECT 1 FROM TALTENIX.workdoc_labor WHERE workdoc_id = @wb AND ISNULL(transfer_type, 0) = 0) THEN 1 ELSE ISNULL(fl_transfered, 0) END,
    ts_modif = GETDATE(), user_modif = @wie
WHERE id = @wb", New With {.wb = werkbon, .wie = user}, tx)
                    ' Commit happens only after every insert, update, history entry and the final
                    ' flag update have succeeded. fl_transfered is set to 1 only when no
                    ' untransferred material line with a non-zero quantity and no untransferred
                    ' labour line remains; otherwise it keeps its old value.
                    tx.Commit()
                    ' On success Fout is empty, and Materiaal and Uren stay at their defaults for
                    ' any kind whose flag was off.
                    Return r
                End Using
            End Using
        End Function
    End Class

End Namespace
