' Saves or deletes a supplier's ordering link and builds the UBL order XML for a purchase order.
' Saving checks the e-mail and Peppol id, trims and shortens text fields, makes sure the tables
' exist, then updates the row or inserts it in one batch. Building the order loads the purchase
' order, its supplier link, both parties and each line's VAT rate, then passes them to
' MaakUblOrder.
Imports System.Text.RegularExpressions
Imports Dapper
Imports Microsoft.Data.SqlClient
Imports PrivoNix.Aankoop

Namespace Aankoop

	Partial Public Class SqlOrderkoppeling
		Implements IOrderkoppeling

		Public Async Function BewaarKoppelingAsync(k As Leverancierskoppeling) As Task Implements IOrderkoppeling.BewaarKoppelingAsync
			' A LeverancierId of 0 means no supplier was chosen.
			If k Is Nothing OrElse k.LeverancierId = 0 Then Throw New InvalidOperationException("Kies eerst de leverancier.")

			Dim email = If(k.Email, "").Trim()
			If email <> "" AndAlso Not Regex.IsMatch(email, "^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$") Then Throw New InvalidOperationException("Het e-mailadres voor bestellingen klopt niet.")

			' Spaces are removed before the check, so "0208: 0123 456789" becomes
			' "0208:0123456789" and passes: four digits, a colon, then letters, digits, dots or
			' dashes.
			Dim peppol = If(k.PeppolId, "").Trim().Replace(" ", "")
			If peppol <> "" AndAlso Not Regex.IsMatch(peppol, "^\d{4}:[A-Za-z0-9.\-]+$") Then Throw New InvalidOperationException("Het Peppol-id is ""schema:nummer"", bv. 0208:0123456789.")

			' Left shortens the text to 50, 200 and 500 characters. The channel is stored as its
			' integer value.
			Dim p = New With {.id = k.LeverancierId, .kanaal = CInt(k.Kanaal), .email = email, .klant = Left(k.Klantnummer.Trim(), 50), .peppol = peppol, .bevestiging = Left(k.Bevestigingsadres.Trim(), 200), .status = k.StatusNaBevestiging, .opm = Left(k.Opmerking.Trim(), 500), .wie = Wie}
			Using conn = Await _db.OpenAsync()
				' bestaat overschrijven, anders aanmaken; user bij.
				Await conn.ExecuteAsync(MaakTabellen)
				' If the UPDATE matches no row, the INSERT runs. ts_crea and user_crea are set
				' only on insert, so a later save keeps the original creator.
				Await conn.ExecuteAsync("
UPDATE TALTENIX.erp_leverancier_koppeling SET kanaal = @kanaal, email = @email, klantnummer = @klant, peppol_id = @peppol, bevestigingsadres = @bevestiging,
       status_na_bevestiging = @status, opmerking = @opm, ts_modif = GETDATE(), user_modif = @wie
WHERE leverancier_id = @id;
IF @@ROWCOUNT = 0
    INSERT INTO TALTENIX.erp_leverancier_koppeling (leverancier_id, kanaal, email, klantnummer, peppol_id, bevestigingsadres, status_na_bevestiging, opmerking,
                                                 ts_crea, user_crea, ts_modif, user_modif)
    VALUES (@id, @kanaal, @email, @klant, @peppol, @bevestiging, @status, @opm, GETDATE(), @wie, GETDATE(), @wie);", p)
			End Using
		End Function

		Public Async Function VerwijderKoppelingAsync(leverancierId As Integer) As Task Implements IOrderkoppeling.VerwijderKoppelingAsync
			Using conn = Await _db.OpenAsync()
				' The existence check skips the DELETE when the table does not exist. An unknown
				' id deletes nothing.
				If Await BestaatAsync(conn) Then Await conn.ExecuteAsync("DELETE FROM TALTENIX.erp_leverancier_koppeling WHERE leverancier_id = @leverancierId", New With {.leverancierId = leverancierId})
			End Using
		End Function

		''' <summary>
		''' Returns (buyer, supplier). When no row is found, that party is an empty Partij.
		''' </summary>
		Private Async Function PartijenAsync(conn As SqlConnection, leverancierId As Integer, k As Leverancierskoppeling) As Task(Of (Partij, Partij))
			' klant: het eigen bedrijf.
			Dim klant = If(Await conn.QueryFirstOrDefaultAsync(Of Partij)("
SELECT TOP (1) ISNULL(name, N'') AS Naam, ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode, ISNULL(city, N'') AS Gemeente,
       ISNULL(VAT, N'') AS Btw, ISNULL(email, N'') AS Email, ISNULL(tel, N'') AS Tel FROM TALTENIX.[system]"), New Partij)

			' leverancier (we bestellen bij de leverancier).
			Dim lv = If(Await conn.QueryFirstOrDefaultAsync(Of Partij)("
SELECT ISNULL(name, N'') AS Naam, ISNULL(street, N'') AS Straat, ISNULL(zipcode, N'') AS Postcode, ISNULL(city, N'') AS Gemeente,
       ISNULL(vat, N'') AS Btw, ISNULL(email, N'') AS Email, ISNULL(tel1, N'') AS Tel FROM TALTENIX.relation WHERE id = @leverancierId", New With {.leverancierId = leverancierId}), New Partij)

			' Reads the GLN, the Peppol scheme and ref_supp. With no relation row the tuple items
			' are Nothing, so the If(..., "") calls below fall back to empty strings.
			Dim relatie = Await conn.QueryFirstOrDefaultAsync(Of (String, String, String))("SELECT ISNULL(glnnr, N''), ISNULL(peppol_schemeID, N''), ISNULL(ref_supp, N'') FROM TALTENIX.relation WHERE id = @leverancierId", New With {.leverancierId = leverancierId})
			' Standaardwaarden: het eigen bedrijf.
			ZetEndpoint(klant, "", "", "")
			' Het endpoint van de leverancier komt uit de koppeling, met terugval op de gegevens van de relatie; ons klantnummer idem.
			ZetEndpoint(lv, If(k?.PeppolId, ""), If(relatie.Item1, ""), If(relatie.Item2, ""))
			' The link's customer number wins. When the link is missing or its number is empty,
			' ref_supp is used.
			klant.Id = If(k Is Nothing OrElse k.Klantnummer = "", If(relatie.Item3, ""), k.Klantnummer)
			Return (klant, lv)
		End Function

		' Alle gegevens om een bestelbon naar de UBL-order-XML om te zetten.
		Public Async Function UblOrderAsync(nummer As String) As Task(Of String) Implements IOrderkoppeling.UblOrderAsync
			Dim bestelbon = Await New SqlBestelbonnen(_db).HaalAsync(nummer)
			If bestelbon Is Nothing Then Throw New InvalidOperationException($"Bestelbon {nummer} bestaat niet.")

			Dim k = Await KoppelingAsync(bestelbon.LeverancierId)
			Using conn = Await _db.OpenAsync()
				Dim p = Await PartijenAsync(conn, bestelbon.LeverancierId, k)
				' Het btw-percentage van elke lijn, uit haar btw-code.
				Dim tarieven = (Await conn.QueryAsync(Of (Integer, Double))($"SELECT ol.seq_nr, ISNULL(v.percentage, 0) FROM TALTENIX.order_line AS ol LEFT JOIN {_db.Sys}vat_code AS v ON v.id = ol.vat_code WHERE ol.invoice_id = @nummer",
					New With {.nummer = nummer})).ToDictionary(Function(x) x.Item1, Function(x) x.Item2)
				For Each l In bestelbon.Lijnen
					' Lines with no matching seq_nr keep their current BtwPercent. An unknown VAT
					' code gives 0 through the LEFT JOIN.
					If tarieven.ContainsKey(l.SeqNr) Then l.BtwPercent = tarieven(l.SeqNr)
				Next
				' Item1 is our own company as buyer and Item2 is the supplier.
				Return MaakUblOrder(bestelbon, p.Item1, p.Item2)
			End Using
		End Function

	End Class

End Namespace
