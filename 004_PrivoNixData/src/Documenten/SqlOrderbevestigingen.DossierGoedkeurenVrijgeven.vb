' Links quotations to dossiers, approves quotations and releases the stock reservations of an
' order confirmation, all through Dapper SQL on connections opened from _db. The dossier link
' reads the quotation header first, then either creates a dossier or makes sure an applicant row
' exists, and writes the applicant's sequence number back to the quotation, all in one
' transaction. Releasing deletes the reservation rows and clears the reservation fields on the
' customer order lines in one transaction.
Imports System.Data.Common

Imports Dapper

Imports PrivoNix.Documenten
Imports PrivoNix.Lijsten
Imports PrivoNix.Data.Relaties


Namespace Documenten


    Partial Public Class SqlOrderbevestigingen : Implements IOrderbevestigingen, IWeergavebron


        ''' <summary>
        ''' Returns (dossier id, message). An empty id with a message means the quotation is gone.
        ''' An empty id with an empty message means it has no dossier and maken was False.
        ''' </summary>
        Public Async Function DossierVoorOfferteAsync(offerteId As String, maken As Boolean) As Task(Of (String, String)) Implements IOrderbevestigingen.DossierVoorOfferteAsync

			Using cn = Await _db.OpenAsync(), tx = cn.BeginTransaction()

				Dim offerte = Await LeesOfferteAsync(cn, tx, offerteId)
				If offerte.Item1 Is Nothing Then
					' Nothing has been written yet, so leaving without a commit loses no work.
					Return ("", "de offerte bestaat niet meer")
				End If

				Dim kop = offerte.Item1

				' Situatie A: de offerte heeft geen dossier
				If kop.DossierId = "" Then
					If Not maken Then
						Return ("", "")
					End If

					' Dossier maken en de offerte als eerste aanvrager registreren
					Dim dossierId = Await Dossiers.SqlDossiers.MaakMetAanvragerAsync(cn, tx, kop.Omschrijving,
						 kop.RelatieId, kop.Naam, kop.ReferentieKlant, kop.Werfadres, _db.Gebruiker.Kort(30))
					' The quotation is stored as sequence number 1 of the new dossier, in the same
					' transaction that created it.
					Await cn.ExecuteAsync("UPDATE TALTENIX.estimate SET dossier_id = @d, dossier_seqnr = 1 WHERE id = @offerteId",
						 New With {.d = dossierId, .offerteId = offerteId}, tx)
					tx.Commit()
					Return (dossierId, $"dossier {dossierId} gemaakt met {kop.Naam} als aanvrager")
				End If

				' Situatie B: de offerte heeft al een dossier
				Dim seqnr = Await cn.ExecuteScalarAsync(Of Integer?)(
					 "SELECT TOP (1) Seqnr FROM TALTENIX.dossier_estimate_applicants WHERE Dossier_id = @d AND Relation_id = @r ORDER BY Seqnr",
					 New With {.d = kop.DossierId, .r = kop.RelatieId}, tx)
				' This stays empty when the quotation's relation already had an applicant row, so
				' the caller only gets a message when a row was added.
				Dim mededeling As String = ""
				If seqnr Is Nothing Then
					' No applicant row exists for this relation, so the next sequence number is
					' taken from the dossier's existing applicant rows before inserting.
					seqnr = Await Nummering.MaxPlusEenAsync(cn, tx, "TALTENIX.dossier_estimate_applicants", "Seqnr", 1,
						 "Dossier_id = @d", New With {.d = kop.DossierId})
					' Een seqnr ontbrak (een dossieroffertekoppeling bestaat niet).
					' Dit rechttrekken en de aanvrager toevoegen
					Await cn.ExecuteAsync("
INSERT INTO TALTENIX.dossier_estimate_applicants (Dossier_id, Seqnr, Relation_id, Relation_name, Activity_id, subactivity, detailsubactivity, State, Date_received, Descr, ref_cust,
                                               Estimate_to_function, Estimate_to_seqnr, Copy_to_function, Copy_to_seqnr, Resource, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@d, @seq, @r, @naam, 0, 0, 0, 1, CAST(GETDATE() AS date), @descr, @ref, 0, 0, 0, 0, @wie, GETDATE(), @wie, GETDATE(), @wie)",
						 New With {
						 .d = kop.DossierId, .seq = seqnr, .r = kop.RelatieId,
						 .naam = kop.Naam.Kort(100), .descr = kop.Omschrijving.Kort(255), .ref = kop.ReferentieKlant.Kort(50),
						 .wie = _db.Gebruiker.Kort(30)
						 }, tx)
					mededeling = $"{kop.Naam} toegevoegd als aanvrager van dossier {kop.DossierId}"
				End If
				' Gegevens van de offerte invullen die ontbreken
				Await cn.ExecuteAsync(
					 "UPDATE TALTENIX.estimate SET dossier_seqnr = @seq WHERE id = @offerteId AND ISNULL(dossier_seqnr, 0) <> @seq",
					 New With {.seq = seqnr, .offerteId = offerteId}, tx)

				' The insert and the seqnr update are committed together. The seqnr update skips
				' quotations that already hold that number, with NULL treated as 0.
				tx.Commit()
				Return (kop.DossierId, mededeling)
			End Using

        End Function

        Public Async Function OfferteGoedkeurenAsync(offerteId As String) As Task Implements IOrderbevestigingen.OfferteGoedkeurenAsync

			Using cn = Await _db.OpenAsync()

				' Only quotations not yet approved are changed, with NULL counted as not approved,
				' so repeated calls do nothing. An existing approval date is kept.
				Await cn.ExecuteAsync(
					 "UPDATE TALTENIX.estimate SET fl_approved = 1, date_approved = ISNULL(date_approved, CAST(GETDATE() AS date)), ts_modif = GETDATE(), user_modif = @g WHERE id = @offerteId AND ISNULL(fl_approved, 0) = 0",
					 New With {.offerteId = offerteId, .g = _db.Gebruiker.Kort(30)}
				)
			End Using

        End Function

        ''' <summary>
        ''' Alle bestelregels die voor deze bevestiging reserveringen hebben vrijgeven
        ''' </summary>
        Public Async Function VrijgevenAsync(nummer As String) As Task(Of Integer) Implements IOrderbevestigingen.VrijgevenAsync

			Using cn = Await _db.OpenAsync(), tr = cn.BeginTransaction()

				' Only counts the deleted reservation rows. The number of order lines reset below
				' is not included.
				Dim aant = 0
				' Reserveringen opzoeken en verwijderen
				aant = Await cn.ExecuteAsync("DELETE FROM TALTENIX.stock_reservation WHERE doc_type = @doc AND doc_id = @nummer",
																New With {.doc = DocType, .nummer = nummer}, tr)
				' Bestelde artikelen vrijgeven
				Await cn.ExecuteAsync(
					 "UPDATE TALTENIX.order_line_customer SET reservation = 0, qty_reserved = 0 WHERE invoice_id = @nummer AND ISNULL(reservation, 0) <> 0",
					 New With {.nummer = nummer}, tr)

				' The reservation deletes and the order-line reset are committed together.
				tr.Commit()
				Return aant
			End Using

		End Function

	End Class


End Namespace
