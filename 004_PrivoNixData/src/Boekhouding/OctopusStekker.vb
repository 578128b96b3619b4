Namespace Boekhouding

    ''' <summary>
    ''' Octopus: verkoopfacturen en creditnota's als verkoopboekingen (met de PDF), de klant aangemaakt als hij nog
    ''' niet in het dossier staat; relaties uit Octopus; de aankoopboekingen met hun PDF uit Octopus. Werkt met <see cref="OctopusVerbinding"/> en
    ''' <see cref="OctopusRegels"/>.
    ''' </summary>
    Public Class OctopusStekker
        Inherits StekkerBasis

        ' De kop van een factuur of creditnota, met de klant.
        Private Const KopSql As String = "
SELECT i.id AS Id, ISNULL(i.type, 1) AS Soort, ISNULL(i.relation_id, 0) AS RelatieId, CAST(CASE WHEN r.id IS NULL THEN 0 ELSE 1 END AS bit) AS RelatieBestaat,
       ISNULL(i.name, N'') AS Naam, CASE WHEN i.[date] > '19000101' THEN i.[date] END AS Datum,
       CASE WHEN i.date_expiration > '19000101' THEN i.date_expiration END AS Vervaldatum, CAST(ISNULL(i.total_price, 0) AS decimal(18, 2)) AS Totaal,
       CAST(ISNULL(i.fl_booked_in_cubic, 0) AS bit) AS Doorgeboekt, CAST(ISNULL(i.fl_active, 0) AS bit) AS Actief, i.vat_type AS BtwType, i.vat_code AS BtwCode,
       ISNULL(r.name, N'') AS RelNaam, ISNULL(r.vat, N'') AS RelBtw, ISNULL(r.street, N'') AS RelStraat, ISNULL(r.zipcode, N'') AS RelPostcode,
       ISNULL(r.city, N'') AS RelGemeente, r.country AS RelLand, ISNULL(r.email, N'') AS RelEmail, ISNULL(r.ref, N'') AS RelKlantnummer
FROM TALTENIX.invoice AS i
LEFT JOIN TALTENIX.relation AS r ON r.id = i.relation_id AND ISNULL(i.relation_id, 0) <> 0
WHERE i.id = @id AND ISNULL(i.type, 1) = @soort"

        ' De lijnen met een bedrag: prijs (met de bijdragen) maal aantal.
        Private Const LijnSql As String = "
SELECT COALESCE(LEFT(NULLIF(account, N''), 6), N'') AS Rekening, vat_code AS BtwCode, vat_type AS BtwType,
       CAST((ISNULL(unit_price, 0) + ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0)) * ISNULL(quantity, 0) AS decimal(18, 2)) AS Bedrag
FROM TALTENIX.invoice_line
WHERE invoice_id = @id AND [type] = @soort
  AND (ISNULL(unit_price, 0) + ISNULL(recupel_excl, 0) + ISNULL(auvibel, 0) + ISNULL(bebat, 0)) * ISNULL(quantity, 0) <> 0
ORDER BY seq_nr"

        ' Het dagboektype van de aankoopdagboeken in Octopus.
        Private Const AankoopDagboektype As Integer = 1

        Public Sub New(ctx As StekkerContext)
            MyBase.New(ctx)
        End Sub

        ''' <summary>
        ''' Built once per instance by the property initializer, so each object keeps the
        ''' description it got at construction; Info stays callable without an instance.
        ''' </summary>
        Public Overrides ReadOnly Property Beschrijving As Erp.Boekhouding.PakketBeschrijving = Info()

        ''' <summary>
        ''' Instellingen reads back the keys declared here (octopus.dagboek, octopus.dagboekcn,
        ''' octopus.rekeninguitlijn) through Ctx.Waarde, so renaming a key means changing both
        ''' places.
        ''' </summary>
        Public Shared Function Info() As Erp.Boekhouding.PakketBeschrijving
            Dim b As New Erp.Boekhouding.PakketBeschrijving With {
                .Soort = Erp.Boekhouding.Boekhoudpakket.Octopus,
                .Naam = "Octopus",
                .Kan = Erp.Boekhouding.Mogelijkheden.Verkoop Or Erp.Boekhouding.Mogelijkheden.Relaties Or Erp.Boekhouding.Mogelijkheden.Aankopen,
                .Uitleg = "Verkoopfacturen en creditnota's als verkoopboeking in het Octopus-dossier, met de PDF. " &
                          "Een klant die nog niet in Octopus staat, wordt er aangemaakt met ons relatie-ID als extern ID. " &
                          "Relaties: de relaties uit het dossier. Aankopen: de aankoopboekingen met hun PDF. Openstaande posten leest deze koppeling niet."
            }
            ' The yes/no field defaults to "0", matching Instellingen, where only the exact value
            ' "1" turns on the account from the invoice line.
            b.Velden = New List(Of Erp.Boekhouding.PakketVeld) From {
                New Erp.Boekhouding.PakketVeld With {.Sleutel = "octopus.gebruiker", .Label = "Gebruiker"},
                New Erp.Boekhouding.PakketVeld With {.Sleutel = "octopus.wachtwoord", .Label = "Wachtwoord", .Geheim = True},
                New Erp.Boekhouding.PakketVeld With {.Sleutel = "octopus.dossier", .Label = "Dossier-ID"},
                New Erp.Boekhouding.PakketVeld With {.Sleutel = "octopus.url", .Label = "Adres van Octopus", .Uitleg = "Leeg: https://service.inaras.be."},
                New Erp.Boekhouding.PakketVeld With {.Sleutel = "octopus.dagboek", .Label = "Verkoopdagboek voor facturen",
                    .Uitleg = "De sleutel van het dagboek in Octopus. 'Verbinding testen' zegt welke er zijn."},
                New Erp.Boekhouding.PakketVeld With {.Sleutel = "octopus.dagboekcn", .Label = "Verkoopdagboek voor creditnota's"},
                New Erp.Boekhouding.PakketVeld With {.Sleutel = "octopus.rekeninguitlijn", .Label = "De rekening van de factuurlijn gebruiken", .JaNee = True, .Standaard = "0",
                    .Uitleg = "Anders de rekeningen hieronder, volgens btw-type en btw-code."}
            }
            ' The shared account fields follow the Octopus-specific ones; Instellingen reads the
            ' account settings through OctopusRegels.RekeningVelden and its Naampatroon, not
            ' through this list.
            b.Velden.AddRange(Stekkers.Rekeningvelden())
            Return b
        End Function

        ''' <summary>
        ''' Settings are read anew on every call, so a changed setting applies to the next test or
        ''' batch; journal keys are trimmed and stay empty when unset.
        ''' </summary>
        Private Function Instellingen() As OctopusInstellingen
            Dim inst As New OctopusInstellingen With {
                .Dagboek = Ctx.Waarde("octopus.dagboek", "").Trim(),
                .DagboekCn = Ctx.Waarde("octopus.dagboekcn", "").Trim(),
                .RekeningUitLijn = Ctx.Waarde("octopus.rekeninguitlijn", "0") = "1"}
            ' An account that is empty or not a number stays Nothing, which Controleer reports.
            For Each v In OctopusRegels.RekeningVelden
                Dim rek As Integer
                ' The explicit CType is needed because If(cond, rek, Nothing) would infer Integer
                ' and turn Nothing into 0; " 700000 " gives 700000, while "" or "70A" gives
                ' Nothing.
                inst.Rekeningen(v.Sleutel) = If(Integer.TryParse(Ctx.Waarde(v.Naampatroon, "").Trim(), rek), rek, CType(Nothing, Integer?))
            Next
            Return inst
        End Function

        ' Een leesbare foutmelding.
        Private Shared Function Uitleg(ex As Exception, annuleer As Threading.CancellationToken) As String
            ' Checks run in order: an OctopusFout message gets an "Octopus: " prefix, an
            ' HttpRequestException means the server was not reached, and anything else returns its
            ' own message.
            If TypeOf ex Is OctopusFout Then Return "Octopus: " & ex.Message
            If TypeOf ex Is Net.Http.HttpRequestException Then Return "Octopus is niet bereikbaar: " & ex.Message
            ' A TaskCanceledException without our own cancellation is how HttpClient reports a
            ' timeout, so it is shown as a slow answer rather than a cancel.
            If TypeOf ex Is TaskCanceledException AndAlso Not annuleer.IsCancellationRequested Then Return "Octopus antwoordde niet op tijd."
            Return ex.Message
        End Function

        ''' <summary>
        ''' Test de verbinding: aanmelden, het dossier openen en de ingestelde dagboeken zoeken in het laatste boekjaar.
        ''' </summary>
        Public Overrides Async Function TestAsync(annuleer As Threading.CancellationToken) As Task(Of String)
            ' Returns "" when everything checks out, and otherwise a sentence for the user;
            ' nothing is written to Octopus.
            Try
                Dim verbinding As New OctopusVerbinding(Ctx)
                Await verbinding.TestAanmeldenAsync(annuleer)
                ' The latest fiscal year is the one with the highest Id, not the one with the
                ' latest dates.
                Dim laatste = (Await verbinding.BoekjarenAsync(annuleer)).OrderByDescending(Function(x) x.Id).FirstOrDefault()
                If laatste Is Nothing Then Return "Aanmelden lukt, maar het dossier heeft geen boekjaren."
                Dim dagboeken = Await verbinding.DagboekenAsync(laatste.Id, annuleer)
                Dim inst = Instellingen()
                ' Only journals that are filled in are checked, so with neither set the test
                ' passes as soon as login and the fiscal years work.
                For Each d In {inst.Dagboek, inst.DagboekCn}.Where(Function(x) x <> "")
                    If Not dagboeken.Any(Function(x) x.Id = d) Then Return $"Aanmelden lukt, maar dagboek '{d}' staat niet in boekjaar {laatste.Omschrijving}. Dagboeken: {String.Join(", ", dagboeken.Select(Function(x) $"{x.Id} ({x.Naam})"))}."
                Next
                Return ""
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Return Uitleg(ex, annuleer)
            End Try
        End Function

        ''' <summary>
        ''' Octopus relations are mapped to PakketRelatie, with Code taken from our own customer
        ''' number of the relation whose id equals the Octopus external id.
        ''' </summary>
        Public Overrides Async Function RelatiesAsync(annuleer As Threading.CancellationToken) As Task(Of List(Of Erp.Boekhouding.PakketRelatie))
            ' Our relation id is Octopus' external relation id (a posted sale gives it), so it links the relation right away;
            ' the code is that relation's customer number, which the relations are matched on (none without an external id).
            Dim nummers As Dictionary(Of Integer, String)
            Using conn = Await Ctx.Db.OpenAsync(annuleer)
                ' All local customer numbers are loaded and the connection is closed before
                ' Octopus is called, so no database connection stays open during the HTTP request.
                nummers = (Await Dapper.SqlMapper.QueryAsync(Of (Id As Integer, Nummer As String))(conn, New Dapper.CommandDefinition("SELECT id, LTRIM(RTRIM(ISNULL(ref, N''))) FROM TALTENIX.relation", cancellationToken:=annuleer))).ToDictionary(Function(x) x.Id, Function(x) x.Nummer)
            End Using
            ' A relation whose ExternId matches none of our ids gets Code ""; the name is joined
            ' and trimmed, so "Bouw NV" with an empty first name has no trailing space.
            Return (Await New OctopusVerbinding(Ctx).AlleRelatiesAsync(annuleer)).Select(Function(r) New Erp.Boekhouding.PakketRelatie With {
                .Code = If(nummers.ContainsKey(r.ExternId), nummers(r.ExternId), ""), .Naam = Trim(r.Naam & " " & r.Voornaam), .Btw = r.Btw, .Straat = r.Straat, .Postcode = r.Postcode,
                .Gemeente = r.Gemeente, .Email = r.Email, .IsKlant = r.Klant, .IsLeverancier = r.Leverancier, .RelatieId = r.ExternId}).ToList()
        End Function

        ''' <summary>
        ''' Boekt de verkoopfacturen en creditnota's een voor een in Octopus. Bij een proef wordt de boeking enkel
        ''' klaargemaakt, zonder Octopus aan te spreken.
        ''' </summary>
        Public Overrides Async Function VerkoopAsync(documenten As IList(Of Erp.Boekhouding.Documentsleutel), proef As Boolean, voortgang As IProgress(Of String),
                                                     annuleer As Threading.CancellationToken) As Task(Of List(Of Erp.Boekhouding.BoekhoudResultaat))
            ' Results are made up front in document order, so resultaten(i) belongs to
            ' documenten(i), and a document that is skipped is still returned with its Melding.
            Dim resultaten = documenten.Select(Function(d) New Erp.Boekhouding.BoekhoudResultaat With {.Sleutel = d.Id, .Soort = d.Soort}).ToList()
            Dim inst = Instellingen()
            Dim verbinding As New OctopusVerbinding(Ctx)
            ' One numbering object serves the whole batch; Booked and Vergeet below keep it in
            ' step with what Octopus accepted.
            Dim nummering As New OctopusNummering()

            For i = 0 To documenten.Count - 1
                ' Cancellation is checked outside the Try, so a cancel ends the batch by throwing
                ' and the results gathered so far are not returned.
                annuleer.ThrowIfCancellationRequested()
                Dim doc = documenten(i), resultaat = resultaten(i)
                voortgang?.Report($"{i + 1}/{documenten.Count}: {doc} doorboeken…")
                Try
                    Dim f As OctopusFactuur
                    Using conn = Await Ctx.Db.OpenAsync(annuleer)
                        ' The type is part of the WHERE clause, so an invoice and a credit note
                        ' with the same id are never confused; a NULL type counts as 1.
                        f = Await Dapper.SqlMapper.QueryFirstOrDefaultAsync(Of OctopusFactuur)(conn, New Dapper.CommandDefinition(KopSql, New With {.id = doc.Id, .soort = doc.Soort}, cancellationToken:=annuleer))
                        ' Lines are read only for a header that exists; LijnSql leaves out lines
                        ' whose amount works out to zero.
                        If f IsNot Nothing Then f.Lijnen = (Await Dapper.SqlMapper.QueryAsync(Of OctopusLijn)(conn, New Dapper.CommandDefinition(LijnSql, New With {.id = doc.Id, .soort = doc.Soort}, cancellationToken:=annuleer))).ToList()
                    End Using
                    ' The colon joins two statements, so Continue For runs only when the invoice
                    ' is not found.
                    If f Is Nothing Then resultaat.Melding = "Niet gevonden in TALTENIX." : Continue For
                    ' A non-empty reason from Controleer skips the document before any PDF is
                    ' fetched or anything is sent.
                    Dim reden = OctopusRegels.Controleer(f, inst)
                    If reden <> "" Then resultaat.Melding = reden : Continue For

                    Dim pdf As Byte() = Nothing
                    ' A failed PDF is logged by exception type only and the booking continues
                    ' without it; a cancellation is not caught here.
                    Try
                        pdf = Await Ctx.FactuurPdfAsync(f.Id.Trim(), doc.Soort)
                    Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                        Ctx.Log.Invoke($"Octopus: PDF van {doc} lukte niet: {ex.GetType().Name}")
                    End Try

                    ' A trial builds the booking with zeros for fiscal year, period, number and
                    ' Octopus relation and no VAT codes, and calls Octopus nowhere.
                    If proef Then
                        Dim voorbeeld = OctopusRegels.MaakBoeking(f, inst, 0, 0, 0, 0, f.RelatieId, Nothing, pdf)
                        resultaat.Inhoud = OctopusRegels.BoekingJson(voorbeeld, True)
                        resultaat.Ok = True : resultaat.Proef = True
                        resultaat.Melding = "Proef: klaargemaakt, niet verstuurd" & If(pdf Is Nothing, " (zonder PDF)", "")
                        Continue For
                    End If

                    Dim bj = OctopusRegels.BoekjaarVoor(Await verbinding.BoekjarenAsync(annuleer), f.Datum.Value)
                    ' This can create the customer in Octopus before the account check below, so a
                    ' document refused later for an unknown account may already have added its
                    ' relation.
                    Dim relatieId = Await RelatieAsync(verbinding, f, annuleer)
                    Dim btwCodes = Await verbinding.BtwCodesAsync(bj.BoekjaarId, annuleer)
                    Dim dagboek = inst.DagboekVoor(f.Soort)
                    ' The number is taken before the account check; when that check skips the
                    ' document, neither Booked nor Vergeet is called for it.
                    Dim volgnummer = Await nummering.VolgendeAsync(bj.BoekjaarId, dagboek, Function() verbinding.LaatsteNummerAsync(bj.BoekjaarId, dagboek, annuleer))
                    Dim b = OctopusRegels.MaakBoeking(f, inst, bj.BoekjaarId, bj.Periode, volgnummer, relatieId, f.RelatieId, btwCodes, pdf)
                    Dim rekeningen = Await verbinding.RekeningenAsync(bj.BoekjaarId, annuleer)
                    ' Distinct names each missing account once: lines on 700000, 700000 and 604000
                    ' with only 700000 known give "Rekening 604000 staat niet in Octopus.".
                    Dim onbekend = b.Lijnen.Select(Function(l) l.Rekening).Where(Function(r) Not rekeningen.Contains(r)).Distinct().ToList()
                    If onbekend.Count > 0 Then resultaat.Melding = $"Rekening {String.Join(", ", onbekend)} staat niet in Octopus." : Continue For

                    ' Inhoud is filled before sending, so the prepared booking is kept even when
                    ' Octopus refuses it.
                    resultaat.Inhoud = OctopusRegels.BoekingJson(b, True)
                    Dim antwoord = Await verbinding.BoekAsync(OctopusRegels.BoekingJson(b, False))
                    ' Any status outside 200 to 299 counts as a refusal, for example 400 or 409.
                    If antwoord.Status < 200 OrElse antwoord.Status > 299 Then
                        ' The number may still be free or taken meanwhile: ask Octopus again next time.
                        nummering.Vergeet(bj.BoekjaarId, dagboek)
                        resultaat.Melding = $"Octopus weigerde de boeking ({antwoord.Status}): {OctopusVerbinding.Kort(antwoord.Body)}"
                    Else
                        ' The accepted number is recorded, so the next document for the same year
                        ' and journal continues after it.
                        nummering.Booked(bj.BoekjaarId, dagboek, volgnummer)
                        resultaat.Ok = True
                        ' The external id is the journal key and number with a space, for example
                        ' "V1 17" for journal V1 and number 17.
                        resultaat.ExternId = $"{dagboek} {volgnummer}"
                        resultaat.Melding = $"Geboekt in Octopus als {dagboek} {volgnummer}" & If(b.Afronding <> 0, $" (afronding {b.Afronding:0.00} op de laatste lijn)", "") & If(pdf Is Nothing, " (zonder PDF)", "")
                    End If
                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                    resultaat.Ok = False
                    resultaat.Melding = Uitleg(ex, annuleer)
                End Try
            Next
            Return resultaten
        End Function

        ''' <summary>
        ''' De aankoopboekingen die sinds <paramref name="vanaf"/> in Octopus gewijzigd of bijgekomen zijn, met de
        ''' leverancier uit de relaties en of er een bestand bij zit. De externe ID is de sleutel van het document in
        ''' Octopus (boekjaar/dagboektype/dagboek/volgnummer), waarmee <see cref="AankoopPdfAsync"/> het bestand vindt.
        ''' </summary>
        Public Overrides Async Function AankopenAsync(vanaf As Date, annuleer As Threading.CancellationToken) As Task(Of List(Of Erp.Boekhouding.PakketAankoop))
            ' Any failure is rethrown as an InvalidOperationException with a readable message, so
            ' the caller never gets a partial list.
            Dim lijst As New List(Of Erp.Boekhouding.PakketAankoop)
            Try
                Dim verbinding As New OctopusVerbinding(Ctx)
                ' GroupBy with First keeps one relation per id, because ToDictionary would throw
                ' on a duplicate key.
                Dim relaties = (Await verbinding.AlleRelatiesAsync(annuleer)).GroupBy(Function(r) r.Id).ToDictionary(Function(g) g.Key, Function(g) g.First())
                ' A fiscal year is read when it has no periods or its last period ends on or after
                ' the start date; with vanaf on 15 March, a year ending the previous 31 December
                ' is skipped.
                For Each bj In (Await verbinding.BoekjarenAsync(annuleer)).Where(Function(b) b.Periodes.Count = 0 OrElse b.Periodes.Max(Function(p) p.tot) >= vanaf.Date)
                    ' Files are fetched once per fiscal year and matched to bookings on year,
                    ' journal type, journal number and sequence number.
                    Dim bestanden = Await verbinding.BoekingsbestandenAsync(bj.Id, vanaf, annuleer)
                    For Each g In Await verbinding.GewijzigdeBoekingenAsync(bj.Id, AankoopDagboektype, vanaf, annuleer)
                        Dim r As OctopusRelatie = Nothing
                        ' A supplier missing from the relations leaves the names empty and
                        ' LeverancierId 0, while LeverancierCode still holds the Octopus relation
                        ' id.
                        relaties.TryGetValue(g.RelatieId, r)
                        ' Without a reference the invoice number falls back to journal and
                        ' sequence, such as "2/45"; an amount of -121.00 gives Incl 121 and a
                        ' credit note.
                        lijst.Add(New Erp.Boekhouding.PakketAankoop With {
                            .ExternId = $"{g.BoekjaarId}/{g.DagboekType}/{g.DagboekNr}/{g.Volgnummer}",
                            .Leverancier = If(r Is Nothing, "", Trim(r.Naam & " " & r.Voornaam)), .LeverancierBtw = If(r?.Btw, ""),
                            .LeverancierCode = g.RelatieId.ToString(), .LeverancierId = If(r?.ExternId, 0),
                            .Factuurnummer = If(g.Referentie <> "", g.Referentie, $"{g.DagboekNr}/{g.Volgnummer}"), .Omschrijving = g.Commentaar,
                            .Datum = g.Documentdatum, .Vervaldatum = g.Vervaldatum, .Incl = Math.Abs(g.Documentbedrag), .IsCreditnota = g.Documentbedrag < 0,
                            .HeeftPdf = bestanden.Any(Function(b) b.BoekjaarId = g.BoekjaarId AndAlso b.DagboekType = g.DagboekType AndAlso b.DagboekNr = g.DagboekNr AndAlso b.Volgnummer = g.Volgnummer)})
                    Next
                Next
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Throw New InvalidOperationException(Uitleg(ex, annuleer), ex)
            End Try
            Return lijst
        End Function

        ''' <summary>
        ''' Het bestand (een PDF eerst) bij een aankoopboeking, uit Octopus FileSync; Nothing als er geen bij zit.
        ''' </summary>
        Public Overrides Async Function AankoopPdfAsync(externId As String, annuleer As Threading.CancellationToken) As Task(Of Byte())
            ' Integer.Parse runs outside the Try, so an empty or non-numeric id throws a plain
            ' FormatException; too few parts fail inside the Try and get wrapped.
            Dim d = If(externId, "").Split("/"c).Select(Function(x) Integer.Parse(x)).ToArray()
            Try
                Dim verbinding As New OctopusVerbinding(Ctx)
                ' Date.MinValue lists every file of that fiscal year, whatever its change date;
                ' files ending in .pdf sort first, and the others keep their order.
                Dim bestanden = (Await verbinding.BoekingsbestandenAsync(d(0), Date.MinValue, annuleer)).
                    Where(Function(b) b.DagboekType = d(1) AndAlso b.DagboekNr = d(2) AndAlso b.Volgnummer = d(3)).
                    OrderBy(Function(b) If(b.Naam.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase), 0, 1)).ToList()
                ' Nothing means the booking has no file at all, not that the download failed.
                If bestanden.Count = 0 Then Return Nothing
                Return Await verbinding.DownloadAsync(d(0), d(1), d(2), d(3), bestanden(0).Naam, annuleer)
            Catch ex As Exception When Not TypeOf ex Is OperationCanceledException OrElse Not annuleer.IsCancellationRequested
                Throw New InvalidOperationException(Uitleg(ex, annuleer), ex)
            End Try
        End Function

        ''' <summary>
        ''' De relatie in Octopus met ons relatie-ID als extern ID; staat ze er nog niet, dan wordt ze aangemaakt.
        ''' </summary>
        Private Shared Async Function RelatieAsync(verbinding As OctopusVerbinding, f As OctopusFactuur, annuleer As Threading.CancellationToken) As Task(Of Integer)
            ' Lookup is by external id, which is our relation id, and the first match wins.
            Dim bestaand = (Await verbinding.RelatiesAsync(annuleer, externId:=f.RelatieId)).FirstOrDefault()
            If bestaand IsNot Nothing Then Return bestaand.Id
            ' The new relation gets our relation id as its external id, so the next invoice for
            ' the same customer finds it; spaces and dots are removed from the VAT number, so "BE
            ' 0123.456.789" becomes "BE0123456789".
            Return Await verbinding.MaakRelatieAsync(OctopusRegels.RelatieJson(f.RelNaam.Trim(), f.RelBtw.Replace(" ", "").Replace(".", "").Trim(), f.RelStraat.Trim(),
                f.RelPostcode.Trim(), f.RelGemeente.Trim(), OctopusRegels.LandIso(f.RelLand), f.RelEmail.Trim(), f.RelatieId), annuleer)
        End Function

    End Class

End Namespace
