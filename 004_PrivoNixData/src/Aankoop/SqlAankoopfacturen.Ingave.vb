Imports PrivoNix.Aankoop
Imports PrivoNix.Adressen
Imports PrivoNix.Btw
Imports PrivoNix.Verkoop
Imports PrivoNix.Lijsten
Imports PrivoNix.Reporting
Imports Dapper
Imports Microsoft.Data.SqlClient

Namespace Aankoop
    Partial Public Class SqlAankoopfacturen
        Implements IAankoopfacturen, IWeergavebron

        ''' <inheritdoc/>
        Public Async Function HaalIngaveAsync(id As Integer) As Task(Of AankoopIngave) Implements IAankoopfacturen.HaalIngaveAsync

            ' The header, its memo text and its account lines are read one after another on this
            ' one connection. The header query fills the format slot of KopSql with an empty
            ' string, so no table hint is added here, while the save path fills it with WITH
            ' (UPDLOCK).
            Using connectie = Await _db.OpenAsync

                Dim r = Await connectie.QueryFirstOrDefaultAsync(Of IngaveRij)(String.Format(KopSql, ""), New With {.id = id})
                ' An unknown id gives Nothing rather than an error text.
                If r Is Nothing Then Return Nothing
                ' The lock state comes from Reden, the same field that SchrijfIngaveAsync returns
                ' as its error when it is not empty.
                r.Vergrendeld = r.Reden

                ' The memo is stored apart from the header and found through MemoId.
                r.Memo = Await Teksten.LeesAsync(connectie, r.MemoId)

                Dim l = Await connectie.QueryAsync(Of LijnRijDb)(String.Format(LijnenSql, ""), New With {.id = id})
                ' Each line is converted with the header's Soort, so the header must be read
                ' before the lines.
                r.Lijnen = l.Select(Function(d) d.Naar(r.Soort)).ToList

                Return r
            End Using

        End Function

        ''' <inheritdoc/>
        Public Async Function BewaarIngaveAsync(f As AankoopIngave) As Task(Of IngaveResultaat) Implements IAankoopfacturen.BewaarIngaveAsync

            ' This one result object carries the error, id, journal and messages through every
            ' attempt of the retry loop below.
            Dim resultaat As New IngaveResultaat

            ' A null entry is refused before any connection is opened.
            If f Is Nothing Then
                resultaat.Fout = "Niets om te bewaren."
                Return resultaat
            End If

            ' The incoming id is set first so that every early error return still carries it,
            ' which is 0 for a new entry.
            resultaat.Id = f.Id

            ' Only these two kinds can be saved; any other value of Soort is refused.
            If f.Soort <> Aankoopfactuursoort.Aankoopfactuur AndAlso f.Soort <> Aankoopfactuursoort.Crediteringsnota Then
                resultaat.Fout = "Kies factuur of creditnota."
                Return resultaat
            End If

            ' A supplier id of 0 means none was chosen.
            If f.LeverancierId = 0 Then
                resultaat.Fout = "Kies de leverancier."
                Return resultaat
            End If

            ' The emptiness check below runs on the value that is passed on to the write, not on
            ' the raw input.
            Dim factuurnummer As String = Kort(f.Factuurnummer, 50)

            If factuurnummer = "" Then
                resultaat.Fout = "Vul het factuurnummer van de leverancier in (verplicht, zoals in TALTENIX)."
                Return resultaat
            End If

            ' Lege lijnen eruit (net zoals bij de verkoopfacturen)
            Dim lijnen = f.Lijnen.Where(Function(x) If(x.Rekening, "").Trim <> "" OrElse Not (Math.Abs(x.Bedrag) < 0.005) OrElse Not (Math.Abs(x.Btw) < 0.005)).ToList

            ' The check runs on the kept lines, so a line with an amount or VAT must have an
            ' account. Line numbers count from 1 among the kept lines, e.g. when the first of
            ' three entered lines was empty and dropped, the second entered line is reported as
            ' Lijn 1.
            For r As Integer = 0 To lijnen.Count - 1
                If If(lijnen(r).Rekening, "").Trim = "" Then
                    resultaat.Fout = $"Lijn {r + 1}: de rekening is niet ingevuld."
                    Return resultaat
                End If
            Next

            ' Each attempt uses its own connection and transaction, so a failed attempt leaves
            ' nothing behind for the next one.
            For pogingen = 1 To 5

                Using connectie = Await _db.OpenAsync
                    ' Leaving this Using block without Commit or Rollback disposes the
                    ' transaction, which rolls back any uncommitted work.
                    Using transactie = connectie.BeginTransaction
                        Try

                            ' The write fills resultaat with the new id, the journal and any
                            ' messages as it goes.
                            Dim fout = Await SchrijfIngaveAsync(connectie, transactie, f, factuurnummer, lijnen, resultaat)

                            ' An empty string from the write means success; any other text is the
                            ' error to report.
                            If fout = "" Then
                                ' On commit the result keeps the id, journal and messages that the
                                ' write set.
                                transactie.Commit()
                            Else
                                transactie.Rollback()
                                resultaat.Fout = fout
                                ' The transaction was rolled back, so whatever the write put into
                                ' the result is reset to match.
                                resultaat.Meldingen.Clear()

                                resultaat.Id = f.Id
                                ' Only a new entry clears the journal. SchrijfIngaveAsync sets
                                ' Journaal only after a complete write, so a failed attempt has
                                ' not set it anyway.
                                If f.Id = 0 Then resultaat.Journaal = ""
                            End If
                            ' Commit and rollback both end the loop here; only the key-conflict
                            ' catch below lets the loop try again.
                            Return resultaat


                        Catch ex As SqlException When f.Id = 0 AndAlso Nummering.IsSleutelconflict(ex)
                            ' In het geval van een gelijktijdig opgeslagen verkoopfactuur, trekt het systeem zich niks aan van onze
                            ' poging om hetzelfde interne factuurnummer te gebruiken. We kunnen opnieuw proberen, want de volgende 
                            ' keer vragen we een nieuw interne factuurnummer op, dat ongebruikt is. 

                            transactie.Rollback()
                            ' Only new entries get here and retry; clear what this attempt set so
                            ' the next starts clean.
                            resultaat.Id = 0
                            resultaat.Journaal = ""
                            resultaat.Meldingen.Clear()

                        Catch ex As SqlException

                            ' Other SQL errors, and key conflicts on an existing entry, end
                            ' without retrying.
                            transactie.Rollback()
                            ' The server's message text is passed to the user unchanged.
                            resultaat.Fout = ex.Message
                            resultaat.Id = f.Id
                            Return resultaat

                        End Try
                    End Using
                End Using
            Next

            ' Reached only when all five attempts hit a key conflict.
            resultaat.Fout = "Geen vrij nummer gevonden na 5 pogingen (TALTENIX maakt gelijktijdig aankoopfacturen)."
            Return resultaat

        End Function

        ''' <summary>
        ''' Schrijft kop, memo en rekeninglijnen van f in tx. Geeft "" als alles geschreven is,
        ''' anders de fout; de aanroeper rolt dan terug. Een nieuwe factuur krijgt hier haar id en
        ''' het volgende journaalnummer van haar dagboek.
        ''' </summary>
        Private Async Function SchrijfIngaveAsync(conn As SqlConnection, tx As SqlTransaction, f As AankoopIngave, factuurnummer As String,
                                                  lijnen As List(Of IngaveLijn), resultaat As IngaveResultaat) As Task(Of String)

            ' The supplier is read inside the transaction, and its name, address and title are
            ' copied into the purchase row.
            Dim leverancier = Await LeverancierAsync(conn, tx, f.LeverancierId)
            If leverancier Is Nothing Then Return "Deze leverancier bestaat niet meer."

            ' An empty project id means no project, and projectNaam then stays "".
            Dim project = Kort(f.ProjectId, 15)
            Dim projectNaam = ""
            If project <> "" Then
                ' ISNULL turns a missing description into "", so Nothing here can only mean that
                ' no project row matched.
                projectNaam = Await conn.ExecuteScalarAsync(Of String)("SELECT ISNULL(descr, N'') FROM TALTENIX.project WHERE id = @p", New With {.p = project}, tx)
                If projectNaam Is Nothing Then Return $"Project {project} bestaat niet."
            End If

            ' An id of 0 marks a new invoice. It decides between INSERT and UPDATE, fresh journal
            ' numbering, and whether a key conflict is retried.
            Dim nieuw = f.Id = 0
            Dim id = f.Id
            Dim dagboek = Kort(f.Dagboek, 50)
            Dim journaal = Kort(f.Journaal, 15)
            ' This computed total can be replaced by the stored total for an existing invoice
            ' whose amounts did not change.
            Dim totaal = AankoopIngaveRegels.Betaaltotaal(f.Mvh, f.NietOnderworpen, f.NietRecup, f.Btw)
            Dim memoId = 0

            If nieuw Then
                ' A new invoice without a chosen book takes the default book for its kind.
                If dagboek = "" Then dagboek = Await StandaardDagboekAsync(conn, tx, f.Soort)
                ' The number shown on the new screen may have been taken meanwhile, so the next
                ' free one is read again under lock.
                journaal = Await VolgendJournaalAsync(conn, tx, f.Soort, dagboek, True)
                ' The user is told when the number shown on screen differs from the one assigned,
                ' e.g. the screen showed 0042 but the locked read returned 0043.
                If Kort(f.Journaal, 15) <> "" AndAlso Kort(f.Journaal, 15) <> journaal Then resultaat.Meldingen.Add($"Journaal {Kort(f.Journaal, 15)} was intussen gebruikt: de factuur kreeg {journaal}.")
                ' The new id is taken inside this transaction. A concurrent insert with the same
                ' id makes the INSERT fail with a key conflict, which BewaarIngaveAsync catches
                ' and retries.
                id = Await Nummering.MaxPlusEenAsync(conn, tx, "TALTENIX.purchase", "id", 100, "", Nothing)
            Else
                ' UPDLOCK holds the row until the transaction ends, so two saves of one invoice
                ' cannot both read the old values before either writes.
                Dim oud = Await conn.QueryFirstOrDefaultAsync(Of IngaveRij)(String.Format(KopSql, "WITH (UPDLOCK)"), New With {.id = id}, tx)
                If oud Is Nothing Then Return "Deze aankoopfactuur bestaat niet meer."
                ' A non-empty Reden blocks the save and is returned as the error text.
                If oud.Reden <> "" Then Return oud.Reden
                memoId = oud.MemoId
                ' The existing memo record is reused, and an empty journal keeps the stored one.
                If journaal = "" Then journaal = oud.Journaal
                ' Unchanged amounts keep the stored total to pay, which TALTENIX may have set.
                If Math.Abs(Rond(f.Mvh) - oud.OudMvh) < 0.005 AndAlso Math.Abs(Rond(f.Btw) - oud.OudBtw) < 0.005 Then
                    ' Equal means within half a cent after rounding, e.g. stored 100.00 and
                    ' entered 100.00 keep OrderPrice even if it differs from the computed total.
                    totaal = oud.OrderPrice
                ElseIf oud.FactuurBetaald Then
                    ' This is reached only when the amounts changed on a paid invoice. The UPDATE
                    ' below does not touch fl_paid, so the invoice stays marked paid and the user
                    ' is only warned.
                    resultaat.Meldingen.Add($"De factuur stond op betaald; het te betalen bedrag is nu {Aankoopbetalingen.Euro(totaal)}.")
                End If
            End If

            ' The memo is saved before the header so that the header can store the memo id
            ' returned here.
            memoId = Await Teksten.BewaarAsync(conn, tx, memoId, f.Memo, Login)

            ' INSERT and UPDATE share this parameter object. The entered supplier number and
            ' country win unless they are empty or 0, in which case the supplier's own values are
            ' used.
            Dim p = New With {
                .id = id, .soort = f.Soort, .journaal = journaal, .dagboek = dagboek, .leverancierId = leverancier.Id, .naam = Kort(leverancier.Naam, 100),
                .ref = Kort(If(Kort(f.LeverancierNummer, 15) <> "", f.LeverancierNummer, leverancier.Nummer), 15), .btw = Kort(f.LeverancierBtw, 20),
                .land = If(f.LeverancierLand <> 0, f.LeverancierLand, leverancier.Land), .straat = Kort(leverancier.Straat, 255), .postcode = leverancier.VolledigePostcode,
                .gemeente = Kort(leverancier.Gemeente, 35), .titel = Kort(leverancier.Titel, 50), .factuurnummer = factuurnummer, .datum = f.Datum.Date,
                .boekdatum = f.Boekdatum.Date, .vervaldatum = f.Vervaldatum.Date, .referentie = Kort(f.Referentie, 50), .ogm = Kort(f.Ogm, 50), .btwType = f.BtwType,
                .btwCode = f.BtwCode, .project = project, .projectNaam = Kort(projectNaam, 100), .opmerking1 = Kort(f.Opmerking1, 100), .opmerking2 = Kort(f.Opmerking2, 100),
                .medewerker1 = Kort(f.Medewerker1, 25), .medewerker2 = Kort(f.Medewerker2, 25), .status = f.Status, .excl = Rond(f.Excl), .incl = Rond(f.Incl),
                .betalingskorting = f.Betalingskorting, .korting = f.Korting, .mvh = f.Mvh, .btwBedrag = f.Btw, .nietOnderworpen = Rond(f.NietOnderworpen),
                .nietRecup = Rond(f.NietRecup), .totaal = totaal, .manueel = f.ManueelBoeken, .memo = memoId, .login = Login}

            If nieuw Then
                ' A new row starts with nothing paid: order_price_paid 0, saldo equal to the
                ' total, every approval and transfer flag 0, and creation and modification stamped
                ' with the login.
                Await conn.ExecuteAsync("
INSERT INTO TALTENIX.purchase (id, type, fl_active, acc_journal, acc_ledger, supplier_id, supplier_name, supplier_ref, supplier_vat, supplier_country, supplier_street,
    supplier_zipcode, supplier_city, supplier_title, invoice_id, invoice_date, invoice_book_date, date_expiration, ref, ogm, vat_type, vat_code, project_id, project_name,
    remark1, remark2, resource_1, resource_2, status, total_price_excl, total_price_incl, payment_discount, disc_amount, mvh, vat_amount, not_submitted, non_recup,
    order_price, order_price_paid, order_price_saldo, fl_paid, fl_approve_accountancy, fl_approve_payment, fl_transfered_accountancy, fl_manual_booking, remark,
    ts_crea, user_crea, ts_modif, user_modif)
VALUES (@id, @soort, 1, @journaal, @dagboek, @leverancierId, @naam, @ref, @btw, @land, @straat,
    @postcode, @gemeente, @titel, @factuurnummer, @datum, @boekdatum, @vervaldatum, @referentie, @ogm, @btwType, @btwCode, @project, @projectNaam,
    @opmerking1, @opmerking2, @medewerker1, @medewerker2, @status, @excl, @incl, @betalingskorting, @korting, @mvh, @btwBedrag, @nietOnderworpen, @nietRecup,
    @totaal, 0, @totaal, 0, 0, 0, 0, @manueel, @memo,
    GETDATE(), @login, GETDATE(), @login)", p, tx)
            Else
                ' The update keeps the paid amount, flags and creation stamp. Saldo is the new
                ' total minus what is already paid, e.g. a total of 121 with 50 paid gives 71.
                Await conn.ExecuteAsync("
UPDATE TALTENIX.purchase SET type = @soort, acc_journal = @journaal, acc_ledger = @dagboek, supplier_id = @leverancierId, supplier_name = @naam, supplier_ref = @ref,
    supplier_vat = @btw, supplier_country = @land, supplier_street = @straat, supplier_zipcode = @postcode, supplier_city = @gemeente, supplier_title = @titel,
    invoice_id = @factuurnummer, invoice_date = @datum, invoice_book_date = @boekdatum, date_expiration = @vervaldatum, ref = @referentie, ogm = @ogm,
    vat_type = @btwType, vat_code = @btwCode, project_id = @project, project_name = @projectNaam, remark1 = @opmerking1, remark2 = @opmerking2,
    resource_1 = @medewerker1, resource_2 = @medewerker2, status = @status, total_price_excl = @excl, total_price_incl = @incl, payment_discount = @betalingskorting,
    disc_amount = @korting, mvh = @mvh, vat_amount = @btwBedrag, not_submitted = @nietOnderworpen, non_recup = @nietRecup,
    order_price = @totaal, order_price_saldo = @totaal - ISNULL(order_price_paid, 0), fl_manual_booking = @manueel, remark = @memo, ts_modif = GETDATE(), user_modif = @login
WHERE id = @id", p, tx)
            End If

            ' Lines are written after the header with the final id. A non-empty error makes the
            ' caller roll back the header as well.
            Dim fout = Await SchrijfLijnenAsync(conn, tx, id, f.Soort, f.BtwType, lijnen, nieuw)
            If fout <> "" Then Return fout

            resultaat.Id = id
            ' Id and Journaal are set only after header, memo and lines are all written, so any
            ' error return leaves them as the caller had them.
            resultaat.Journaal = journaal
            Return ""

        End Function

    End Class

End Namespace
