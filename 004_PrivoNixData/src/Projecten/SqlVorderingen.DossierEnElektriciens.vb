' Builds a project's dossier from the TALTENIX tables and loads or saves the electrician series
' kept as one settings string. DossierAsync uses a single connection and fills the dossier in
' steps: project name and formula number, then the state row, then the linked and extra estimates,
' then the list of claims. The two series methods share the ElekSleutel settings key; one parses
' the stored text with Elektriciensreeks.Lees and the other writes ToString through
' ZetInstellingAsync.
Imports PrivoNix.Projecten
Imports Dapper

Namespace Projecten
Partial Public Class SqlVorderingen : Implements IVorderingen

    Public Async Function DossierAsync(projectId As String) As Task(Of Vorderingsdossier) Implements IVorderingen.DossierAsync
        Using cnx = Await _db.OpenAsync
            Dim dossier As New Vorderingsdossier With {.ProjectId = projectId}
            ' When no project row matches, Dapper returns the default tuple (Nothing, 0), so the
            ' name falls back to "" below and the formula lookup gets 0.
            Dim project = Await cnx.QueryFirstOrDefaultAsync(Of (String, Integer))(
                "SELECT ISNULL(NULLIF(descr, N''), ISNULL(name, N'')), ISNULL(revision_formule, 0) " &
                "FROM TALTENIX.project WHERE id = @projectId", New With {projectId})
            dossier.ProjectNaam = If(project.Item1, "")
            ' A missing state row also yields a default tuple of False and zeros, so the fields
            ' are copied only after the separate count confirms the row exists.
            Dim toestand As (Actief As Boolean, AftrekBasis As Double, AftrekMeerwerk As Double, AftrekExtra As Double) = Await cnx.QueryFirstOrDefaultAsync(Of (Boolean, Double, Double, Double))(
                "SELECT CAST(ISNULL(fl_active, 1) AS bit), ISNULL(b_reduction, 0), ISNULL(m_reduction, 0), " &
                "ISNULL(e_reduction, 0) FROM TALTENIX.state WHERE project_id = @projectId", New With {projectId})
            ' If the count is 0, Bestaat is False and Actief and the three deductions keep their
            ' class defaults instead of the tuple's False and zeros.
            dossier.Bestaat = Await cnx.ExecuteScalarAsync(Of Integer)("SELECT COUNT(*) FROM TALTENIX.state WHERE project_id = @projectId", New With {projectId}) > 0
            If dossier.Bestaat Then
                dossier.Actief = toestand.Actief
                dossier.AftrekBasis = toestand.AftrekBasis
                dossier.AftrekMeerwerk = toestand.AftrekMeerwerk
                dossier.AftrekExtra = toestand.AftrekExtra
            End If
            ' Nothing is passed where a transaction could go, because this read runs outside any
            ' transaction.
            dossier.Formule = Await LeesFormuleAsync(cnx, Nothing, projectId, project.Item2)
            ' Bedrag prefers the price saved in the state over the estimate's own total.
            ' InVordering is true only when a matching state_estimate row exists.
            dossier.Offertes = (Await cnx.QueryAsync(Of ProjectOfferte)(
                "
SELECT pe.estimate_id AS Id, ISNULL(NULLIF(e.descr, N''), ISNULL(e.subject, N'')) AS Omschrijving, e.[date] AS Datum,
       ISNULL(se.total_price_estimate, ISNULL(e.total_price, 0)) AS Bedrag, CAST(ISNULL(e.fl_approved, 0) AS bit) AS Goedgekeurd,
       ISNULL(pe.type, 1) AS Soort, CAST(CASE WHEN se.estimate_id IS NULL THEN 0 ELSE 1 END AS bit) AS InVordering
FROM TALTENIX.project_estimates AS pe
LEFT JOIN TALTENIX.estimate AS e ON e.id = pe.estimate_id
LEFT JOIN TALTENIX.state_estimate AS se ON se.project_id = pe.project_id AND se.estimate_id = pe.estimate_id
WHERE pe.project_id = @projectId
ORDER BY ISNULL(pe.type, 1), e.[date], pe.estimate_id", New With {projectId})).ToList
            ' These are estimates recorded in the state but not linked to the project. Their
            ' amount comes only from the state row, and InVordering is always true.
            Dim extraAanVordering = (Await cnx.QueryAsync(Of ProjectOfferte)(
                "
SELECT se.estimate_id AS Id, ISNULL(NULLIF(e.descr, N''), ISNULL(e.subject, N'')) AS Omschrijving, e.[date] AS Datum,
       ISNULL(se.total_price_estimate, 0) AS Bedrag, CAST(ISNULL(e.fl_approved, 0) AS bit) AS Goedgekeurd,
       ISNULL(se.type, 1) AS Soort, CAST(1 AS bit) AS InVordering
FROM TALTENIX.state_estimate AS se LEFT JOIN TALTENIX.estimate AS e ON e.id = se.estimate_id
WHERE se.project_id = @projectId
  AND NOT EXISTS (SELECT 1 FROM TALTENIX.project_estimates AS pe WHERE pe.project_id = se.project_id AND pe.estimate_id = se.estimate_id)", New With {projectId})).ToList
            ' Appended after the sorted linked estimates, so the combined list is ordered only
            ' within each group.
            dossier.Offertes.AddRange(extraAanVordering)

            dossier.Vorderingen = (Await cnx.QueryAsync(Of VorderingKort)(
                "
SELECT state_id AS Nr, startdate AS Van, enddate AS Tot, [date] AS Datum, ISNULL(total_price, 0) AS Totaal,
       CAST(ISNULL(ok, 0) AS bit) AS Goedgekeurd, CAST(ISNULL(fl_invoiced, 0) AS bit) AS Gefactureerd,
       CAST(ISNULL(closed, 0) AS bit) AS Afgesloten, CAST(ISNULL(final_state, 0) AS bit) AS Eindstaat,
       CAST(ISNULL(revision, 0) AS bit) AS Herzien, ISNULL(remark, N'') AS Opmerking
FROM TALTENIX.state_project WHERE project_id = @projectId ORDER BY state_id", New With {projectId})).ToList
            Return dossier
        End Using
    End Function

    Public Async Function ElektriciensreeksAsync() As Task(Of Elektriciensreeks) Implements IVorderingen.ElektriciensreeksAsync
        Using cnx = Await _db.OpenAsync
            ' ExecuteScalar gives Nothing when the key has no row, and Lees receives that value
            ' unchanged.
            Dim s As String = Await cnx.ExecuteScalarAsync(Of String)("SELECT setting_value FROM TALTENIX.settings WHERE setting_key = @k", New With {.k = ElekSleutel})
            Return Elektriciensreeks.Lees(s)
        End Using
    End Function

    Public Async Function BewaarElektriciensreeksAsync(e As Elektriciensreeks) As Task Implements IVorderingen.BewaarElektriciensreeksAsync
        Using cnx = Await _db.OpenAsync
            Await ZetInstellingAsync(cnx, Nothing, ElekSleutel, e.ToString)
        End Using
    End Function
End Class
End Namespace
