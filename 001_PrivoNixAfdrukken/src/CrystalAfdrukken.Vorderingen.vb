' Builds Crystal Reports print jobs for a progress statement (a per-item detail report) and for
' the matching debt claim. Both methods load the statement header through VorderingKopAsync and
' return Nothing when it is missing. They then start a job with BasisAsync, set the PDF path,
' apply AlgemeneFormules and fill the report's formula fields with the currency and translated
' labels. The detail report first refills the shared TALTENIX.tmp_code table. The debt claim
' computes its totals in code before passing them to the report.
Option Explicit On
Imports PrivoNix.Contract

Partial Public Class CrystalAfdrukken
    Implements IAfdrukken

#Region "Vorderingsstaat en Schuldvordering"
    Private Async Function VorderingsstaatAsync(conn As Microsoft.Data.SqlClient.SqlConnection, nummer As String, opties As AfdrukOpties) As Task(Of CrystalOpdracht)
        ' Any statement kind outside 1 to 3 falls back to 1, so the header lookup and the part
        ' text below always get a value they can map.
        Dim VorderingSoort = If(opties.VorderingSoort >= 1 AndAlso opties.VorderingSoort <= 3, opties.VorderingSoort, 1)
        Dim vordering = Await VorderingKopAsync(conn, nummer, VorderingSoort)
        If vordering Is Nothing Then Return Nothing
        ' Counts the items with a positive current delivery percentage; one or more switches to
        ' the delivery report layout and to label 2432 for the unit-price column.
        Dim deelLeveringen = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Integer)(conn, "SELECT COUNT(*) FROM TALTENIX.state_item WHERE project_id = @ProjectId AND state_id = @Nr AND ISNULL(perc_del_now, 0) > 0", New With {.ProjectId = vordering.ProjectId, .Nr = vordering.Nr})
        Dim toonDv As Boolean = deelLeveringen > 0

        ' Empties tmp_code and refills it from code group 20 before the report runs, so the report
        ' reads only that group's rows.
        Await Dapper.SqlMapper.ExecuteAsync(conn, $"
DELETE FROM TALTENIX.tmp_code;
INSERT INTO TALTENIX.tmp_code (value, descr_l1, descr_l2, descr_l3, descr_l4)
SELECT value, descr_l1, descr_l2, descr_l3, descr_l4 FROM {Me._db.Sys}code WHERE code = 20;")
        Dim vtaal As Integer = vordering.Taal
        Dim opdr = Await BasisAsync(conn, If(toonDv, RptVorderingDetailLevering, RptVorderingDetail), vtaal)
        ' Maps the statement kind to its part text: 1 gives text 810, 2 gives 1038 and 3 gives
        ' 925.
        Dim DeelTekst = TaltenixTeksten.Tekst(If(VorderingSoort = 1, 810, If(VorderingSoort = 2, 1038, 925)), vtaal)
        opdr.Pdf = PdfPad($"{vordering.ProjectId} - {TaltenixTeksten.Tekst(1239, vtaal)} {vordering.Nr} - {TaltenixTeksten.Tekst(1655, vtaal)}-{DeelTekst}")
        opdr.Sortering = "{state_item.type};{state_item.seq_nr}"
        AlgemeneFormules(opdr, vtaal, vordering.Munt)
        With opdr.Formules
            .Item("Currency") = Tekst(Await MuntTekstAsync(conn, vordering.Munt), False)
            ' Passes "-1" or "0" so the report can show only changed posts when the option is set.
            .Item("ChangedPost") = If(opties.EnkelGewijzigdePosten, "-1", "0")
            For Each item In {
                ("lblTitel", 1239),
                ("lblVH", 390),
                ("lblProject", 1119),
                ("lblPage", 1731),
                ("lblDate", 1732),
                ("lblQuantity", 2385),
                ("lblCur", 2386),
                ("lblQuantiyTotal", 2387),
                ("lblState", 1238),
                ("lblPeriod", 1422),
                ("lblUnit", 147),
                ("lblQuantityPrev", 2388),
                ("lblQuantityNow", 2389),
                ("lblUnitPrice", If(toonDv, 2432, 148)),
                ("lblTotal", 2390),
                ("lblTotalPrev", 2391),
                ("lblTotalNow", 2392),
                ("lblTotalCumul", 1191),
                ("lblDescr", 260),
                ("lbltype", 1204),
                ("lblPercdelnow", 2433),
                ("lblpercdelprev", 2434)}
                .Item(item.Item1) = Label(item.Item2, vtaal)
            Next
        End With
        Return opdr
    End Function

    ''' <summary>
    ''' The debt claim always uses statement kind 1 for the header lookup.
    ''' </summary>
    Private Async Function SchuldvorderingAsync(conn As Microsoft.Data.SqlClient.SqlConnection, nummer As String) As Task(Of CrystalOpdracht)
        Dim vordering = Await VorderingKopAsync(conn, nummer, 1)
        If vordering Is Nothing Then Return Nothing
        Dim vtaal As Integer = vordering.Taal

        ' QuerySingleAsync needs exactly one state_project row; revisable and non-revisable
        ' amounts are summed per type, with NULL treated as 0.
        Dim waarden = Await Dapper.SqlMapper.QuerySingleAsync(Of (Double, Double, Double))(conn,
            "SELECT ISNULL(BTotalNowRev, 0) + ISNULL(BTotalNowNoRev, 0), ISNULL(MTotalNowRev, 0) + ISNULL(MTotalNowNoRev, 0), ISNULL(ETotalNow, 0)
             FROM TALTENIX.state_project WHERE project_id = @ProjectId AND state_id = @Nr",
            New With {.ProjectId = vordering.ProjectId, .Nr = vordering.Nr})

        ' An empty table name from Herzieningstabel skips the query and keeps the revision amounts
        ' at zero; a missing row also yields (0, 0).
        Dim tabel = Herzieningstabel(vordering.Formule)
        Dim herzieningsWaarden As (Double, Double) = (0, 0)
        If tabel <> "" Then
            herzieningsWaarden = Await Dapper.SqlMapper.QuerySingleOrDefaultAsync(Of (Double, Double))(conn,
                $"SELECT ISNULL(HBedragB, 0), ISNULL(HBedragM, 0) FROM TALTENIX.{tabel} WHERE project_id = @ProjectId AND state_id = @Nr",
                New With {.ProjectId = vordering.ProjectId, .Nr = vordering.Nr})
        End If

        ' With no state row the default tuple gives zero reductions, so the amounts stay
        ' unchanged.
        Dim percentages = Await Dapper.SqlMapper.QuerySingleOrDefaultAsync(Of (Double, Double, Double))(conn,
            "SELECT ISNULL(b_reduction, 0), ISNULL(m_reduction, 0), ISNULL(e_reduction, 0) FROM TALTENIX.state WHERE project_id = @ProjectId",
            New With {.ProjectId = vordering.ProjectId})


        ' Totalen berekenen
        Dim bArbeid = (waarden.Item1 + herzieningsWaarden.Item1) * (1 - percentages.Item1 / 100)
        ' Worked example: base 1000 plus revision 50 with a 10% reduction gives 945; materials 200
        ' with no reduction stay 200; equipment 100 with 5% gives 95; excl rounds to 1240.00.
        Dim mMateriaal = (waarden.Item2 + herzieningsWaarden.Item2) * (1 - percentages.Item2 / 100)
        Dim eMaterieel = (waarden.Item3) * (1 - percentages.Item3 / 100)
        Dim excl = Math.Round(bArbeid + mMateriaal + eMaterieel, 2, MidpointRounding.AwayFromZero)
        ' Prefers the VAT row whose validity period contains today, otherwise the most recent
        ' date_valid_from; no row gives Nothing.
        Dim btwPercentage = Await Dapper.SqlMapper.ExecuteScalarAsync(Of Double?)(conn,
            $"SELECT TOP (1) percentage FROM {Me._db.Sys}vat_code WHERE id = @BtwCode
              ORDER BY CASE WHEN CAST(GETDATE() AS date) BETWEEN date_valid_from AND date_valid_until THEN 0 ELSE 1 END, date_valid_from DESC",
            New With {.BtwCode = vordering.BtwCode})
        ' A missing percentage counts as 0. At 21%, 1240.00 gets 260.40 added, giving 1500.40.
        Dim inclBtw = excl + Math.Round(excl * btwPercentage.GetValueOrDefault / 100, 2, MidpointRounding.AwayFromZero)
        Dim typeTitel As New List(Of String)
        ' The labour text is also added when materials and equipment are both zero, so the title
        ' list is never empty.
        If bArbeid <> 0 OrElse (mMateriaal = 0 AndAlso eMaterieel = 0) Then typeTitel.Add(TaltenixTeksten.Tekst(810, vtaal))
        If mMateriaal <> 0 Then typeTitel.Add(TaltenixTeksten.Tekst(1038, vtaal))
        If eMaterieel <> 0 Then typeTitel.Add(TaltenixTeksten.Tekst(925, vtaal))

        ' Bedrijfsnaam ophalen
        Dim systeem = Await Dapper.SqlMapper.QuerySingleOrDefaultAsync(Of (String, String, String, String))(conn,
            "SELECT TOP (1) ISNULL(name, N''), ISNULL(street, N''), ISNULL(zipcode, N''), ISNULL(city, N'') FROM TALTENIX.[system]")

        Dim opdr = Await BasisAsync(conn, RptSchuldvordering, vtaal)
        opdr.Pdf = PdfPad($"{vordering.ProjectId} - {TaltenixTeksten.Tekst(1239, vtaal)} {vordering.Nr} - {TaltenixTeksten.Tekst(1713, vtaal)}")
        ' Doubles single quotes in the project id for the selection formula's string literal; the
        ' state number goes in unquoted as a number.
        opdr.Selectie = $"{{state_project.project_id}}='{vordering.ProjectId.Replace("'", "''")}' AND {{state_project.state_id}} = {vordering.Nr}"
        AlgemeneFormules(opdr, vtaal, vordering.Munt)
        With opdr.Formules
            .Item("Currency") = Tekst(Await MuntTekstAsync(conn, vordering.Munt), False)
            .Item("Project") = Tekst(vordering.ProjectId.Trim, False)
            .Item("StateId") = Tekst(vordering.Nr.ToString, False)
            .Item("CompName") = Tekst(If(systeem.Item1, ""), False)
            .Item("CompCity") = Tekst(If(systeem.Item4, ""), False)
            .Item("CompStreet") = Tekst(If(systeem.Item2, ""), False)
            .Item("CompZipcode") = Tekst(If(systeem.Item3, ""), False)
            .Item("StringPrice") = Tekst(BedragInLetters(inclBtw, vtaal), False)
            ' Sends the excluding-VAT total scaled by one million as an invariant-culture integer
            ' string, so 1240.00 becomes "1240000000".
            .Item("TotalExcl") = Tekst(Math.Round(excl * 1000000).ToString(Globalization.CultureInfo.InvariantCulture), False)
            .Item("TypeTitle") = Tekst(String.Join(", ", typeTitel), False)
            For Each item In {
               ("lblOndergetekende", 2437),
               ("lblTitel", 2431),
               ("lblProject", 1119),
               ("lblState", 1239),
               ("lblPeriod", 1422),
               ("lblVerifiëring", 2417),
               ("lblArchitect", 2418),
               ("lblOpdrachtgever", 2419),
               ("lblInLetters", 2438),
               ("lblZijnde", 2439),
               ("lblBetreft", 1725),
               ("lblWork", 3117),
               ("lblVAT", 3118)}
                .Item(item.Item1) = Label(item.Item2, vtaal)
            Next
        End With


        Return opdr
    End Function
#End Region
End Class
