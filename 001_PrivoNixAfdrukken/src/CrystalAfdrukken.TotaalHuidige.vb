' Builds the print job for the totals report of one project state. It loads the state header,
' picks a report layout from the header's formula unless the kind is 3, then runs separate awaited
' queries for the revision figures, the latest rma, the final-state flag, the architect and the
' company name. It fills the job's formula dictionary with texts, scaled numbers and translated
' labels, and finally adds a subreport formula set.
Imports PrivoNix.Data
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports System.Globalization


Partial Public Class CrystalAfdrukken

    Private Async Function TotaalHuidigeAsync(conn As SqlConnection, nummer As String, soort As Integer) As Task(Of CrystalOpdracht)

        ' Out-of-range kinds fall back to 1, so 0 or 4 become 1; VB is case-insensitive, so this
        ' assigns the parameter soort.
        Soort = If(Soort >= 1 AndAlso Soort <= 3, Soort, 1)

        Dim Vordering = Await VorderingKopAsync(conn, nummer, Soort)
        ' Without a state header there is nothing to print, so the caller gets Nothing instead of
        ' a job.
        If Vordering Is Nothing Then Return Nothing

        Dim Taal = Vordering.Taal
        Dim Rpt = RptTotaal
        ' Kind 3 keeps RptTotaal; other kinds switch layout by formula, and a formula outside 1 to
        ' 6 also keeps RptTotaal.
        If Soort <> 3 Then
            Select Case Vordering.Formule
                Case 2 : Rpt = 76
                Case 3 : Rpt = 77
                Case 1 : Rpt = 78
                Case 4 : Rpt = 98
                Case 5 : Rpt = 141
                Case 6 : Rpt = 162
            End Select
        End If

        Dim PKHc = 0.0
        Dim Herziening = Herzieningstabel(Vordering.Formule)
        ' The revision table name is placed into the SQL text because table names cannot be
        ' parameters; the CASE yields 0 when the state has no revision flag, and a missing row
        ' gives null, which becomes 0.
        If Soort <> 3 AndAlso Herziening <> "" Then
            PKHc = (Await conn.ExecuteScalarAsync(Of Double?)($"
SELECT CASE WHEN ISNULL(sp.revision, 0) <> 0 THEN ISNULL(h.HC, 0) ELSE 0 END
FROM TALTENIX.state_project AS sp LEFT JOIN TALTENIX.{Herziening} AS h ON h.project_id = sp.project_id AND h.state_id = sp.state_id
WHERE sp.project_id = @ProjectId AND sp.state_id = @Nr", New With {.ProjectId = Vordering.ProjectId, .Nr = Vordering.Nr})).GetValueOrDefault()
        End If

        Dim VorigePk As (BMk As Double, MMk As Double) = (0.0, 0.0)
        ' Previous BMk and MMk are only read for formula 2; with no matching state row, the
        ' default tuple (0, 0) remains.
        If Soort <> 3 AndAlso Vordering.Formule = 2 Then
            VorigePk = Await conn.QuerySingleOrDefaultAsync(Of (BMk As Double, MMk As Double))("
SELECT CASE WHEN ISNULL(sp.revision, 0) <> 0 THEN ISNULL(h.BMk_prev, 0) ELSE 0 END, CASE WHEN ISNULL(sp.revision, 0) <> 0 THEN ISNULL(h.MMk_prev, 0) ELSE 0 END
FROM TALTENIX.state_project AS sp LEFT JOIN TALTENIX.state_Pk AS h ON h.project_id = sp.project_id AND h.state_id = sp.state_id
WHERE sp.project_id = @ProjectId AND sp.state_id = @Nr", New With {.ProjectId = Vordering.ProjectId, .Nr = Vordering.Nr})
        End If

        ' Takes rma from the project state with the highest state_id whose rma is nonzero, with no
        ' limit to states before this one; none found gives 0.
        Dim RmaPrev = (Await conn.ExecuteScalarAsync(Of Double?)("SELECT TOP (1) rma FROM TALTENIX.state_project WHERE project_id = @ProjectId AND ISNULL(rma, 0) <> 0 ORDER BY state_id DESC", New With {.ProjectId = Vordering.ProjectId})).GetValueOrDefault()

        Dim Eindstaat = Await conn.ExecuteScalarAsync(Of Boolean?)("SELECT final_state FROM TALTENIX.state_project WHERE project_id = @ProjectId AND state_id = @Nr", New With {.ProjectId = Vordering.ProjectId, .Nr = Vordering.Nr})


        Dim Architect = Await ArchitectAsync(conn, Vordering.ProjectId)

        Dim Comp = Await conn.QuerySingleOrDefaultAsync(Of (String, String))("SELECT TOP (1) ISNULL(name, N''), ISNULL(city, N'') FROM TALTENIX.[system]")

        Dim Opdracht = Await BasisAsync(conn, Rpt, Taal)

        Opdracht.Pdf = PdfPad($"{Vordering.ProjectId} - {TaltenixTeksten.Tekst(1239, Taal)} {Vordering.Nr} - {TaltenixTeksten.Tekst(2639, Taal)}-{SoortNaam(Soort, Taal)}")

        AlgemeneFormules(Opdracht, Taal, Vordering.Munt)

        With Opdracht.Formules
            .Item("Currency") = Tekst(Await MuntTekstAsync(conn, Vordering.Munt), False)

            .Item("Project") = Tekst(Vordering.ProjectId, False)
            .Item("ArName") = Tekst(If(Architect.Item1, ""), False)
            .Item("CompName") = Tekst(If(Comp.Item1, ""), False)
            .Item("CompCity") = Tekst(If(Comp.Item2, ""), False)

            ' Values are scaled by 100,000,000, rounded (midpoint to even) and written with the
            ' invariant culture so the digits do not depend on locale; for example, 0.0123 becomes
            ' "1230000".
            .Item("PKHc") = Tekst(Math.Round(PKHc * 100_000_000).ToString(CultureInfo.InvariantCulture), False)
            .Item("BMk_prev") = Tekst(Math.Round(VorigePk.BMk * 100_000_000).ToString(CultureInfo.InvariantCulture), False)
            .Item("MMk_prev") = Tekst(Math.Round(VorigePk.MMk * 100_000_000).ToString(CultureInfo.InvariantCulture), False)
            .Item("RmaPrev") = Tekst(Math.Round(RmaPrev * 100_000_000).ToString(CultureInfo.InvariantCulture), False)
            .Item("lblTitel") = Label(If(Eindstaat.GetValueOrDefault(), 2401, 2402), Taal)

            Dim Labels() As (Naam As String, Code As Integer) = {
                ("lblProject", 1119), ("lblState", 1239), ("lblPeriod", 1422), ("lblProjectDescr", 2399),
                ("lblYourRef", 326), ("lblOurRef", 263), ("lblBuildMaster", 113), ("lblDateStart", 882), ("lblDateTender", 881),
                ("lblType", 1204), ("lblRevisions", 2404), ("lblNoRevision", 2405), ("lblRevisionType", 2406), ("lblFix", 2407), ("lblVariable", 2408), ("lblHC", 957),
                ("lblTotalStates", 2409), ("lblTotalPrev", 2410), ("lblTotalNow", 2411), ("lblTotalRevision", 2412), ("lblRevision", 956),
                ("lblTotals", 1734), ("lblTotalNoRevision", 2413), ("lblTotalTeVorderen", 1196), ("lblAftrek", 1671),
                ("lblWaarborg", 2414), ("lblFactuurExcl", 2415), ("lblVAT", 2181), ("lblFactuurIncl", 2416),
                ("lblVerifiëring", 2417), ("lblArchitect", 2418), ("lblOpdrachtgever", 2419), ("lblWaarvan", 2420),
                ("lblTotalCum", 1191), ("lblTotaalHerzieneCum", 2421), ("lblTotalCumVorige", 2422), ("lblTotRevision", 2412), ("lblNoRev", 1670), ("lblRev", 1669)
            }
            ' Code 2412 serves both lblTotalRevision and lblTotRevision.
            For Each Lbl In Labels
                .Item(Lbl.Naam) = Label(Lbl.Code, Taal)
            Next

            ' The subreport gets a copy of the formulas made here, so later changes to
            ' Opdracht.Formules do not reach it; layout 98 gets no subreport entry.
            If Rpt <> 98 Then Opdracht.Subformules("StateTotalsRevision.rpt") = New Dictionary(Of String, String)(Opdracht.Formules)
        End With

        Return Opdracht

    End Function

End Class
