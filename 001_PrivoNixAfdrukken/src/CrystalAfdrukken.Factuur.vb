' Builds a Crystal report job for one invoice row. It reads the invoice by id and type, decides
' whether a different issuing company belongs in the header, and fills the job's PDF path, record
' selection, sort order, formulas, parameters and VAT subreport formulas. FactuurAsync drives the
' flow: it calls FactuurRijAsync first and returns Nothing when no row matches, then builds the
' base job with BasisAsync and asks AnderBedrijfAsync for header data. A payment QR text and image
' path are attached only when QrAsync returns a non-empty string.
Imports System.Globalization
Imports System.Text.Json
Imports PrivoNix.Afdrukken.SjabloonAfdrukken
Imports PrivoNix.Contract
Imports PrivoNix.Data
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports QRCoder
Imports Scriban
Imports UglyToad.PdfPig

Partial Public Class CrystalAfdrukken
    Implements IAfdrukken

    Friend Shared Async Function FactuurRijAsync(conn As SqlConnection, nummer As String, type As Integer) As Task(Of FactuurRij)
        ' NULLs are normalised in SQL: a language or country of 0 or NULL becomes 1, and
        ' te_betalen treats a missing total as 0, so a total_price of 100 with a NULL total_paid
        ' gives 100. No matching row yields Nothing.
        Return Await conn.QuerySingleOrDefaultAsync(Of FactuurRij)("SELECT id, ISNULL(name, N'') AS name, ISNULL(NULLIF(language, 0), 1) AS language, ISNULL(currency, 0) AS currency,
                    ISNULL(vat, N'') AS vat, ISNULL(vat_type, 0) AS vat_type, ISNULL(vat_code, 0) AS vat_code, ISNULL(NULLIF(country, 0), 1) AS country,
                    CAST(ISNULL(fl_printed, 0) AS bit) AS printed, ISNULL(total_price, 0) - ISNULL(total_paid, 0) AS te_betalen, ISNULL(OGM, N'') AS ogm,
                    ISNULL(invoice_company, 0) AS bedrijf
             FROM TALTENIX.invoice WHERE id = @nummer AND type = @type",
            New With {Key .nummer = nummer, Key .type = type})

    End Function

    Friend Shared Async Function AnderBedrijfAsync(conn As SqlConnection, bedrijfId As Integer) As Task(Of Bedrijf)

        ' A company id of 0 means the invoice names no company, so the default header stays.
        If bedrijfId = 0 Then Return Nothing

        ' Het hoofdbedrijf van het document
        Dim bedrijf As Bedrijf = Await BedrijfGegevensAsync(conn, bedrijfId, False)

        If bedrijf Is Nothing OrElse bedrijf.name.Trim = "" Then Return Nothing

        ' Het hoofdbedrijf ingesteld voor deze database
        Dim hoofd As Bedrijf = Await BedrijfGegevensAsync(conn, 0, True)

        'id verwijst bedrijf naar ander bedrijf => deze retourneren
        'Controleren op eventuele variaties in adressering, anders niet aanpassen
        Dim nietNul = Function(s As String) New String(If(s, "").Where(AddressOf Char.IsLetterOrDigit).ToArray()).ToUpperInvariant
        ' The comparison ignores case and every character that is not a letter or digit, so "BE
        ' 12.34" equals "be1234". When name, VAT and bank1 all match the database's main company,
        ' Nothing is returned and the header is not overridden.
        If nietNul(bedrijf.name) = nietNul(hoofd.name) AndAlso
      nietNul(bedrijf.vat) = nietNul(hoofd.vat) AndAlso
      nietNul(bedrijf.bank1) = nietNul(hoofd.bank1) Then
            Return Nothing
        End If

        Return bedrijf
    End Function

    Private Async Function FactuurAsync(conn As SqlConnection, nummer As String, type As Integer) As Task(Of CrystalOpdracht)
        'Ophalen factuurgegevens
        Dim factuur As FactuurRij = Await FactuurRijAsync(conn, nummer, type)
        If factuur Is Nothing Then Return Nothing

        Dim opdracht As CrystalOpdracht = Await BasisAsync(conn, RptFactuur, factuur.language)

        'Kop met gegevens van bedrijf
        Dim bedrijf As Bedrijf = Await AnderBedrijfAsync(conn, factuur.bedrijf)
        If bedrijf IsNot Nothing Then ZetBedrijfInHoofding(opdracht, bedrijf)

        ' The PDF name joins the id, the title text (933 for type 1, otherwise 414) and the
        ' customer name.
        opdracht.Pdf = PdfPad($"{factuur.id}-{TaltenixTeksten.Tekst(If(type = 1, 933, 414), factuur.language)}-{factuur.name}")

        ' Doubling single quotes keeps the id inside the quoted selection literal, so O'1 becomes
        ' O''1.
        Dim id As String = factuur.id.Replace("'", "''")
        ' Lines are filtered on the same type as the header, so lines stored under another type
        ' with the same id stay out.
        opdracht.Selectie = $"{{invoice.id}}='{id}' AND {{invoice.type}}= {type} AND {{invoice_line.type}} = {type}"
        opdracht.Sortering = "{invoice_line.seq_nr}"

        'Teksten voor de berekeningen
        Dim vat As String
        ' For VAT types 1, 4 and 7, the text is the vat_type description in the invoice language's
        ' descr_l column, or "" when no row is found. Other types use the invoice's own VAT field.
        If factuur.vat_type = 1 OrElse factuur.vat_type = 4 OrElse factuur.vat_type = 7 Then
            vat = If(Await conn.ExecuteScalarAsync(Of String)($"SELECT descr_l{factuur.language} FROM {_db.Sys}vat_type WHERE id = @t", New With {.t = factuur.vat_type}), "")
        Else
            vat = factuur.vat.Trim
        End If
        ' The system table's country, not the invoice's, drives CurOpt and CurRateOpt below.
        Dim country As Integer = Await conn.ExecuteScalarAsync(Of Integer)($"SELECT ISNULL(country, 1) FROM {_db.Sys}[system]")

        With opdracht.Formules
            'Berekening en niet-vertaalde teksten
            Dim cur As Integer = If(factuur.currency = 0, 1, factuur.currency)
            .Item("Cur") = Tekst(cur.ToString, False)
            ' The rate is passed without decimals by scaling it by one million, so 1.0825 becomes
            ' "1082500".
            .Item("CurRateNoDecimal") = (Koers(cur) * 1000000.0).ToString(CultureInfo.InvariantCulture)
            .Item("Language") = factuur.language.ToString
            .Item("License") = Tekst("-", False)
            .Item("Version") = Tekst("ERP", False)
            .Item("Company") = Tekst(opdracht.Database, False)
            .Item("Code") = "4"

            'Vertaalde teksten voor titels van kolommen
            For Each lbl In Labels
                .Item(lbl.Item1) = Label(lbl.Item2, factuur.language)
            Next

            .Item("lblCreditId") = Label(414, factuur.language)
            .Item("lblInvoiceId") = Label(1750, factuur.language)
            .Item("lblCustomerNr") = Label(1746, factuur.language)
            .Item("lblTotalInvoice") = Label(1751, factuur.language)

            ' The trailing backslash is removed from the temp path.
            .Item("TempDir") = Tekst(IO.Path.GetTempPath.TrimEnd("\"c), False)

            Dim qr As String = If(bedrijf Is Nothing,
                Await QrAsync(conn, factuur, False, Nothing, Nothing),
                Await QrAsync(conn, factuur, False, bedrijf.name, bedrijf.bank1))

            .Item("VAT") = Tekst(vat, False)

            Dim curCode As Integer = CurOpt(country)
            .Item("CurOpt") = curCode.ToString
            .Item("CurRateOptNoDecimal") = CurRateOpt(country).ToString(CultureInfo.InvariantCulture)

            '--Overige labels
            .Item("lblTitle") = Label(If(type = 1, 933, 414), factuur.language)
            ' A previously printed invoice gets the COPY label.
            .Item("lblCopy") = Tekst(If(factuur.printed, "COPY", ""), False)
            .Item("lblDateEnd") = Label(4226, factuur.language)
            ' QRCodeOK tells the report whether a QR text exists. The QR image path is set only in
            ' that case.
            .Item("QRCodeOK") = If(qr <> "", "1", "0")
            If qr <> "" Then
                'Qr betalingstekst
                opdracht.QrTekst = qr
                opdracht.QrBestand = IO.Path.Combine(IO.Path.GetTempPath, "qrpaymentcode.jpg")
            End If

        End With

        'Data bovenaan de factuur
        With opdracht.Parameters
            .Item("pContractor") = Await VermeldingenAsync(conn, factuur, type)
        End With

        'Subtotaal per btw
        With opdracht.Subformules
            ' The VAT subreport reuses the Cur and CurRateNoDecimal values already set on the main
            ' formulas, so those must be filled first.
            .Item("rpt_invoice_vat") = New Dictionary(Of String, String) From {
                {"Cur", opdracht.Formules.Item("Cur")},
                {"CurRateNoDecimal", opdracht.Formules.Item("CurRateNoDecimal")},
                {"lblNetAmount", Label(247, factuur.language)},
                {"lblVATAmount", Label(118, factuur.language)},
                {"lblVATTarif", Label(120, factuur.language)},
                {"lblTotalTaxes", Label(3168, factuur.language)}
        }
        End With

        Return opdracht

    End Function

End Class
