' Builds Crystal Reports print jobs for delivery notes and sales estimates. Both functions follow
' the same path: they read the document header by id and return Nothing when no row is found.
' Otherwise they get a base job from BasisAsync for the template and language, then set the PDF
' name, selection formula and sort field. Last, they fill the main and VAT-subreport formula
' values with VAT text, currency, a scaled exchange rate and translated labels.
Imports System.Globalization
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Data

Partial Public Class CrystalAfdrukken

#Region "Leveringsbon — BonBasis-sjabloon, RptCommercialInvoice (foto + VAT + taal)"

    Private Async Function LeveringsbonAsync(conn As SqlConnection, nummer As String, opties As AfdrukOpties) As Task(Of CrystalOpdracht)
        ' A NULL or zero language falls back to 1 and a NULL currency becomes 0, so later lookups
        ' always get a number; terugname marks a return document.
        Dim rij = Await conn.QuerySingleOrDefaultAsync(Of BonRij)(
                "SELECT id, ISNULL(name, N'') AS name, ISNULL(NULLIF(language, 0), 1) AS language, ISNULL(currency, 0) AS currency,
                    ISNULL(vat, N'') AS vat, ISNULL(vat_type, 0) AS vat_type, CAST(ISNULL(fl_returnmentDoc, 0) AS bit) AS terugname
             FROM TALTENIX.delivery WHERE id = @nummer", New With {.nummer = nummer})
        ' An unknown delivery id yields Nothing instead of a job, and the caller must handle that.
        If rij Is Nothing Then Return Nothing
        Dim taal = rij.language
        Dim rapport = Await BasisAsync(conn, RptLeveringsbon, taal)
        ' The PDF name joins the id, the translated text 1021 in the document language and the
        ' customer name.
        rapport.Pdf = PdfPad($"{rij.id}-{TaltenixTeksten.Tekst(1021, taal)}-{rij.name}")
        ' Single quotes are doubled so an id like O'B becomes O''B and stays inside the quoted
        ' formula literal.
        rapport.Selectie = $"{{delivery.id}}='{rij.id.Replace("'", "''")}'"
        rapport.Sortering = "{delivery_line.seq_nr}"

        ' VAT types 1, 4 and 7 take the description from vat_type in the column for the language
        ' (language 2 reads descr_l2), with an empty string if none is found; other types print
        ' the stored VAT number, trimmed.
        Dim btw = If(rij.vat_type = 1 OrElse rij.vat_type = 4 OrElse rij.vat_type = 7,
            If(Await conn.ExecuteScalarAsync(Of String)($"SELECT descr_l{taal} FROM {_db.Sys}vat_type WHERE id = @t", New With {.t = rij.vat_type}), ""),
            rij.vat.Trim())

        Dim countryId = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(country, 1) FROM {_db.Sys}[system]")
        ' A nullable result lets a missing row or NULL flag count as false, which gives "0" below.
        Dim pictures = Await conn.ExecuteScalarAsync(Of Boolean?)("SELECT TOP (1) CAST(fl_delivery_printpictures AS bit) FROM TALTENIX.[system]")

        With rapport.Formules
            .Item("VAT") = Tekst(btw, False)
            .Item("HidePrice") = Tekst(If(opties.PrijzenVerbergen, "True", "False"), False)
            .Item("CurOpt") = CurOpt(countryId).ToString
            .Item("CurRateOptNoDecimal") = CurRateOpt(countryId).ToString(CultureInfo.InvariantCulture)
            .Item("lblReturningCosts") = Label(2916, taal)
            ' Return documents get title label 2918, ordinary deliveries 1021.
            .Item("lblTitle") = Label(If(rij.terugname, 2918, 1021), taal)
            .Item("lblTotalPriceRounded") = Label(4744, taal)
            .Item("VwPicture") = If(pictures.GetValueOrDefault, "-1", "0")
            ' A currency of 0, which includes a NULL one, is treated as currency 1.
            Dim cur = If(rij.currency = 0, 1, rij.currency)
            .Item("Cur") = Tekst(cur.ToString, False)
            ' The rate is sent as a scaled invariant string, so a rate of 1.25 becomes "1250000".
            .Item("CurRateNoDecimal") = (Koers(cur) * 1000000.0).ToString(CultureInfo.InvariantCulture)
            .Item("Language") = taal.ToString
            .Item("License") = Tekst("-", False)
            .Item("Version") = Tekst("ERP", False)
            .Item("Company") = Tekst(rapport.Database, False)
            .Item("Code") = "4"
            ' The shared Labels pairs are written first, so the two explicit labels after the loop
            ' override any matching key.
            For Each lbl In Labels : .Item(lbl.Item1) = Label(lbl.Item2, taal) : Next
            .Item("lblInvoiceId") = Label(1065, taal)
            .Item("lblCustomerNr") = Label(1746, taal)

            ' The VAT subreport gets its own currency and reuses the same scaled rate string as
            ' the main report.
            rapport.Subformules("rpt_invoice_vat") = New Dictionary(Of String, String) From {
                {"Cur", Tekst(cur.ToString, False)},
                {"CurRateNoDecimal", .Item("CurRateNoDecimal")},
                {"lblNetAmount", Label(247, taal)},
                {"lblVATAmount", Label(118, taal)},
                {"lblVATTarif", Label(120, taal)},
                {"lblTotalTaxes", Label(3168, taal)}
            }
        End With
        Return rapport
    End Function

#End Region

#Region "Offerte — BonBasis-sjabloon, RptOffer (tekst)"

    ''' <summary>
    ''' Same flow as the delivery note, but without the picture or hidden-price options, with
    ''' terugname fixed to false and with title text 1634.
    ''' </summary>
    Private Async Function OfferteAsync(conn As SqlConnection, nummer As String) As Task(Of CrystalOpdracht)
        Dim rij = Await conn.QuerySingleOrDefaultAsync(Of BonRij)(
                "SELECT id, ISNULL(name, N'') AS name, ISNULL(NULLIF(language, 0), 1) AS language, ISNULL(currency, 0) AS currency,
                    ISNULL(vat, N'') AS vat, ISNULL(vat_type, 0) AS vat_type, CAST(0 AS bit) AS terugname
             FROM TALTENIX.sales_estimate WHERE id = @nummer", New With {.nummer = nummer})
        If rij Is Nothing Then Return Nothing
        Dim taal = rij.language
        Dim rapport = Await BasisAsync(conn, RptOfferte, taal)
        rapport.Pdf = PdfPad($"{rij.id}-{TaltenixTeksten.Tekst(1634, taal)}-{rij.name}")
        rapport.Selectie = $"{{sales_estimate.id}}='{rij.id.Replace("'", "''")}'"
        rapport.Sortering = "{sales_estimate_line.seq_nr}"

        Dim btw = If(rij.vat_type = 1 OrElse rij.vat_type = 4 OrElse rij.vat_type = 7,
            If(Await conn.ExecuteScalarAsync(Of String)($"SELECT descr_l{taal} FROM {_db.Sys}vat_type WHERE id = @t", New With {.t = rij.vat_type}), ""),
            rij.vat.Trim())

        Dim countryId = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(country, 1) FROM {_db.Sys}[system]")

        With rapport.Formules
            .Item("VAT") = Tekst(btw, False)
            .Item("CurOpt") = CurOpt(countryId).ToString
            .Item("CurRateOptNoDecimal") = CurRateOpt(countryId).ToString(CultureInfo.InvariantCulture)
            Dim cur = If(rij.currency = 0, 1, rij.currency)
            .Item("Cur") = Tekst(cur.ToString, False)
            .Item("CurRateNoDecimal") = (Koers(cur) * 1000000.0).ToString(CultureInfo.InvariantCulture)
            .Item("Language") = taal.ToString
            .Item("License") = Tekst("-", False)
            .Item("Version") = Tekst("ERP", False)
            .Item("Company") = Tekst(rapport.Database, False)
            .Item("Code") = "4"
            For Each lbl In Labels : .Item(lbl.Item1) = Label(lbl.Item2, taal) : Next
            .Item("lblInvoiceId") = Label(1065, taal)
            .Item("lblCustomerNr") = Label(1746, taal)

            rapport.Subformules("rpt_invoice_vat") = New Dictionary(Of String, String) From {
                {"Cur", Tekst(cur.ToString, False)},
                {"CurRateNoDecimal", .Item("CurRateNoDecimal")},
                {"lblNetAmount", Label(247, taal)},
                {"lblVATAmount", Label(118, taal)},
                {"lblVATTarif", Label(120, taal)},
                {"lblTotalTaxes", Label(3168, taal)}
            }
        End With
        Return rapport
    End Function

#End Region

End Class
