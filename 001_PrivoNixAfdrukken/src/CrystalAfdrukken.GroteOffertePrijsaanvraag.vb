' Builds Crystal Reports print jobs for two documents: a large estimate and a price request sent
' to one supplier of an order. For the estimate, it reads the header, rebuilds the staging table
' rpt_estimate_item from estimate_item, refreshes tmp_code from system code 20 and expands
' environment variables in picture paths. It then takes the job from BasisAsync and fills its
' selection, sort, PDF name, main formulas and per-subreport formula dictionaries. The price
' request parses a composite key, checks that the order-supplier pair exists and sets a selection
' and labels. Both return Nothing when no record matches.
Imports System.Globalization
Imports PrivoNix.Data
Imports Dapper
Imports Microsoft.Data.SqlClient

''' <summary>
''' Crystal Reports
''' </summary>
Partial Public Class CrystalAfdrukken
    Implements IAfdrukken

#Region "Opdrachten"

#Region "Offertes"


    ''' <summary>
    ''' Returns Nothing for an unknown estimate id; otherwise it overwrites the staging rows for
    ''' that estimate on every call. The report reads those rows rather than estimate_item directly.
    ''' </summary>
    Private Async Function GroteOfferteAsync(conn As SqlConnection, nummer As String, opties As AfdrukOpties) As Task(Of CrystalOpdracht)

        ' A language of NULL or 0 becomes 1 and the currency defaults to 0. terugname is always
        ' false here; it exists only so the row fits BonRij.
        Dim rij = Await conn.QuerySingleOrDefaultAsync(Of BonRij)(
            $"SELECT id, ISNULL(name, N'') AS name, ISNULL(NULLIF(language, 0), 1) AS language, ISNULL(currency, 0) AS currency,
                    ISNULL(vat, N'') AS vat, ISNULL(vat_type, 0) AS vat_type, CAST(0 AS bit) AS terugname
             FROM TALTENIX.estimate WHERE id = @nummer", New With {.nummer = nummer})
        If rij Is Nothing Then Return Nothing

        ' The batch below deletes and refills this estimate's staging rows. seq_nr is renumbered
        ' from 0 in original order (10, 20, 30 become 0, 1, 2). The title is cut to its first
        ' letter, the unit to 10 characters and the URL to 255. A 'T' row's total is the sum of
        ' the approved, non-variant 'P' rows after it, up to the next 'T'. For example, T at 10, P
        ' at 20 (100, approved), P at 30 (50, variant) and T at 40 give the first T a total of
        ' 100. quantity_title is the nearest preceding T's quantity, or 1 when that is missing or
        ' zero. Labor cost is norm times labor_c_price. An item VAT code of 0 falls back to the
        ' estimate's. tmp_code is cleared as a whole, not per estimate.
        Dim Taal As Integer = rij.language

        ' ---- rpt_estimate_item vullen ----
        Await conn.ExecuteAsync(
            $"
DELETE FROM TALTENIX.rpt_estimate_item WHERE estimate_id = @nummer;
INSERT INTO TALTENIX.rpt_estimate_item (estimate_id, seq_nr, title, estimate_position, descr, quantity, quantity_title, unit, unit_price, total_price,
    art_id, art_type, call_id, catalog_id, composition_id, costprice_equipment, costprice_labor, costprice_material, costprice_subcontract,
    extra_cost, factor_equipment, factor_labor, factor_material, factor_subcontract, fl_approved, fl_fixed_quantity, fl_locked, fl_variant,
    fl_page_break_after, fl_print, fl_print_picture, group_id, labor_c_price, labor_id, measuring_type, norm, ref, total_hours, variant_seq_nr,
    vat_code, illustration, illustration_path, url)
SELECT i.estimate_id, ROW_NUMBER() OVER (ORDER BY i.seq_nr) - 1, LEFT(ISNULL(i.title, N''), 1), ISNULL(i.estimate_position, N''), i.descr,
    ISNULL(i.quantity, 0), ISNULL(NULLIF(tq.quantity, 0), 1), LEFT(LTRIM(RTRIM(ISNULL(i.unit, N''))), 10), ROUND(ISNULL(i.unit_price, 0), 4),
    ROUND(CASE WHEN i.title = N'T' THEN ISNULL(tt.totaal, 0) ELSE ISNULL(i.total_price, 0) END, 4),
    ISNULL(i.art_id, 0), ISNULL(i.art_type, 0), LTRIM(RTRIM(ISNULL(i.call_id, N''))), ISNULL(i.catalog_id, 0), ISNULL(i.composition_id, 0),
    ROUND(ISNULL(i.costprice_equipment, 0), 4), ROUND(ISNULL(i.norm, 0) * ISNULL(i.labor_c_price, 0), 4), ROUND(ISNULL(i.costprice_material, 0), 4),
    ROUND(ISNULL(i.costprice_subcontract, 0), 4), ISNULL(i.extra_cost, 0), ISNULL(i.factor_equipment, 0), ISNULL(i.factor_labor, 0),
    ISNULL(i.factor_material, 0), ISNULL(i.factor_subcontract, 0), ISNULL(i.fl_approved, 0), ISNULL(i.fl_fixed_quantity, 0), ISNULL(i.fl_locked, 0),
    ISNULL(i.fl_variant, 0), ISNULL(i.fl_page_break_after, 0), ISNULL(i.fl_print, 0), ISNULL(i.fl_print_picture, 0), ISNULL(i.group_id, 0),
    ROUND(ISNULL(i.labor_c_price, 0), 4), ISNULL(i.labor_id, 0), ISNULL(i.measuring_type, 0), ISNULL(i.norm, 0), LTRIM(RTRIM(ISNULL(i.ref, N''))),
    ISNULL(i.total_hours, 0), ISNULL(i.variant_seq_nr, 0), CASE WHEN ISNULL(i.vat_code, 0) = 0 THEN ISNULL(e.vat_code, 0) ELSE i.vat_code END,
    ISNULL(i.picture_id, 0), ISNULL(p.path, N''), LEFT(ISNULL(i.URL, N''), 255)
FROM TALTENIX.estimate_item AS i
JOIN TALTENIX.estimate AS e ON e.id = i.estimate_id
LEFT JOIN TALTENIX.picture AS p ON p.id = i.picture_id AND ISNULL(i.picture_id, 0) <> 0
OUTER APPLY (SELECT TOP (1) t.quantity FROM TALTENIX.estimate_item AS t WHERE t.estimate_id = i.estimate_id AND t.title = N'T' AND t.seq_nr <= i.seq_nr ORDER BY t.seq_nr DESC) AS tq
OUTER APPLY (SELECT SUM(ISNULL(x.total_price, 0)) AS totaal FROM TALTENIX.estimate_item AS x
             WHERE x.estimate_id = i.estimate_id AND x.title = N'P' AND ISNULL(x.fl_variant, 0) = 0 AND ISNULL(x.fl_approved, 0) <> 0 AND x.seq_nr > i.seq_nr
               AND x.seq_nr < ISNULL((SELECT MIN(n.seq_nr) FROM TALTENIX.estimate_item AS n WHERE n.estimate_id = i.estimate_id AND n.title = N'T' AND n.seq_nr > i.seq_nr), 2147483647)) AS tt
WHERE i.estimate_id = @nummer;
DELETE FROM TALTENIX.tmp_code;
INSERT INTO TALTENIX.tmp_code (value, descr_l1, descr_l2, descr_l3, descr_l4)
SELECT value, descr_l1, descr_l2, descr_l3, descr_l4 FROM {_db.Sys}code WHERE code = 20;", New With {.nummer = nummer})

        ' ---- Fotopaden in rpt_estimate_item ----
        For Each afb In Await conn.QueryAsync(Of (Integer, String))(
            "SELECT seq_nr, illustration_path FROM TALTENIX.rpt_estimate_item WHERE estimate_id = @nummer AND illustration_path LIKE N'%[%]%[%]%'",
            New With {.nummer = nummer})
            ' Only paths with at least two percent signs are selected. Each one gets its
            ' environment variables expanded and is written back by the renumbered seq_nr.
            Await conn.ExecuteAsync(
                "UPDATE TALTENIX.rpt_estimate_item SET illustration_path = @pad WHERE estimate_id = @nummer AND seq_nr = @Seq",
                New With {.nummer = nummer, .Seq = afb.Item1, .pad = Environment.ExpandEnvironmentVariables(afb.Item2)})
        Next

        ' ---- CrystalOpdracht ----
        Dim rapport = Await BasisAsync(conn, RptGroteOfferte, Taal)
        ' The PDF name joins the id, text 1068 in the report language and the estimate name.
        rapport.Pdf = PdfPad($"{rij.id}-{TaltenixTeksten.Tekst(1068, Taal)}-{rij.name}")

        ' When the "PrintPrint" option is off, the selection also requires fl_print, so rows not
        ' marked for printing drop out.
        Dim allesAfdrukken As Boolean = OfferteAfdruk.Aan(opties, "PrintPrint")
        ' Single quotes in the id are doubled so the Crystal string literal stays valid. The id is
        ' trimmed to match trimright on the field.
        rapport.Selectie =
            $"trimright({{rpt_estimate_item.estimate_id}})='{rij.id.Trim().Replace("'", "''")}'" &
            If(allesAfdrukken, "", " AND {rpt_estimate_item.fl_print}=true")
        ' Sorting uses the renumbered seq_nr, which keeps the original item order.
        rapport.Sortering = "{rpt_estimate_item.seq_nr}"

        ' ---- De Formules ----
        Dim formulesBasis = New Dictionary(Of String, String)
        For Each kz In OfferteAfdruk.Keuzes
            ' Each option becomes a "1" or "0" formula under its formula name.
            formulesBasis(kz.Formule) = Tekst(If(OfferteAfdruk.Aan(opties, kz.Naam), "1", "0"), False)
        Next
        ' These fixed values are set after the loop, so they win over an option that uses the same
        ' formula name.
        formulesBasis("VwVariant") = Tekst("0", False)
        formulesBasis("VwUnitPriceText") = Tekst("False", False)
        formulesBasis("TotalPriceTextExclEuro") = Tekst("", False)

        ' A currency of 0 is treated as currency 1, both for the formula and for the rate lookup.
        Dim Cur As Integer = If(rij.currency = 0, 1, rij.currency)
        With rapport.Formules
            For Each kp In formulesBasis : .Item(kp.Key) = kp.Value : Next

            .Item("Cur") = Tekst(Cur.ToString(), False)
            ' The rate is scaled by one million and formatted in invariant culture so the decimal
            ' separator is always a period. For example, a rate of 1.5 gives "1500000".
            .Item("CurRateNoDecimal") = (Koers(Cur) * 1000000.0).ToString(CultureInfo.InvariantCulture)
            .Item("Language") = Taal.ToString()
            .Item("License") = Tekst("-", False)
            .Item("Version") = Tekst("ERP", False)
            .Item("Company") = Tekst(rapport.Database, False)
            .Item("Code") = Tekst("4", False)

            ' Each pair maps a formula name to a text number, resolved in the report language.
            For Each kp In {
                ("lblEstimateID", 1723), ("lblProjectID", 1124), ("lblOurRef", 1724), ("lblDescrHeading", 1725),
                ("lblPosition", 1107), ("lblDescription", 260), ("lblQty", 958), ("lblUnit", 1726),
                ("lblUnitPrice", 914), ("lblTotal", 1615), ("lblYourRef", 1727), ("lblTel", 1728),
                ("lblFax", 936), ("lblPricesInVAT", 1729), ("lblInVATExcl", 1730), ("lblPage", 1731),
                ("lblDate", 138), ("lblEstimate", 1068), ("lblCompany", 1740), ("lblCaptionFF", 1739),
                ("lblRelationName", 994), ("lblArtNr", 800), ("lblSummary", 3603), ("lblConstituent", 1079),
                ("lblYard", 3605), ("lblVariant", 3655)}
                .Item(kp.Item1) = Label(kp.Item2, Taal)
            Next

            .Item("lblVH") = Tekst(TaltenixTeksten.Tekst(390, Taal) & "/" & TaltenixTeksten.Tekst(1739, Taal), False)
            ' These captions, and the SOG caption below, use language 1 whatever the estimate's
            ' language is.
            .Item("lblCaptionVH") = Label(390, 1)
            .Item("lblCaptionPM") = Label(2642, 1)
            .Item("lblCaptionTP") = Label(1964, 1)
            ' This is built from the raw text, upper-cased, rather than through Label.
            .Item("lblCaptionSOG") = Tekst(TaltenixTeksten.Tekst(2311, 1).ToUpperInvariant(), False)
            .Item("lblPricerequest") = Label(3604, Taal)

            ' Dan de Sub formules
            Dim schaal As String = .Item("CurRateNoDecimal")
            ' Every subreport dictionary below starts as a copy of formulesBasis and then adds its
            ' own entries. The initializer calls Add, so a key already in formulesBasis would
            ' raise an exception.
            rapport.Subformules("estimate_overview") = New Dictionary(Of String, String)(formulesBasis) From {
                {"Cur", .Item("Cur")},
                {"CurRateNoDecimal", schaal},
                {"lblTitleDescr", Label(1733, Taal)},
                {"lblTotalExclVAT", Label(317, Taal)},
                {"lblEndTotals", Label(1734, Taal)},
                {"lblEndTotalVATExcl", Label(1735, Taal)},
                {"lblTotalVAT", Label(1736, Taal)},
                {"lblEndTotalVATIncl", Label(1737, Taal)},
                {"lblTitleOverview", Label(1738, Taal)}
            }

            rapport.Subformules("estimate_element") = New Dictionary(Of String, String)(formulesBasis) From {
                {"CurRateNoDecimal", schaal}
            }

            rapport.Subformules("estimate_variant") = New Dictionary(Of String, String)(formulesBasis) From {
                {"CurRateNoDecimal", schaal},
                {"lblVariant", Label(2976, Taal)},
                {"lblTotalExclVat", Label(1752, Taal)}
            }

            ' This repeats the end-total labels of estimate_overview but without Cur.
            rapport.Subformules("Estimate_VAT") = New Dictionary(Of String, String)(formulesBasis) From {
                {"CurRateNoDecimal", schaal},
                {"lblEndTotals", Label(1734, Taal)},
                {"lblEndTotalVATExcl", Label(1735, Taal)},
                {"lblTotalVAT", Label(1736, Taal)},
                {"lblEndTotalVATIncl", Label(1737, Taal)},
                {"lblTitleOverview", Label(1738, Taal)}
            }

            ' Header.rpt is indexed, not created, so it must already exist in the job returned by
            ' BasisAsync. Only these three labels are set or replaced.
            With rapport.Subformules("Header.rpt")
                .Item("lblTel") = Label(1728, Taal)
                .Item("lblFax") = Label(936, Taal)
                .Item("lblAttendee") = Label(1745, Taal)
            End With

            ' Footer.rpt gets a new dictionary without formulesBasis, which replaces any entries
            ' it had before.
            rapport.Subformules("Footer.rpt") = New Dictionary(Of String, String) From {
                {"lblEstimateID", Label(1723, Taal)},
                {"lblRelationName", Label(994, Taal)},
                {"lblPage", Label(1731, Taal)},
                {"lblCompany", Label(1740, Taal)},
                {"lblDate", Label(138, Taal)}
            }

        End With

        Return rapport

    End Function

#End Region

#Region "Verzoeken"

    ''' <summary>
    ''' The key has the form "order|supplier" or "order|supplier|contact"; it returns Nothing when
    ''' the order-supplier pair is not found.
    ''' </summary>
    Private Async Function PrijsaanvraagAsync(conn As SqlConnection, sleutel As String) As Task(Of CrystalOpdracht)

        Dim d = If(sleutel, "").Split("|"c)
        ' A null or empty key yields a single part, so it returns Nothing here.
        If d.Length < 2 Then Return Nothing

        Dim nummer = d(0).Trim()
        ' A supplier that is not numeric parses as 0. A missing or invalid contact stays 0, which
        ' later means no contact filter.
        Dim Leverancier As Integer : Integer.TryParse(d(1), Leverancier)
        Dim contact As Integer
        If d.Length > 2 Then Integer.TryParse(d(2), contact)

        ' The inner join requires the supplier to be linked to the order. The language comes from
        ' the supplier's relation, else from the order, else it is 1.
        Dim rij = Await conn.QuerySingleOrDefaultAsync(Of (id As String, name As String, Taal As Integer))(
            "
SELECT o.id, ISNULL(s.name, N''), ISNULL(NULLIF(rl.language, 0), ISNULL(NULLIF(o.language, 0), 1))
FROM TALTENIX.[order] AS o JOIN TALTENIX.order_suppliers AS s ON s.invoice_id = o.id AND s.supplier_id = @leverancier
LEFT JOIN TALTENIX.relation AS rl ON rl.id = s.supplier_id
WHERE o.id = @nummer", New With {.nummer = nummer, .leverancier = Leverancier})
        ' When no row exists, the tuple keeps its default, so id is Nothing.
        If rij.id Is Nothing Then Return Nothing

        Dim Taal = rij.Taal
        Dim rapport = Await BasisAsync(conn, RptPrijsaanvraag, Taal)
        rapport.Pdf = PdfPad($"{rij.id}-{TaltenixTeksten.Tekst(2641, Taal)}-{rij.name}")

        ' The order id has its quotes doubled. The supplier and contact are integers, so they are
        ' inserted unquoted.
        rapport.Selectie = $"{{order1.id}}='{rij.id.Replace("'", "''")}' AND {{order_suppliers.supplier_id}}={Leverancier}" &
                    If(contact <> 0, $" AND {{relation_contact.seq_nr}}={contact}", "")

        With rapport.Formules
            .Item("Language") = Taal.ToString()
            .Item("License") = Tekst("-", False)
            .Item("Version") = Tekst("ERP", False)
            .Item("Company") = Tekst(rapport.Database, False)
            ' Labels is a shared list of formula-name and text-number pairs, translated into the
            ' report language.
            For Each kp In Labels : .Item(kp.Item1) = Label(kp.Item2, Taal) : Next
            .Item("PriceRequest") = Label(2641, Taal)
        End With

        Return rapport

    End Function

#End Region

#End Region

End Class
