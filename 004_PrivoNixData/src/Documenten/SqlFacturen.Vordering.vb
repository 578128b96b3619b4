' Turns one progress state of a project into a new invoice inside a single database transaction,
' using Dapper queries against the connection from _db. It first checks the state and gathers
' project, customer, contact and system settings. It then computes net basic, additional and extra
' amounts from the state totals, the revision amounts and the project reductions. Next it writes
' the invoice header and its lines and flags the state (and possibly the advance) as processed.
' Last, it rounds prices if configured, stores the totals and commits; every earlier Return leaves
' the transaction uncommitted.
Imports Dapper
Imports Microsoft.Data.SqlClient


Namespace Documenten
Partial Public Class SqlFacturen
    Implements PrivoNix.Documenten.IFacturen, PrivoNix.Lijsten.IWeergavebron

    ''' <summary>
    ''' Returns a DocumentResultaat whose Fout carries a user message when a check fails, or whose
    ''' Nummer holds the new invoice number on success; every query and write below runs on the same
    ''' connection and transaction.
    ''' </summary>
    Public Async Function VorderingFacturerenAsync(projectId As String, nr As Integer) As Task(Of PrivoNix.Documenten.DocumentResultaat) Implements PrivoNix.Documenten.IFacturen.VorderingFacturerenAsync
        Using conn = Await _db.OpenAsync()
            ' Disposing the transaction without Commit rolls it back in SqlClient, so an early
            ' Return discards anything already written here, such as the copied site-address text.
            Using trans = conn.BeginTransaction()
                ' Controle: bestaat de vordering, en nog niet gefactureerd
                Dim vordering = Await conn.QuerySingleOrDefaultAsync(Of (Aantal As Integer, Gefactureerd As Boolean)) _
                                ("SELECT 1, CAST(ISNULL(fl_invoiced, 0) AS bit) FROM TALTENIX.state_project WITH (UPDLOCK) WHERE project_id = @projectId AND state_id = @nr",
                                 New With {.projectId = projectId, .nr = nr}, trans)
                ' The SELECT returns the constant 1 when the row exists; with no row,
                ' QuerySingleOrDefaultAsync yields the default tuple (0, False), which is how a
                ' missing state is detected. UPDLOCK keeps the row locked until commit, so a
                ' second call for the same state waits and then sees it as invoiced.
                If vordering.Aantal = 0 Then : Return New PrivoNix.Documenten.DocumentResultaat With {.Fout = $"Vordering {nr} van project {projectId} bestaat niet."} : End If
                If vordering.Gefactureerd Then : Return New PrivoNix.Documenten.DocumentResultaat With {.Fout = $"Vordering {nr} is al gefactureerd."} : End If

                ' Projectgegevens, relatie, btw, ...
                Dim kop = Await conn.QuerySingleOrDefaultAsync(Of VorderingKop)("
SELECT ISNULL(relation_id, 0) AS RelatieId, ISNULL(invoice_company, 0) AS Bedrijf, ISNULL(project_address, 0) AS Werfadres,
       ISNULL(project_address_seq_nr, 0) AS WerfadresVolgnr, ISNULL(vat_code, 0) AS BtwCode, ISNULL(vat_type, 0) AS BtwType, ISNULL(currency, 0) AS Munt,
       ISNULL(ref, N'') AS Ref, ISNULL(ref_cust, N'') AS RefKlant, ISNULL(payment_term, 0) AS Termijn, ISNULL(descr, N'') AS ProjectNaam,
       ISNULL(advance, 0) AS Voorschot,
       CAST(CASE WHEN ISNULL(fl_advance, 0) <> 0 AND ISNULL(fl_advance_transfered, 0) <> 0 AND ISNULL(fl_advance_deducted, 0) = 0 THEN 1 ELSE 0 END AS bit) AS VoorschotAftrekken
FROM TALTENIX.project WHERE id = @projectId", New With {.projectId = projectId}, trans)
                ' kop is Nothing when the project row is missing; RelatieId is 0 when the project
                ' has no customer because of the ISNULL.
                If kop Is Nothing OrElse kop.RelatieId = 0 Then : Return New PrivoNix.Documenten.DocumentResultaat With {.Fout = "Het project heeft geen klant: vul die eerst in bij het project."} : End If

                ' Taal/betalingstermijn/ref van de relatie
                Dim relatie = Await conn.QuerySingleOrDefaultAsync(Of (Taal As Integer, Termijn As Integer, Ref As String)) _
                                ("SELECT ISNULL(NULLIF(language, 0), 1), ISNULL(payment_term, 0), ISNULL(ref, N'') FROM TALTENIX.relation WHERE id = @RelatieId",
                                 New With {.relatieId = kop.RelatieId}, trans)

                ' Systeeminstellingen
                Dim systeem = Await conn.QuerySingleAsync(Of (KlantRefVerplicht As Boolean, AfronderenOp2 As Boolean, DtAfronderenOp2 As Date?)) _
                              ("SELECT TOP (1) CAST(ISNULL(fl_invoice_customerrefrequired, 0) AS bit), CAST(ISNULL(fl_invoice_roundTo2Decimals, 0) AS bit), dt_invoice_roundTo2Decimals FROM TALTENIX.[system]",
                               transaction:=trans)
                ' If the relation row is missing, the default tuple leaves Ref as Nothing, which
                ' IsNullOrWhiteSpace treats like an empty number.
                If systeem.KlantRefVerplicht AndAlso String.IsNullOrWhiteSpace(relatie.Ref) Then : Return New PrivoNix.Documenten.DocumentResultaat With {.Fout = "De klant heeft nog geen klantnummer; dat is verplicht op een factuur (instelling van TALTENIX)."} : End If

                ' Vordering: bedragen en bijbehorende herziening
                Dim vorderingsbedragen = Await conn.QuerySingleAsync(Of (B_Rev As Double, B_Geen_Rev As Double, M_Rev As Double, M_Geen_Rev As Double, E_Nu As Double)) _
                                         ("SELECT ISNULL(BTotalNowRev, 0), ISNULL(BTotalNowNoRev, 0), ISNULL(MTotalNowRev, 0), ISNULL(MTotalNowNoRev, 0), ISNULL(ETotalNow, 0)
                         FROM TALTENIX.state_project WHERE project_id = @projectId AND state_id = @nr",
                                             New With {.projectId = projectId, .nr = nr}, trans)
                ' The project's revision formula picks the table holding the revision amounts; an
                ' empty table name means no revision applies and both amounts stay 0.
                Dim formule = Await conn.ExecuteScalarAsync(Of Integer)("SELECT ISNULL(revision_formule, 0) FROM TALTENIX.project WHERE id = @projectId", New With {.projectId = projectId}, trans)
                Dim tabel As String = Herzieningstabel(formule)
                Dim herzieningBedragen As (B As Double, M As Double) = (0.0R, 0.0R)
                If tabel <> "" Then
                    ' When the revision table has no row for this state, the default tuple keeps
                    ' both amounts at 0.
                    herzieningBedragen = Await conn.QuerySingleOrDefaultAsync(Of (B As Double, M As Double)) _
                                         ($"SELECT ISNULL(HBedragB, 0), ISNULL(HBedragM, 0) FROM TALTENIX.{tabel} WHERE project_id = @projectId AND state_id = @nr",
                                          New With {.projectId = projectId, .nr = nr}, trans)
                End If

                ' Reducties
                Dim reductie = Await conn.QuerySingleOrDefaultAsync(Of (B_Reduction As Double, M_Reduction As Double, E_Reduction As Double)) _
                               ("SELECT ISNULL(b_reduction, 0), ISNULL(m_reduction, 0), ISNULL(e_reduction, 0) FROM TALTENIX.state WHERE project_id = @projectId",
                                New With {.projectId = projectId}, trans)
                ' Example: B_Rev 1000, revision B 50, B_Geen_Rev 200 and a 5 percent basic
                ' reduction give 1250 * 0.95 = 1187.5, then passed to Rond2. The reduction row is
                ' read per project, not per state, and QuerySingleOrDefaultAsync throws if the
                ' project has several.
                Dim netB = Rond2((vorderingsbedragen.B_Rev + herzieningBedragen.B + vorderingsbedragen.B_Geen_Rev) * (1 - (reductie.B_Reduction / 100)))
                Dim netM = Rond2((vorderingsbedragen.M_Rev + herzieningBedragen.M + vorderingsbedragen.M_Geen_Rev) * (1 - (reductie.M_Reduction / 100)))
                ' Extra work gets no revision amount, only its own reduction percentage.
                Dim netE = Rond2(vorderingsbedragen.E_Nu * (1 - (reductie.E_Reduction / 100)))

                ' Factuurkop opbouwen en bewaren
                Dim soort As Integer = PrivoNix.Documenten.FactuurSoort.Factuur
                ' Counts the company entries (code 61) in the system code table to decide whether
                ' invoices are split per company.
                Dim aantal = Await conn.ExecuteScalarAsync(Of Integer)(String.Format("SELECT COUNT(*) FROM {0}code WHERE code = 61", _db.Sys), transaction:=trans)
                ' With zero or one company the invoice uses company 0; otherwise it uses the
                ' project's company, or 1 when that is unset. Example: three companies and
                ' kop.Bedrijf 0 give company 1.
                Dim bedrijf As Integer = If(aantal <= 1, 0, If(kop.Bedrijf <> 0, kop.Bedrijf, 1))
                ' The number is drawn inside the same transaction, so it is only kept when the
                ' invoice is committed.
                Dim nummer As String = Await VolgendNummerAsync(conn, trans, soort, bedrijf)
                ' A term of 0 means unset, so the project's payment term wins and the customer's
                ' term is the fallback.
                Dim termijn As Integer = If(kop.Termijn <> 0, kop.Termijn, relatie.Termijn)
                ' The payment_term column receives the trimmed description of code 23 for that
                ' term, not the number; with no term it stays Nothing.
                Dim termijnTekst As String = If(termijn > 0, Await conn.ExecuteScalarAsync(Of String)($"SELECT LTRIM(RTRIM(descr_l1)) FROM {_db.Sys}code WHERE code = 23 AND value = @termijn", New With {.termijn = termijn}, trans), Nothing)
                Dim vandaag As DateTime = Date.Today
                Dim werfadres As Integer = 0
                If kop.Werfadres > 0 Then
                    ' The site address text is read and saved again with id 0, giving the invoice
                    ' its own copy; werfadres stays 0 when the project has none, and the insert
                    ' turns 0 into NULL.
                    Dim tekst = Await Teksten.LeesAsync(conn, trans, kop.Werfadres)
                    werfadres = Await Teksten.BewaarAsync(conn, trans, 0, tekst, _db.Gebruiker)
                End If
                ' The dossier id comes from the project's state row; an empty value becomes NULL
                ' in the insert.
                Dim dossier As String = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(dossier_id, N'') FROM TALTENIX.state WHERE project_id = @projectId", New With {.projectId = projectId}, trans)

                ' Takes one contact linked to the customer for document type 1; an empty contact
                ' email falls back to the customer's email. Without a link the tuple fields are
                ' Nothing, which the insert parameters replace with empty strings.
                Dim contact = Await conn.QuerySingleOrDefaultAsync(Of (naam As String, email As String)) _
                              ("
SELECT TOP (1) ISNULL(c.name, N''), COALESCE(NULLIF(c.email, N''), r.email, N'')
FROM TALTENIX.contact_link AS k
INNER JOIN TALTENIX.relation_contact AS c ON c.relation_id = k.relation_id AND c.seq_nr = k.seq_nr
INNER JOIN TALTENIX.relation AS r ON r.id = k.relation_id
WHERE k.relation_id = @RelatieId AND k.document_id = 1", New With {.relatieId = kop.RelatieId}, trans)
                ' INSERT ... SELECT copies name, address and VAT data from the relation row, so
                ' zero rows are written when that row no longer exists. The due date is today plus
                ' 30 days when there is no term, currency 0 becomes 1, and text values are cut
                ' with LEFT to the given lengths.
                Dim kopRijen = Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice (id, type, invoice_company, fl_active, fl_printoverdue, fl_printed, fl_statistics, language, relation_id, name, street, zipcode, city, country,
    tel, fax, title, vat, relation_ref, fl_ref_is_ponr, contact_name, contact_email, payment_term, vat_type, vat_code, project_id, project_name, project_address,
    project_address_seq_nr, [date], date_expiration, currency, customer_discount, dossier_id, ref, ref_cust, resource_1, OGM,
    ts_crea, user_crea, ts_modif, user_modif)
SELECT @nummer, @soort, @bedrijf, 1, 1, 0, 1, ISNULL(NULLIF(r.language, 0), 1), r.id, r.name, r.street, r.zipcode, r.city, r.country,
    r.tel1, r.fax, r.title, r.vat, r.ref, ISNULL(r.fl_ref_is_ponr, 0), LEFT(@contactNaam, 35), LEFT(@contactEmail, 200), @termijnTekst, @BtwType, @BtwCode,
    @projectId, LEFT(@ProjectNaam, 100), NULLIF(@werfadres, 0), @WerfadresVolgnr, @vandaag, @verval, @munt, 0, NULLIF(@dossier, N''), LEFT(@Ref, 255), LEFT(@RefKlant, 255),
    LEFT(@naam, 25), @ogm, GETDATE(), @wie, GETDATE(), @wie
FROM TALTENIX.relation AS r WHERE r.id = @RelatieId",
                                   New With {.nummer = nummer, .soort = soort, .bedrijf = bedrijf, .contactNaam = If(contact.naam, ""), .contactEmail = If(contact.email, ""), .termijnTekst = termijnTekst,
                                             .BtwType = kop.BtwType, .BtwCode = kop.BtwCode, .projectId = projectId, .ProjectNaam = kop.ProjectNaam, .werfadres = werfadres,
                                             .WerfadresVolgnr = kop.WerfadresVolgnr, .vandaag = vandaag, .verval = If(termijn > 0, PrivoNix.Documenten.FactuurRegels.Vervaldag(vandaag, termijn), vandaag.AddDays(30)),
                                             .munt = If(kop.Munt = 0, 1, kop.Munt), .dossier = dossier, .Ref = kop.Ref, .RefKlant = kop.RefKlant, .naam = If(GebruikerNaam <> "", GebruikerNaam, _db.Gebruiker), .ogm = PrivoNix.Documenten.FactuurRegels.Ogm(bedrijf, nummer, vandaag), .wie = _db.Gebruiker, .RelatieId = kop.RelatieId}, trans)

                ' Nothing was inserted here, and returning without Commit also discards the copied
                ' address text.
                If kopRijen = 0 Then : Return New PrivoNix.Documenten.DocumentResultaat With {.Fout = "De klant van het project bestaat niet: vul die eerst in bij het project."} : End If

                ' Te factureren werken van de vordering
                Dim standaardwaarden = Await conn.QuerySingleOrDefaultAsync(Of (Rekening As String, Factureren As Boolean, Prijstype As Integer, Fase As Integer, Validatie As Integer)) _
                           ("SELECT TOP (1) ISNULL(account, N''), CAST(ISNULL(invoice, 0) AS bit), ISNULL(pricetype, 0), ISNULL(project_stage, 0), ISNULL(validationtype, 0)
                         FROM TALTENIX.followup_cost_standardvalues WHERE project_id = @projectId",
                            New With {.projectId = projectId}, trans)
                ' The relation query maps language 0 or NULL to 1, and Tekst picks the Dutch,
                ' French, English or German wording from it.
                Dim taal As Integer = relatie.Taal
                ' The first two lines are pure text lines (quantity 0, price 0): project id with
                ' name, then the reference to this progress state.
                Dim regels As New List(Of (Omschrijving As String, Aantal As Double, Eenheid As String, Prijs As Double)) From {
                    (String.Format("{0} / {1}", projectId, kop.ProjectNaam), 0.0R, "", 0.0R),
                    (String.Concat(Tekst(taal, "Uitgevoerde werken volgens vorderingsstaat nr. ", "Travaux effectués suivant l'état d'avancement n° ", "Works done following progress state nr. ", "Ausgeführte Arbeiten folgend Fortgang Liste Nr. "), CStr(nr)), 0.0R, "", 0.0R)}
                ' Each amount becomes a line with quantity 1 and unit "sog" only when it is
                ' non-zero, so a state with only basic work yields three lines.
                If netB <> 0 Then : regels.Add((Tekst(taal, "Totaal BASIS", "Tot. BASE", "Total BASIC", "Insgesamt BASIS"), 1.0R, "sog", netB)) : End If
                If netM <> 0 Then : regels.Add((Tekst(taal, "Totaal MEER", "Tot. SUPPL.", "Total MORE", "Insgesamt mehr"), 1.0R, "sog", netM)) : End If
                If netE <> 0 Then : regels.Add((Tekst(taal, "Totaal EXTRA", "Tot. EXTRA", "Total EXTRA", "Insgesamt EXTRA"), 1.0R, "sog", netE)) : End If
                Dim voorschotOpgetrokken As Boolean = False
                ' The advance is considered only when the project has an advance that was
                ' transferred and not yet deducted, as computed in the project query.
                If kop.VoorschotAftrekken AndAlso kop.Voorschot <> 0 Then
                    Dim offertesTotaal = Await conn.ExecuteScalarAsync(Of Double)("SELECT ISNULL(SUM(total_price_estimate), 0) FROM TALTENIX.state_estimate WHERE project_id = @projectId", New With {.projectId = projectId}, trans)
                    Dim vorigeFacturen = Await conn.ExecuteScalarAsync(Of Double)("
SELECT ISNULL(SUM(ISNULL(BTotalNowRev, 0) + ISNULL(BTotalNowNoRev, 0) + ISNULL(MTotalNowRev, 0) + ISNULL(MTotalNowNoRev, 0) + ISNULL(ETotalNow, 0)), 0)
FROM TALTENIX.state_project WHERE project_id = @projectId AND state_id < @nr", New With {.projectId = projectId, .nr = nr}, trans)
                    ' Deducts once the remaining estimate falls below the advance. Example:
                    ' estimates 10000, this invoice 3000 and earlier states 5000 leave 2000; with
                    ' an advance of 2500 a line of -2500 is added. Earlier states are summed
                    ' gross, without revision or reduction.
                    If offertesTotaal - (netB + netM + netE) - vorigeFacturen < kop.Voorschot Then
                        regels.Add((Tekst(taal, "Voorschot reeds betaald", "Accompte déjà payé.", "Advance already paid", "Fortschritt bereits bezahlt"), 1.0R, "sog", -kop.Voorschot))
                        voorschotOpgetrokken = True
                    End If
                End If
                ' Sequence numbers follow list order starting at 1, so text lines come first and
                ' the advance line last.
                Dim seq = 1
                For Each regel In regels
                    Await conn.ExecuteAsync("
INSERT INTO TALTENIX.invoice_line (invoice_id, type, seq_nr, art_id, art_type, call_id, descr, quantity, unit, unit_price, costprice, catalog_price, discount,
    vat_code, vat_type, account, invoice, price_type, project_stage, validation_type, transfer_id, transfer_type, ts_crea, user_crea, ts_modif, user_modif)
VALUES (@nummer, @soort, @seq, 0, 0, N'', @Omschrijving, @Aantal, @Eenheid, @Prijs, 0, 0, 0,
    @BtwCode, @BtwType, NULLIF(@Rekening, N''), @Factureren, @Prijstype, @Fase, @Validatie, N'', 0, GETDATE(), @wie, GETDATE(), @wie)",
                                           New With {.nummer = nummer, .soort = soort, .seq = seq, .Omschrijving = regel.Omschrijving, .Aantal = regel.Aantal, .Eenheid = regel.Eenheid, .Prijs = regel.Prijs,
                                                     .BtwCode = kop.BtwCode, .BtwType = kop.BtwType, .Rekening = standaardwaarden.Rekening, .Factureren = standaardwaarden.Factureren, .Prijstype = standaardwaarden.Prijstype, .Fase = standaardwaarden.Fase, .Validatie = standaardwaarden.Validatie, .wie = _db.Gebruiker}, trans)
                    ' Each line carries the project's VAT code and type and the same default cost
                    ' settings.
                    seq += 1
                Next

                ' Voorschot afgetrokken: markeren als afgetrokken
                If voorschotOpgetrokken Then
                    ' Setting the flag makes VoorschotAftrekken false for later states, so the
                    ' advance is deducted only once.
                    Await conn.ExecuteAsync("UPDATE TALTENIX.project SET fl_advance_deducted = 1 WHERE id = @projectId", New With {.projectId = projectId}, trans)
                End If

                ' Vordering markeren als gefactureerd
                Await conn.ExecuteAsync("UPDATE TALTENIX.state_project SET fl_invoiced = 1, ts_modif = GETDATE(), user_modif = @wie WHERE project_id = @projectId AND state_id = @nr", New With {.projectId = projectId, .nr = nr, .wie = _db.Gebruiker}, trans)

                ' Systeeminstelling: afronden op 2 decimalen ...
                Dim afronden As Boolean = systeem.AfronderenOp2 AndAlso (Not systeem.DtAfronderenOp2.HasValue OrElse vandaag >= systeem.DtAfronderenOp2.Value.Date)
                ' Rounding applies when the setting is on and either no start date is set or today
                ' is on or after that date. Unit prices are rounded after insertion, and the same
                ' flag is passed to the total calculation.
                If afronden Then
                    ' Rounds every line of this invoice, the text lines with price 0 included.
                    Await conn.ExecuteAsync("UPDATE TALTENIX.invoice_line SET unit_price = ROUND(unit_price, 2) WHERE invoice_id = @nummer AND type = @soort", New With {.nummer = nummer, .soort = soort}, trans)
                End If

                ' Totalen en BTW
                Dim cijfers = Await TotalenAsync(conn, trans, nummer, soort, afronden)
                ' Item1 is stored as the total excluding VAT and Item2 as the total including VAT.
                Await conn.ExecuteAsync("UPDATE TALTENIX.invoice SET total_price_vat_excl = @Excl, total_price = @Incl WHERE id = @nummer AND type = @soort", New With {.Excl = cijfers.Item1, .Incl = cijfers.Item2, .nummer = nummer, .soort = soort}, trans)

                ' Commit happens only here, after header, lines, flags and totals are all written;
                ' the state lock is released at this point.
                trans.Commit()
                Return New PrivoNix.Documenten.DocumentResultaat With {.Nummer = nummer}
            End Using
        End Using
    End Function

End Class
End Namespace
