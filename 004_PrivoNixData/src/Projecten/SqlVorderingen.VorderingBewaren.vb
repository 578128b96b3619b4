' Saves one progress claim of a project and all its lines in a single transaction, and returns its
' state number. The code first validates the claim and either assigns the next number or checks
' that an existing one is not invoiced. It then checks the revision formula, recalculates the
' revision and computes the B, M and E totals from the project's reductions. Finally it replaces
' the line rows, inserts or updates the claim row and rewrites the revision rows. An exception
' before the commit undoes every write.
Imports PrivoNix.Projecten
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Projecten
Partial Public Class SqlVorderingen
    Implements IVorderingen

    ''' <summary>
    ''' A claim with Nr = 0 is treated as new. Any other Nr must name an existing state of the
    ''' project.
    ''' </summary>
    Public Async Function BewaarVorderingAsync(v As Vordering) As Task(Of Integer) Implements IVorderingen.BewaarVorderingAsync

        ' Equal start and end dates are allowed. This check runs before the connection is opened,
        ' so an invalid claim never touches the database.
        If v.Tot < v.Van Then Throw New InvalidOperationException("De einddatum ligt voor de begindatum.")

        Using cn = Await _db.OpenAsync()
            ' Every statement below passes tx. If anything throws before Commit, disposing the
            ' uncommitted transaction rolls it back.
            Using tx = cn.BeginTransaction()

                Dim projId = v.ProjectId

                '
                ' Zorg dat het dossier beheerbaar is
                '
                Await ZorgVoorDossierAsync(cn, tx, projId)

                '
                ' Als de vorderingstatus al gefactureerd is, kan ze niet meer gewijzigd
                ' worden.
                '
                Dim nr As Integer = v.Nr
                ' For a new claim the number is the highest existing state_id plus one, for
                ' example 4 when states 1 to 3 exist and 1 when none exist. UPDLOCK with HOLDLOCK
                ' keeps these rows locked until the commit, so two concurrent saves cannot get the
                ' same number.
                If nr = 0 Then
                    nr = Await cn.ExecuteScalarAsync(Of Integer)(
                        "SELECT ISNULL(MAX(state_id), 0) + 1 FROM TALTENIX.state_project WITH (UPDLOCK, HOLDLOCK) " &
                        "WHERE project_id = @pid",
                        New With {.pid = projId}, transaction:=tx)
                Else
                    ' A NULL fl_invoiced counts as not invoiced. Any nonzero value blocks the
                    ' save.
                    Dim gefactureerd = Await cn.ExecuteScalarAsync(Of Integer)(
                        "SELECT COUNT(*) FROM TALTENIX.state_project " &
                        "WHERE project_id = @pid AND state_id = @nr AND ISNULL(fl_invoiced, 0) <> 0",
                        New With {.pid = projId, .nr = nr}, transaction:=tx)

                    If gefactureerd > 0 Then Throw New InvalidOperationException(String.Format(
                        "Vordering {0} is al gefactureerd en kan niet meer gewijzigd worden.", nr))
                End If

                '
                ' Controleer de herzieningsformule van het project
                '
                Dim formuleCode As Integer = Await cn.ExecuteScalarAsync(Of Integer)(
                    "SELECT ISNULL(revision_formule, 0) FROM TALTENIX.project WHERE id = @pid",
                    New With {.pid = projId}, transaction:=tx)

                ' The formula stored with the revision must match the project's current formula,
                ' which is read as 0 when NULL. Otherwise the indexes were taken under a different
                ' formula.
                If v.Herziening IsNot Nothing AndAlso v.Herziening.Code <> formuleCode Then
                    Throw New InvalidOperationException("De herzieningsformule van het project werd intussen gewijzigd. Open de vordering opnieuw en neem de indexen opnieuw.")
                ElseIf v.Herziening?.IsPk Then
                    Await VulVorigeHerzieningAsync(cn, tx, v, formuleCode)
                End If

                ' The recalculation comes after the previous revision data is filled in, because
                ' it may depend on that data. A non-empty Fout aborts the save and rolls back.
                v.HerrekenHerziening()
                If v.Herziening IsNot Nothing AndAlso v.Herziening.Fout <> "" Then
                    Throw New InvalidOperationException($"De herziening kan niet gerekend worden: {v.Herziening.Fout}")
                End If

                '
                ' Ontdek de algemene reducties
                '
                Dim d As New Vorderingsdossier
                ' With no state row for the project, the default tuple gives 0 for all three
                ' reductions. With several rows, only the first is used.
                Dim t = Await cn.QueryFirstOrDefaultAsync(Of (Double, Double, Double))(
                    "SELECT ISNULL(b_reduction, 0), ISNULL(m_reduction, 0), ISNULL(e_reduction, 0) FROM TALTENIX.state WHERE project_id = @pid",
                    New With {.pid = projId}, transaction:=tx)

                d.AftrekBasis = t.Item1
                d.AftrekMeerwerk = t.Item2
                d.AftrekExtra = t.Item3

                ' totalen(0), totalen(1) and totalen(2) are stored below as the B, M and E totals. The
                ' reductions must be set before this call.
                Dim totalen = v.Totalen(d)

                '
                ' Bewaar de lijnen
                '
                Await cn.ExecuteAsync(
                    "DELETE FROM TALTENIX.state_item WHERE project_id = @pid AND state_id = @nr",
                    New With {.pid = projId, .nr = nr}, transaction:=tx)

                ' The old lines were just deleted, so seq restarts at 0 and follows the order of
                ' v.Lijnen. An empty offer id is stored as "-1", and an empty line list stores a
                ' claim with no lines.
                Dim values = New List(Of Object)
                Dim seq = 0
                For Each l In v.Lijnen
                    values.Add(New With {.pid = projId, .nr = nr, .seq = seq, .eid = If(l.OfferteId = "", "-1", l.OfferteId), .eseq = l.OfferteSeqNr,
                                         .pos = Kort(l.Positie, 20), .type = CInt(l.Soort),
                                         .title = Kort(l.Titel, 1),
                                         .descr = l.Omschrijving,
                                         .unit = Kort(l.Eenheid, 10), .art = Kort(l.ArtikelId, 50), .meet = l.Meetcode, .q = l.Hoeveelheid, .up = l.Eenheidsprijs, .tp = l.TotaalPrijs,
                                         .uitg = l.Uitgevoerd, .vorig = l.Vorig, .nu = l.Nu, .pln = l.PercLeveringNu, .plv = l.PercLeveringVorig, .lev = l.PercLeveringNu <> 0, .herz = l.Herzienbaar,
                                         .af = l.Afgewerkt, .ppl = l.PercProjectleider, .prc = l.PercReceptie, .bedrag = l.Bedrag,
                                         .wie = Wie})
                    seq += 1
                Next

                ' Dapper runs this INSERT once for each element of values.
                Await cn.ExecuteAsync("
INSERT INTO TALTENIX.state_item (project_id, state_id, seq_nr, estimate_id, estimate_seqnr, estimate_position, type, title, descr, unit, art_id,
    measuring_type, quantity, unit_price, total_price, quantity_executed, quantity_previous, quantity_now, perc_del_now, perc_del_previous,
    fl_delivery, fl_revision, finished, perc_projectleader, perc_reception, total_line, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@pid, @nr, @seq, @eid, @eseq, @pos, @type, @title, @descr, @unit, @art, @meet, @q, @up, @tp, @uitg, @vorig, @nu, @pln, @plv,
    @lev, @herz, @af, @ppl, @prc, @bedrag, GETDATE(), @wie, GETDATE(), @wie)",
                                      values, transaction:=tx)

                '
                ' Bewaar de vordering zelf
                '
                Dim kopParameters = New With {.pid = projId, .nr = nr,
                    .van = v.Van.Date, .tot = v.Tot.Date, .datum = v.Datum.Date,
                    .wd = v.Werkdagen, .fd = v.Feestdagen, .bw = v.Weerverlet,
                    .su = v.Schorsing, .ho = v.Verlof, .dv = v.Divers, .td = v.Totaaldagen,
                    .bRev = totalen(0).NuHerzienbaar, .bNoRev = totalen(0).NuNietHerzienbaar,
                    .mRev = totalen(1).NuHerzienbaar, .mNoRev = totalen(1).NuNietHerzienbaar,
                    .eNu = totalen(2).Nu,
                    .bCum = Vordering.Rond(totalen(0).Cumul), .mCum = Vordering.Rond(totalen(1).Cumul),
                    .totaal = Vordering.Rond(totalen.Sum(Function(x) x.Excl)),
                    .rev = (v.Herziening IsNot Nothing), .ok = v.Goedgekeurd, .fs = v.Eindstaat, .st = CInt(v.Status),
                    .rm = Kort(v.Opmerking, 30), .wie = Wie}

                ' The original v.Nr decides between insert and update, because nr was already
                ' filled in for a new claim. A new claim closes every earlier open claim of the
                ' project before its own row is inserted, with closed and invoiced both set to 0.
                If v.Nr = 0 Then
                    ' Sluit de vorige vorderingen af
                    Await cn.ExecuteAsync("
UPDATE TALTENIX.state_project SET closed = 1, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @pid AND state_id < @nr AND ISNULL(closed, 0) = 0;
INSERT INTO TALTENIX.state_project (project_id, state_id, startdate, enddate, [date], work_days, feastdays, bad_weather, suspension, holidays, divers, totaldays,
    BTotalNowRev, BTotalNowNoRev, MTotalNowRev, MTotalNowNoRev, ETotalNow, BTotCum, MTotCum, total_price, revision, ok, final_state, status, remark,
    closed, fl_invoiced, revision_material, revision_rma, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@pid, @nr, @van, @tot, @datum, @wd, @fd, @bw, @su, @ho, @dv, @td, @bRev, @bNoRev, @mRev, @mNoRev, @eNu, @bCum, @mCum, @totaal, @rev, @ok, @fs, @st, @rm,
    0, 0, 0, 0, GETDATE(), @wie, GETDATE(), @wie)",
                                          kopParameters, transaction:=tx)

                Else

                    ' The update leaves closed, fl_invoiced and the creation fields as they were.
                    Await cn.ExecuteAsync("
UPDATE TALTENIX.state_project SET startdate = @van, enddate = @tot, [date] = @datum, work_days = @wd, feastdays = @fd, bad_weather = @bw, suspension = @su,
    holidays = @ho, divers = @dv, totaldays = @td, BTotalNowRev = @bRev, BTotalNowNoRev = @bNoRev, MTotalNowRev = @mRev, MTotalNowNoRev = @mNoRev,
    ETotalNow = @eNu, BTotCum = @bCum, MTotCum = @mCum, total_price = @totaal, revision = @rev, ok = @ok, final_state = @fs, status = @st, remark = @rm,
    ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @pid AND state_id = @nr",
                                           kopParameters, transaction:=tx)
                End If

                ' Old revision rows are always removed and only written again when the claim has a
                ' revision. Dropping the revision therefore clears the stored rows.
                Await cn.ExecuteAsync(WisHerzieningSql, New With {.pid = projId, .nr = nr}, transaction:=tx)
                If v.Herziening IsNot Nothing Then Await BewaarHerzieningAsync(cn, tx, projId, nr, v.Herziening)

                tx.Commit()

                ' v.Nr is set only after the commit, so a failed save leaves the claim marked as
                ' new and a retry numbers it again.
                v.Nr = nr
                Return nr

            End Using
        End Using

    End Function


End Class
End Namespace
