' Links an estimate to a project and keeps the project's progress-claim tables in step, with each
' public call running in one transaction. KoppelAsync writes the link row, sets the estimate's own
' project only if it has none, adds or updates the state_estimate row, then copies estimate items
' into the target state once. ZetSoortAsync changes the work type on the link, on the
' state_estimate row and on state_items from the target state onward. Both calls get the target
' state from DoelVorderingAsync on the same connection and transaction.
Imports PrivoNix.Projecten
Imports Dapper

Namespace Projecten
    Public Partial Class SqlVorderingen
        Implements IVorderingen

        Public Async Function KoppelAsync(projectId As String, offerteId As String, soort As WerkSoort) As Task Implements IVorderingen.KoppelAsync
            Using cn = Await _db.OpenAsync()
                Using tx = cn.BeginTransaction()
                    ' The enum is stored as its integer value, and this one parameter object feeds
                    ' both upsert statements.
                    Dim p = New With {.projectId = projectId, .offerteId = offerteId, .type = CInt(soort), .wie = Me.Wie}
                    ' The estimate's project_id is written only when it is NULL or empty, so an
                    ' estimate that already belongs to another project keeps that owner but still
                    ' gets a link row here.
                    Await cn.ExecuteAsync(
                        "
IF EXISTS (SELECT 1 FROM TALTENIX.project_estimates WHERE project_id = @projectId AND estimate_id = @offerteId)
    UPDATE TALTENIX.project_estimates SET type = @type, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @projectId AND estimate_id = @offerteId
ELSE
    INSERT INTO TALTENIX.project_estimates (project_id, estimate_id, type, ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@projectId, @offerteId, @type, GETDATE(), @wie, GETDATE(), @wie);
UPDATE TALTENIX.estimate SET project_id = @projectId WHERE id = @offerteId AND ISNULL(project_id, N'') = N'';",
                        p, tx)

                    ' This runs in the same transaction, so if it throws, the link rows above are
                    ' rolled back when tx is disposed uncommitted.
                    Await ZorgVoorDossierAsync(cn, tx, projectId)

                    ' Dossierupdate: vul/werk state_estimate bij
                    Await cn.ExecuteAsync(
                        "
IF NOT EXISTS (SELECT 1 FROM TALTENIX.state_estimate WHERE project_id = @projectId AND estimate_id = @offerteId)
    INSERT INTO TALTENIX.state_estimate (project_id, estimate_id, type, total_price_estimate, ts_crea, user_crea, ts_modif, user_modif)
    SELECT @projectId, @offerteId, @type, ISNULL(total_price, 0), GETDATE(), @wie, GETDATE(), @wie FROM TALTENIX.estimate WHERE id = @offerteId
ELSE
    UPDATE TALTENIX.state_estimate SET type = @type, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @projectId AND estimate_id = @offerteId",
                        p, tx)

                    ' Dossierupdate: vul nieuwe vorderingsitems in het doeldossier
                    Dim doel = Await SqlVorderingen.DoelVorderingAsync(cn, tx, projectId)
                    ' Counting existing items for this estimate in the target state means calling
                    ' KoppelAsync again never copies the items twice.
                    Dim aantalItems As Integer = Await cn.ExecuteScalarAsync(Of Integer)(
                        "SELECT COUNT(*) FROM TALTENIX.state_item WHERE project_id = @projectId AND estimate_id = @offerteId AND state_id = @doel",
                        New With {.projectId = projectId, .offerteId = offerteId, .doel = doel}, tx)
                    If aantalItems = 0 Then
                        ' New seq_nr values follow the highest one already in the target state,
                        ' across all estimates; @na is -1 for an empty state, so numbering starts
                        ' at 0. Example: max 4 with three items gives 5, 6 and 7. Executed
                        ' quantities start at 0, and fl_revision is 0 only for type 3.
                        Await cn.ExecuteAsync(
                            "
DECLARE @na int = (SELECT ISNULL(MAX(seq_nr), -1) FROM TALTENIX.state_item WHERE project_id = @projectId AND state_id = @doel);
INSERT INTO TALTENIX.state_item (project_id, state_id, seq_nr, estimate_id, estimate_seqnr, estimate_position, type, title, descr, unit, art_id,
    measuring_type, quantity, unit_price, total_price, quantity_executed, quantity_previous, quantity_now, perc_del_now, perc_del_previous,
    fl_delivery, fl_revision, finished, total_line, ts_crea, user_crea, ts_modif, user_modif)
SELECT @projectId, @doel, @na + ROW_NUMBER() OVER (ORDER BY ei.seq_nr), @offerteId, ei.seq_nr, ei.estimate_position, @type, ei.title, ei.descr,
    ei.unit, ei.art_id, ei.measuring_type, ei.quantity, ei.unit_price, ei.total_price, 0, 0, 0, 0, 0,
    0, CASE WHEN @type = 3 THEN 0 ELSE 1 END, 0, 0, GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.estimate_item AS ei
WHERE ei.estimate_id = @offerteId AND ((ISNULL(ei.fl_approved, 0) <> 0 AND ISNULL(ei.fl_variant, 0) = 0) OR ISNULL(ei.title, N'') <> N'P')",
                            New With {.projectId = projectId, .offerteId = offerteId, .doel = doel, .type = CInt(soort), .wie = Me.Wie}, tx)
                    End If

                    ' Nothing is kept unless every step above succeeded.
                    tx.Commit()
                End Using
            End Using
        End Function

        Public Async Function ZetSoortAsync(projectId As String, offerteId As String, soort As WerkSoort) As Task Implements IVorderingen.ZetSoortAsync
            Using cn = Await _db.OpenAsync()
                Using tx = cn.BeginTransaction()
                    ' Only items in the target state and later ones get the new type; earlier
                    ' states keep the type they were claimed under.
                    Dim doel = Await SqlVorderingen.DoelVorderingAsync(cn, tx, projectId)
                    Await cn.ExecuteAsync(
                        "
UPDATE TALTENIX.project_estimates SET type = @type, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @projectId AND estimate_id = @offerteId;
UPDATE TALTENIX.state_estimate SET type = @type, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @projectId AND estimate_id = @offerteId;
UPDATE TALTENIX.state_item SET type = @type, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId AND estimate_id = @offerteId AND state_id >= @doel;",
                        New With {.projectId = projectId, .offerteId = offerteId, .doel = doel, .type = CInt(soort), .wie = Me.Wie}, tx)
                    tx.Commit()
                End Using
            End Using
        End Function

    End Class

End Namespace
