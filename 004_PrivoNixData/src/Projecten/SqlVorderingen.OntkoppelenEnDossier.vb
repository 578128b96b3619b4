' Unlinks an estimate from a project and saves a project's dossier settings and revision formula,
' each opening its own connection and doing all writes in one transaction that is committed only
' after every statement succeeds. An exception before Commit therefore leaves the tables
' unchanged. The two shared helpers take an already opened connection without a transaction. One
' reads the item rows of one state, and the other fills a Vordering with the rounded totals of
' earlier states.
Imports Microsoft.Data.SqlClient
Imports Dapper
Imports PrivoNix.Projecten

Namespace Projecten
Partial Public Class SqlVorderingen
    Implements IVorderingen

    ' Probeert de offerte te ontkoppelen van het project; geeft een lege tekst bij succes, anders een melding.
    Public Async Function OntkoppelAsync(projectId As String, offerteId As String) As Task(Of String) Implements IVorderingen.OntkoppelAsync
        Using db = Await _db.OpenAsync()
            Using tx = db.BeginTransaction()
                ' A line counts as already claimed when either its executed quantity or its line
                ' total is non-zero. NULL is read as zero, so lines holding only NULLs do not
                ' block unlinking.
                Dim AantalGevorderd = Await SqlMapper.ExecuteScalarAsync(Of Integer)(
                    db,
                    "
SELECT COUNT(*) FROM TALTENIX.state_item WHERE project_id = @projectId AND estimate_id = @offerteId
  AND (ISNULL(quantity_executed, 0) <> 0 OR ISNULL(total_line, 0) <> 0)",
                    New With {.projectId = projectId, .offerteId = offerteId},
                    tx)

                ' Returning here disposes the transaction without Commit, but nothing has been
                ' written yet. The caller gets a non-empty message instead of an exception.
                If AantalGevorderd > 0 Then
                    Return "Van deze offerte werd al gevorderd: ze kan niet meer los van het project. Zet ze eventueel op een andere soort."
                End If

                ' Item rows are deleted first, then the estimate's state rows, then the project
                ' link itself. Every delete filters on both ids, so other estimates of the same
                ' project stay untouched.
                Await SqlMapper.ExecuteAsync(
                    db,
                    "
DELETE FROM TALTENIX.state_item WHERE project_id = @projectId AND estimate_id = @offerteId;
DELETE FROM TALTENIX.state_estimate WHERE project_id = @projectId AND estimate_id = @offerteId;
DELETE FROM TALTENIX.project_estimates WHERE project_id = @projectId AND estimate_id = @offerteId;",
                    New With {.projectId = projectId, .offerteId = offerteId},
                    tx)
                tx.Commit()

                ' An empty string is the success signal the caller checks for.
                Return ""
            End Using
        End Using
    End Function

    ' Bewaart het vorderingsdossier d: aftrekken, actief en de herzieningsformule.
    Public Async Function BewaarDossierAsync(d As Vorderingsdossier) As Task Implements IVorderingen.BewaarDossierAsync
        Using db = Await _db.OpenAsync()
            Using tx = db.BeginTransaction()
                ' This runs first, in the same transaction, ahead of the UPDATE keyed on
                ' project_id.
                Await ZorgVoorDossierAsync(db, tx, d.ProjectId)

                ' The modification time comes from the database server clock and the user from
                ' Wie.
                Await SqlMapper.ExecuteAsync(
                    db,
                    "
UPDATE TALTENIX.state SET b_reduction = @b, m_reduction = @m, e_reduction = @e, fl_active = @actief, ts_modif = GETDATE(), user_modif = @wie
WHERE project_id = @projectId",
                    New With {.projectId = d.ProjectId, .b = d.AftrekBasis, .m = d.AftrekMeerwerk, .e = d.AftrekExtra, .actief = d.Actief, .wie = Wie},
                    tx)

                ' When the formula is not computable, neither the formula nor the series setting
                ' is written, so earlier stored values remain.
                If d.Formule.Rekenbaar Then
                    Dim f = d.Formule
                    Await BewaarFormuleAsync(db, tx, d.ProjectId, f)
                    Dim sleutel = LoonindexSleutel(d.ProjectId)
                    ' Any series other than "S_BOUW" is stored under the project's key. "S_BOUW"
                    ' instead deletes that key, so no per-project setting row exists for it.
                    If f.LoonReeks <> "S_BOUW" Then
                        Await ZetInstellingAsync(db, tx, sleutel, f.LoonReeks)
                    Else
                        Await SqlMapper.ExecuteAsync(
                            db, "DELETE FROM TALTENIX.settings WHERE setting_key = @sleutel",
                            New With {.sleutel = sleutel}, tx)
                    End If
                End If

                tx.Commit()
            End Using
        End Using
    End Function

    ' Geeft de itemrijen van een vordering.
    Private Shared Async Function LijnenAsync(conn As SqlConnection, projectId As String, nr As Integer) As Task(Of List(Of LijnRij))
        ' Every column gets a fixed default through ISNULL, so LijnRij never receives NULL. For
        ' example, a missing estimate_seqnr becomes -1 and a missing title becomes N'P'. Rows come
        ' back in seq_nr order.
        Dim rows = Await SqlMapper.QueryAsync(Of LijnRij)(
            conn,
            "
SELECT seq_nr AS SeqNr, ISNULL(estimate_id, N'') AS OfferteId, ISNULL(estimate_seqnr, -1) AS OfferteSeqNr, ISNULL(estimate_position, N'') AS Positie,
       ISNULL(type, 1) AS Soort, ISNULL(title, N'P') AS Titel, ISNULL(CAST(descr AS nvarchar(max)), N'') AS Omschrijving, ISNULL(unit, N'') AS Eenheid,
       ISNULL(art_id, N'') AS ArtikelId, ISNULL(measuring_type, 0) AS Meetcode, ISNULL(quantity, 0) AS Hoeveelheid, ISNULL(unit_price, 0) AS Eenheidsprijs,
       ISNULL(total_price, 0) AS TotaalPrijs, ISNULL(quantity_executed, 0) AS Uitgevoerd, ISNULL(quantity_previous, 0) AS Vorig, ISNULL(quantity_now, 0) AS Nu,
       ISNULL(perc_del_now, 0) AS PercLevNu, ISNULL(perc_del_previous, 0) AS PercLevVorig, ISNULL(perc_projectleader, 0) AS PercProjectleider,
       ISNULL(perc_reception, 0) AS PercReceptie, CAST(ISNULL(fl_revision, 1) AS bit) AS Herzienbaar, CAST(ISNULL(finished, 0) AS bit) AS Afgewerkt
FROM TALTENIX.state_item WHERE project_id = @projectId AND state_id = @nr ORDER BY seq_nr",
            New With {.projectId = projectId, .nr = nr})
        Return rows.ToList()
    End Function

    ' Berekent de vorige bedragen van een nieuwe vordering: som van de voorgaande vorderingen.
    Private Shared Async Function VorigeAsync(conn As SqlConnection, v As Vordering) As Task
        ' Nr 0 is replaced by Integer.MaxValue so that all stored states count, while Nr 3 sums
        ' only states below 3. The outer ISNULL yields zeros when no earlier row exists, so
        ' QueryFirstAsync always finds a row.
        Dim tot = Await SqlMapper.QueryFirstAsync(Of (Basis As Double, Meerwerk As Double, Extra As Double))(
            conn,
            "
SELECT ISNULL(SUM(ISNULL(BTotalNowRev, 0) + ISNULL(BTotalNowNoRev, 0)), 0), ISNULL(SUM(ISNULL(MTotalNowRev, 0) + ISNULL(MTotalNowNoRev, 0)), 0),
       ISNULL(SUM(ISNULL(ETotalNow, 0)), 0)
FROM TALTENIX.state_project WHERE project_id = @projectId AND state_id < @nr",
            New With {.projectId = v.ProjectId, .nr = If(v.Nr = 0, Integer.MaxValue, v.Nr)})

        ' Each sum is rounded with Vordering.Rond before it is stored on v.
        v.VorigBasis = Vordering.Rond(tot.Basis)
        v.VorigMeerwerk = Vordering.Rond(tot.Meerwerk)
        v.VorigExtra = Vordering.Rond(tot.Extra)
    End Function

End Class
End Namespace
