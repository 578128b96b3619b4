' Builds Crystal Reports print jobs for rows of TALTENIX.[order], TALTENIX.order_customer and
' TALTENIX.workdoc. Each method reads one row by the given id and returns Nothing when there is
' none. Otherwise it starts from the job that BasisAsync returns for the report and language, then
' fills in the PDF path, the record selection, the sorting and the named formula values the report
' reads. The row's language, with null or 0 read as 1, picks every localized text through Label
' and TaltenixTeksten.Tekst. The two order methods share the VAT, country and currency steps, and
' differ in source table, title and a few formulas.
Imports PrivoNix.Contract
Imports Dapper
Imports Microsoft.Data.SqlClient

Partial Public Class CrystalAfdrukken

	Private Async Function BestelbonAsync(ByVal conn As SqlConnection, ByVal nummer As String, ByVal opties As AfdrukOpties) As Task(Of CrystalOpdracht)
		' QuerySingleOrDefaultAsync gives Nothing when no row matches and throws when the id
		' matches more than one row. The query always sets terugname to false.
		Dim rij As BonRij = Await conn.QuerySingleOrDefaultAsync(Of BonRij)("SELECT id, ISNULL(name, N'') AS name, ISNULL(NULLIF(language, 0), 1) AS language, ISNULL(currency, 0) AS currency," & vbLf &
			"                    ISNULL(vat, N'') AS vat, ISNULL(vat_type, 0) AS vat_type, CAST(0 AS bit) AS terugname" & vbLf &
			"             FROM TALTENIX.[order] WHERE id = @nummer", New With {.nummer = nummer})
		If rij Is Nothing Then
			Return Nothing
		End If

		Dim taal As Integer = rij.language
		Dim resultaat As CrystalOpdracht = Await BasisAsync(conn, RptBestelbon, taal)
		resultaat.Pdf = PdfPad(String.Format("{0}-{1}-{2}", rij.id, TaltenixTeksten.Tekst(1623, taal), rij.name))
		' Each apostrophe is doubled so the id stays one quoted literal in the selection formula;
		' an id A'1 gives {rpt_order.invoice_id}='A''1'.
		resultaat.Selectie = String.Format("{{rpt_order.invoice_id}}='{0}'", rij.id.Replace("'", "''"))
		resultaat.Sortering = "{rpt_order.seqnr}"
		Dim btw As String
		' For VAT types 1, 4 and 7 the text comes from a description column picked by language
		' number, so language 2 reads descr_l2. If that lookup finds nothing, the VAT text is
		' empty. Every other type prints the row's own vat text, trimmed.
		If rij.vat_type = 1 OrElse rij.vat_type = 4 OrElse rij.vat_type = 7 Then
			btw = If(Await conn.ExecuteScalarAsync(Of String)(String.Format("SELECT descr_l{0} FROM {1}vat_type WHERE id = @t", taal, _db.Sys), New With {.t = rij.vat_type}), "")
		Else
			btw = rij.vat.Trim()
		End If
		' ISNULL only replaces a null country with 1. The result feeds CurOpt and CurRateOpt.
		Dim land As Integer = Await conn.ExecuteScalarAsync(Of Integer)(String.Format("SELECT ISNULL(country, 1) FROM {0}[system]", _db.Sys))
		Dim formules As Dictionary(Of String, String) = resultaat.Formules
		formules("VAT") = Tekst(btw)
		formules("HidePrice") = Tekst(If(opties.PrijzenVerbergen, "True", "False"))
		formules("UseSupplierRef") = Tekst(If(opties.CodeLeverancier, "True", "False"))
		formules("CurOpt") = CurOpt(land).ToString
		formules("CurRateOptNoDecimal") = CurRateOpt(land).ToString(Globalization.CultureInfo.InvariantCulture)
		' Currency 0, which the query also returns for a null currency, falls back to currency 1.
		Dim munt As Integer = If(rij.currency = 0, 1, rij.currency)
		formules("Cur") = Tekst(munt.ToString)
		' The rate is multiplied by one million and written with the invariant culture, so no
		' locale decimal separator appears; a rate of 0.5 gives "500000".
		formules("CurRateNoDecimal") = (Koers(munt) * 1000000.0).ToString(Globalization.CultureInfo.InvariantCulture)
		formules("Language") = taal.ToString
		formules("License") = Tekst("-")
		formules("Version") = Tekst("ERP")
		formules("Company") = Tekst(resultaat.Database)
		formules("Code") = "4"
		' The shared labels are written first. The assignments below run afterwards, so they
		' replace any key of the same name that Labels set.
		For Each waarde As (String, Integer) In Labels
			formules(waarde.Item1) = Label(waarde.Item2, taal)
		Next
		formules("lblInvoiceId") = Label(1065, taal)
		formules("lblTitle") = Label(1623, taal)
		formules("lblCustomerNr") = Label(4264, taal)
		' The VAT subreport gets its own formula set. Its CurRateNoDecimal is read back from
		' formules, so that key must already be set above this point.
		resultaat.Subformules("rpt_invoice_vat") = New Dictionary(Of String, String) From {
			{"Cur", Tekst(munt.ToString)},
			{"CurRateNoDecimal", formules("CurRateNoDecimal")},
			{"lblNetAmount", Label(247, taal)},
			{"lblVATAmount", Label(118, taal)},
			{"lblVATTarif", Label(120, taal)},
			{"lblTotalTaxes", Label(3168, taal)}
		}
		Return resultaat
	End Function

	Private Async Function KlantorderAsync(ByVal conn As SqlConnection, ByVal nummer As String, ByVal werkvoorbereiding As Boolean, ByVal opties As AfdrukOpties) As Task(Of CrystalOpdracht)
		Dim rij As BonRij = Await conn.QuerySingleOrDefaultAsync(Of BonRij)("SELECT id, ISNULL(name, N'') AS name, ISNULL(NULLIF(language, 0), 1) AS language, ISNULL(currency, 0) AS currency," & vbLf &
			"                    ISNULL(vat, N'') AS vat, ISNULL(vat_type, 0) AS vat_type, CAST(0 AS bit) AS terugname" & vbLf &
			"             FROM TALTENIX.order_customer WHERE id = @nummer", New With {.nummer = nummer})
		If rij Is Nothing Then
			Return Nothing
		End If

		Dim taal As Integer = rij.language
		' werkvoorbereiding picks text 2699 instead of 1632. The same number names both the PDF
		' and the lblTitle label.
		Dim titel As Integer = If(werkvoorbereiding, 2699, 1632)
		Dim resultaat As CrystalOpdracht = Await BasisAsync(conn, RptKlantorder, taal)
		resultaat.Pdf = PdfPad(String.Format("{0}-{1}-{2}", rij.id, TaltenixTeksten.Tekst(titel, taal), rij.name))
		resultaat.Selectie = String.Format("{{rpt_order_cust.id}}='{0}'", rij.id.Replace("'", "''"))
		resultaat.Sortering = "{rpt_order_cust.seqnr}"
		Dim btw As String
		' VAT text is chosen the same way as in BestelbonAsync.
		If rij.vat_type = 1 OrElse rij.vat_type = 4 OrElse rij.vat_type = 7 Then
			btw = If(Await conn.ExecuteScalarAsync(Of String)(String.Format("SELECT descr_l{0} FROM {1}vat_type WHERE id = @t", taal, _db.Sys), New With {.t = rij.vat_type}), "")
		Else
			btw = rij.vat.Trim()
		End If
		Dim land As Integer = Await conn.ExecuteScalarAsync(Of Integer)(String.Format("SELECT ISNULL(country, 1) FROM {0}[system]", _db.Sys))
		Dim formules As Dictionary(Of String, String) = resultaat.Formules
		formules("VAT") = Tekst(btw)
		formules("CurOpt") = CurOpt(land).ToString
		formules("CurRateOptNoDecimal") = CurRateOpt(land).ToString(Globalization.CultureInfo.InvariantCulture)
		' Unlike BestelbonAsync, no UseSupplierRef formula is set here.
		formules("HidePrice") = Tekst(If(opties.PrijzenVerbergen, "True", "False"))
		Dim munt As Integer = If(rij.currency = 0, 1, rij.currency)
		formules("Cur") = Tekst(munt.ToString)
		formules("CurRateNoDecimal") = (Koers(munt) * 1000000.0).ToString(Globalization.CultureInfo.InvariantCulture)
		formules("Language") = taal.ToString
		formules("License") = Tekst("-")
		formules("Version") = Tekst("ERP")
		formules("Company") = Tekst(resultaat.Database)
		formules("Code") = "4"
		For Each waarde As (String, Integer) In Labels
			formules(waarde.Item1) = Label(waarde.Item2, taal)
		Next
		formules("lblInvoiceId") = Label(1065, taal)
		' The customer number label uses text 1746 here, where BestelbonAsync uses 4264.
		formules("lblCustomerNr") = Label(1746, taal)
		formules("lblTitle") = Label(titel, taal)
		resultaat.Subformules("rpt_invoice_vat") = New Dictionary(Of String, String) From {
			{"Cur", Tekst(munt.ToString)},
			{"CurRateNoDecimal", formules("CurRateNoDecimal")},
			{"lblNetAmount", Label(247, taal)},
			{"lblVATAmount", Label(118, taal)},
			{"lblVATTarif", Label(120, taal)},
			{"lblTotalTaxes", Label(3168, taal)}
		}
		Return resultaat
	End Function

	Private Async Function WerkbonAsync(ByVal conn As SqlConnection, ByVal nummer As String) As Task(Of CrystalOpdracht)
		' Dapper fills the tuple by column position, not by name. So name receives the id, caption
		' receives the name column and language receives the language.
		Dim gegevens = Await conn.QuerySingleOrDefaultAsync(Of (name As String, caption As String, language As Integer))("SELECT id, ISNULL(name, N''), ISNULL(NULLIF(language, 0), 1) FROM TALTENIX.workdoc WHERE id = @nummer", New With {.nummer = nummer})
		' When no row matches, the result is a default tuple whose name is Nothing, and that is
		' how a missing work document is detected.
		If gegevens.name Is Nothing Then
			Return Nothing
		End If

		Dim taal As Integer = gegevens.language
		Dim resultaat As CrystalOpdracht = Await BasisAsync(conn, RptWerkbon, taal)
		resultaat.Pdf = PdfPad(String.Format("{0}-{1}-{2}", gegevens.name, TaltenixTeksten.Tekst(2291, taal), gegevens.caption))
		' The selection uses the id held in name, with apostrophes doubled as in the order
		' methods.
		resultaat.Selectie = String.Format("{{workdoc.id}}='{0}'", gegevens.name.Replace("'", "''"))
		Dim formules As Dictionary(Of String, String) = resultaat.Formules
		' All four view flags are set to "1".
		formules("vwMaterial") = Tekst("1")
		formules("vwLabor") = Tekst("1")
		formules("vwRemark") = Tekst("1")
		formules("vwDescr") = Tekst("1")
		' Currency and rate are fixed here: currency 1, and "1000000" is a rate of 1 scaled by one
		' million.
		formules("Cur") = Tekst("1")
		formules("CurRateNoDecimal") = "1000000"
		formules("Language") = taal.ToString
		formules("License") = Tekst("-")
		formules("Version") = Tekst("ERP")
		formules("Company") = Tekst(resultaat.Database)
		For Each waarde As (String, Integer) In WerkbonLabels
			formules(waarde.Item1) = Label(waarde.Item2, taal)
		Next
		formules("lblJa") = Label(1526, taal)
		formules("lblNee") = Label(1527, taal)
		' Each subreport gets labels from its own list. ToDictionary throws if a list repeats a
		' key.
		resultaat.Subformules("workdocmaterial") = WerkbonMateriaalLabels.ToDictionary(Function(waarde) waarde.Item1, Function(waarde) Label(waarde.Item2, taal))
		resultaat.Subformules("workdoclabor") = WerkbonUrenLabels.ToDictionary(Function(waarde) waarde.Item1, Function(waarde) Label(waarde.Item2, taal))
		Return resultaat
	End Function

End Class
