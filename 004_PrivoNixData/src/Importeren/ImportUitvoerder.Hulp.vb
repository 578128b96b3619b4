Imports System.Globalization
Imports Dapper
Imports PrivoNix.Documenten
Imports PrivoNix.Importeren
Imports PrivoNix.Relaties

Namespace Importeren

    Partial Public Class ImportUitvoerder

        ' =====================================================================
        '  Keuzelijsten (één keer per ronde)
        ' =====================================================================

        Private Async Function KeuzesAsync(ronde As Ronde) As Task(Of RelatieKeuzelijsten)
            ' The lists are loaded at most once per round: the first caller fills ronde.Keuzes and
            ' every later contact, address or field lookup in the same round reuses that object.
            ' If the service returns Nothing, the next call loads them again.
            If ronde.Keuzes Is Nothing Then ronde.Keuzes = Await _services.Relaties.KeuzelijstenAsync()
            Return ronde.Keuzes
        End Function

        ''' <summary>
        ''' Works the same way as KeuzesAsync, but caches the work-order lists in
        ''' ronde.Werkbonkeuzes.
        ''' </summary>
        Private Async Function WerkbonkeuzesAsync(ronde As Ronde) As Task(Of WerkbonKeuzelijsten)
            If ronde.Werkbonkeuzes Is Nothing Then ronde.Werkbonkeuzes = Await _services.Werkbonnen.KeuzelijstenAsync()
            Return ronde.Werkbonkeuzes
        End Function

        ' =====================================================================
        '  Relaties zoeken
        ' =====================================================================

        ''' <summary>
        ''' Zoekt de relatie met deze waarde in een sleutelveld (id, klantnummer, leveranciersnummer,
        ''' btw, e-mail of naam). Niet gevonden geeft id 0; een waarde die meer dan één relatie
        ''' treft, geeft een fout.
        ''' </summary>
        Private Async Function ZoekRelatieAsync(sleutel As String, waarde As String) As Task(Of (Integer, String))
            ' TreffersAsync returns at most two rows, so two rows is enough to call the value
            ' ambiguous. Unlike ZoekKlantAsync, archived relations count here like any other. For
            ' example, one active and one archived relation with the same e-mail give an error,
            ' not a choice.
            Dim treffers = Await TreffersAsync(sleutel, waarde)
            ' Nothing means the field name itself is unknown. An empty list only means no relation
            ' has that value.
            If treffers Is Nothing Then Return (0, $"'{sleutel}' kan geen sleutel van een relatie zijn.")
            If treffers.Count > 1 Then Return (0, $"Meer dan één relatie met {sleutel} '{waarde.Trim}'.")
            ' Zero hits is not an error here. The caller gets id 0 with an empty message and can
            ' treat the relation as new.
            Return (If(treffers.Count = 1, treffers(0).Id, 0), "")
        End Function

        ''' <summary>
        ''' De klant van een document of rij: op id, klantnummer, btw-nummer, e-mail of naam
        ''' (<paramref name="deel"/> zoals in de koppeling). Een gearchiveerde relatie telt enkel als er
        ''' geen andere is.
        ''' </summary>
        Private Async Function ZoekKlantAsync(deel As String, waarde As String) As Task(Of (Id As Integer, Naam As String, Fout As String))
            ' klantid, klantbtw, klantemail and klantnaam search id, btw, email and naam; klantnummer keeps its name.
            Dim treffers = Await TreffersAsync(If(deel = "klantnummer", deel, deel.Substring(5)), waarde)
            ' An unknown part name also ends here, so it reads as customer not found rather than
            ' as a bad key.
            If treffers Is Nothing OrElse treffers.Count = 0 Then Return (0, "", $"Klant '{waarde.Trim}' niet gevonden.")
            ' Because TreffersAsync sorts non-archived relations first, two active rows in the top
            ' two mean two active customers share the value.
            Dim actief = treffers.Where(Function(t) Not t.Gearchiveerd).ToList()
            If actief.Count > 1 Then Return (0, "", $"Meer dan één klant met '{waarde.Trim}'.")
            ' With exactly one active customer that one wins, whatever archived ones share the
            ' value. With none active, the archived relation with the lowest id is used, and this
            ' gives no error. Example: ids 12 (archived) and 30 (active) give 30; ids 12 and 30
            ' both archived give 12.
            Dim gekozen = If(actief.Count = 1, actief(0), treffers(0))
            Return (gekozen.Id, gekozen.Naam, "")
        End Function

        ''' <summary>Hoogstens twee treffers (genoeg om dubbels te zien), de niet-gearchiveerde eerst; Nothing voor een onbekend veld.</summary>
        Private Async Function TreffersAsync(veld As String, waarde As String) As Task(Of List(Of RelatieTreffer))
            ' A null value is treated as empty, so the lookup runs on an empty string instead of
            ' failing.
            Dim w = If(waarde, "").Trim
            Dim waar As String
            Select Case veld
                Case "id"
                    Dim id As Integer
                    ' NumberStyles.None accepts only plain digits, so "+5", "-5" or "1.000" give
                    ' an empty list. That is reported as not found, not as an error.
                    If Not Integer.TryParse(w, NumberStyles.None, CultureInfo.InvariantCulture, id) Then Return New List(Of RelatieTreffer)
                    ' The id is written back in its plain form, so "007" is sent to the query as
                    ' "7".
                    waar = "id = @w" : w = id.ToString(CultureInfo.InvariantCulture)
                ' The column is trimmed in SQL and the value is trimmed above, so stray spaces on
                ' either side never prevent a match.
                Case "klantnummer" : waar = "LTRIM(RTRIM(ref)) = @w"
                Case "leveranciersnummer" : waar = "LTRIM(RTRIM(ref_supp)) = @w"
                Case "email" : waar = "LTRIM(RTRIM(email)) = @w"
                Case "naam" : waar = "LTRIM(RTRIM(name)) = @w"
                Case "btw"
                    ' Compared without spaces, dots and dashes, as BtwNummer writes it.
                    waar = "REPLACE(REPLACE(REPLACE(UPPER(vat), N' ', N''), N'.', N''), N'-', N'') = @w" : w = BtwNummer(w, "")
                ' Nothing tells callers that this field cannot identify a relation at all.
                ' ZoekRelatieAsync turns that into its own message.
                Case Else : Return Nothing
            End Select
            ' The anonymous object's member is called w, which gives Dapper the @w parameter. The
            ' ORDER BY puts non-archived relations first and then lowest id, and ZoekKlantAsync
            ' relies on that order.
            Using conn = Await _services.Database.OpenAsync()
                Return (Await conn.QueryAsync(Of RelatieTreffer)(
                    $"SELECT TOP (2) id AS Id, ISNULL(name, N'') AS Naam, CAST(ISNULL(archive, 0) AS bit) AS Gearchiveerd FROM TALTENIX.relation WHERE {waar} ORDER BY ISNULL(archive, 0), id",
                    New With {w})).ToList()
            End Using
        End Function

        ' =====================================================================
        '  Velden invullen
        ' =====================================================================

        ''' <summary>
        ''' Vult een veld van de relatie uit de rij: een lege waarde laat het veld ongemoeid (False).
        ''' Keuzes (land, taal, btw-type, -tarief, termijnen) gaan als hun id naar <paramref name="zet"/>,
        ''' ja/nee als True/False; wat niet te lezen is, komt in <paramref name="fouten"/>.
        ''' </summary>
        Private Shared Function VulAan(p As ImportProfiel, r As ImportRecord, f As RelatieFiche, ke As RelatieKeuzelijsten,
                                       fouten As List(Of String), veld As String, zet As Action(Of String)) As Boolean
            ' A blank or whitespace-only cell returns False without calling zet, so an import
            ' never clears a stored relation field.
            Dim w = MappedValue(p, r, veld).Trim
            If w = "" Then Return False
            ' For the choice-list fields, id stays Nothing until a lookup succeeds. The check
            ' after the Select turns that into an error.
            Dim id As Integer? = Nothing
            Select Case veld
                ' Land and TaalVan signal "unknown" with 0. That is mapped to Nothing so the
                ' shared check below reports it.
                Case "land" : id = Land(ke, w) : If id = 0 Then id = Nothing
                Case "taal" : id = TaalVan(ke, w, 0) : If id = 0 Then id = Nothing
                Case "btwtype" : id = Kies(ke.BtwTypes, w)
                Case "termijnklant", "termijnleverancier" : id = Kies(ke.Betalingstermijnen, w, dagen:=True)
                Case "btwtarief"
                    ' An unreadable percentage leaves pct Nothing. Then no code is looked up, and
                    ' the value is reported as unknown.
                    Dim pct = ImportRegels.Getal(w)
                    ' The rate of the relation's own country wins when several countries share it.
                    Dim code = If(pct Is Nothing, Nothing, ke.BtwCodes.Where(Function(b) b.Percentage = CDbl(pct.Value)).
                        OrderBy(Function(b) If(b.Land = f.Land, 0, 1)).FirstOrDefault())
                    ' The rate is stored as the code's Waarde, not as the percentage that was
                    ' read.
                    If code IsNot Nothing Then id = code.Waarde
                Case "klant", "leverancier", "gearchiveerd", "geblokkeerd"
                    ' Yes/no cells are normalised to Boolean text ("True" or "False") before zet
                    ' sees them. Any other text is an error, and zet is not called.
                    Dim jn = ImportRegels.JaNee(w)
                    If jn Is Nothing Then fouten.Add($"'{veld}': '{w}' is geen ja of nee.") : Return False
                    w = jn.Value.ToString()
                Case "soort"
                    ' The kind is only validated here. The original text goes on unchanged to zet,
                    ' which must parse it again.
                    If ImportRegels.RelatieSoort(w) Is Nothing Then fouten.Add($"'{veld}': '{w}' is geen soort (klant, leverancier, beide, onderaannemer).") : Return False
                ' The VAT number is normalised with the country code of the relation's own
                ' country.
                Case "btw" : w = BtwNummer(w, Landcode(ke, f.Land))
                Case "postcode" : w = KalePostcode(w)
                Case Else
                    ' Fields without special handling go straight to zet, with no lookup or
                    ' normalisation.
                    Return ZetWaarde(zet, w, veld, fouten)
            End Select
            ' Only the choice-list fields need an id here. Example: land "Atlantis" makes Land
            ' return 0, so id becomes Nothing, the error "'land': 'Atlantis' is niet gekend." is
            ' added and False is returned. A known country sends its id as text to zet.
            If {"land", "taal", "btwtype", "termijnklant", "termijnleverancier", "btwtarief"}.Contains(veld) Then
                If id Is Nothing Then fouten.Add($"'{veld}': '{w}' is niet gekend.") : Return False
                w = id.Value.ToString(CultureInfo.InvariantCulture)
            End If
            Return ZetWaarde(zet, w, veld, fouten)
        End Function

        Private Shared Function ZetWaarde(zet As Action(Of String), w As String, veld As String, fouten As List(Of String)) As Boolean
            ' Only format, cast and overflow errors thrown by zet become a field message and
            ' False. Any other exception propagates to the caller.
            Try
                zet(w)
                Return True
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                fouten.Add($"'{veld}': '{w}' kan niet gelezen worden.")
                Return False
            End Try
        End Function

        ''' <summary>Zet klant, leverancier, onderaannemer en andere volgens de soort in de rij.</summary>
        Private Shared Sub ZetSoort(f As RelatieFiche, w As String)
            ' .Value throws when the text is not a known kind, so the value must already have
            ' passed a check such as the one VulAan does for "soort".
            Dim s = ImportRegels.RelatieSoort(w).Value
            ' All four flags are overwritten together, so a kind that does not include a role
            ' switches that role off.
            f.IsKlant = s.isKlant : f.IsLeverancier = s.isLeverancier : f.IsOnderaannemer = s.isOnderAannemer : f.IsAndere = s.isOverige
        End Sub

        ''' <summary>Een waarde uit de rij, enkel als ze niet leeg is.</summary>
        Private Shared Sub Lees(p As ImportProfiel, r As ImportRecord, veld As String, zet As Action(Of String))
            ' The value is trimmed, and an empty result skips zet. So a blank cell keeps the
            ' current value, both for a new item's defaults and for a matched item's stored value.
            Dim w = MappedValue(p, r, veld).Trim
            If w <> "" Then zet(w)
        End Sub

        ''' <summary>De taal als id van de keuzelijst (Nederlands, FR, 2, …), anders <paramref name="standaard"/>.</summary>
        Private Shared Function TaalVan(ke As RelatieKeuzelijsten, w As String, standaard As Integer) As Integer
            ' ImportRegels.Taal receives (id, text) pairs from the language list and returns 0
            ' when nothing matches. Callers pass the relation's own language or 0 as the fallback.
            Dim t = ImportRegels.Taal(w, ke.Talen.Select(Function(x) (x.Waarde, x.Tekst)))
            Return If(t <> 0, t, standaard)
        End Function

        ' =====================================================================
        '  Leveringsadressen
        ' =====================================================================

        Private Async Function AdressenAsync(p As ImportProfiel, ronde As Ronde, r As ImportRecord, relatieId As Integer, f As RelatieFiche, schrijven As Boolean) As Task(Of SubUitkomst)
            ' Addresses follow the same flow as contacts: the stored addresses are loaded once per
            ' record, each element is matched, a changed or new address is saved or previewed, and
            ' the result is counted.
            Dim s As New SubUitkomst
            Dim lijst = Elementen(p, r, "adres")
            If lijst.Count = 0 Then Return s

            Dim keuzes = Await KeuzesAsync(ronde)
            Dim bestaande As New List(Of Leveringsadres)
            ' Relation id 0 has no stored addresses, so every address element counts as new.
            If relatieId <> 0 Then bestaande = Await _services.RelatieDetails.LeveringsadressenAsync(relatieId, True)

            For Each el In lijst
                ' Elements without any address value are skipped without a message.
                If Not ronde.Velden.Where(Function(x) x.Groep = "adres").Any(Function(v) MappedValue(p, el, v.Sleutel) <> "") Then Continue For
                ' The name is trimmed here, and empty-name and field-error messages are only
                ' reported for elements that carry at least one address value.
                Dim naam = MappedValue(p, el, "adres.naam").Trim
                Dim fouten = WaardeFouten(p, ronde, el, "adres")
                If naam = "" Then s.Meldingen.Add("Een leveringsadres zonder naam is overgeslagen.") : Continue For
                If fouten.Count > 0 Then s.Meldingen.Add($"Leveringsadres {naam} overgeslagen: {String.Join(" ", fouten)}") : Continue For

                ' Matching on the name, ignoring case.
                Dim match = bestaande.FirstOrDefault(Function(x) String.Equals(x.Naam.Trim, naam, StringComparison.OrdinalIgnoreCase))
                ' A new address starts with the relation's country and language. Mapped columns
                ' may then overwrite them.
                Dim a As New Leveringsadres With {.RelatieId = relatieId, .Naam = naam, .Land = f.Land, .Taal = f.Taal}
                ' The matched address is copied, so the list entry keeps its stored values until a
                ' save succeeds. The copy keeps the stored name, so a name that differs only in
                ' case is not renamed.
                If match IsNot Nothing Then a = New Leveringsadres With {
                    .RelatieId = relatieId, .Volgnr = match.Volgnr, .Naam = match.Naam, .Titel = match.Titel, .Straat = match.Straat, .Extra = match.Extra,
                    .Postcode = match.Postcode, .Gemeente = match.Gemeente, .Land = match.Land, .Afstand = match.Afstand, .Telefoon = match.Telefoon,
                    .Email = match.Email, .Taal = match.Taal, .Opmerking = match.Opmerking, .IsStandaard = match.IsStandaard, .IsActief = match.IsActief,
                    .Geblokkeerd = match.Geblokkeerd, .GewijzigdOp = match.GewijzigdOp}

                ' This key leaves out name, title, distance, language, active and blocked. Those
                ' never count as a change, and, since no mapped column sets them, no import
                ' changes them here.
                Dim oud = $"{a.Straat}|{a.Extra}|{a.Postcode}|{a.Gemeente}|{a.Land}|{a.Telefoon}|{a.Email}|{a.Opmerking}|{a.IsStandaard}"
                Lees(p, el, "adres.straat", Sub(v) a.Straat = v)
                Lees(p, el, "adres.extra", Sub(v) a.Extra = v)
                Lees(p, el, "adres.postcode", Sub(v) a.Postcode = KalePostcode(v))
                Lees(p, el, "adres.gemeente", Sub(v) a.Gemeente = v)
                ' An unknown country keeps the address's current country instead of failing the
                ' element.
                Lees(p, el, "adres.land", Sub(v) a.Land = If(Land(keuzes, v) <> 0, Land(keuzes, v), a.Land))
                Lees(p, el, "adres.telefoon", Sub(v) a.Telefoon = v)
                Lees(p, el, "adres.email", Sub(v) a.Email = v)
                Lees(p, el, "adres.opmerking", Sub(v) a.Opmerking = v)
                ' An unreadable yes/no keeps the current default flag.
                Lees(p, el, "adres.standaard", Sub(v) a.IsStandaard = ImportRegels.JaNee(v).GetValueOrDefault(a.IsStandaard))
                ' A matched address with no change in the compared fields is neither saved nor
                ' counted.
                If match IsNot Nothing AndAlso oud = $"{a.Straat}|{a.Extra}|{a.Postcode}|{a.Gemeente}|{a.Land}|{a.Telefoon}|{a.Email}|{a.Opmerking}|{a.IsStandaard}" Then Continue For

                If schrijven Then
                    ' Documents that already use the address are never rewritten by an import.
                    Dim res = Await _services.RelatieDetails.BewaarLeveringsadresAsync(a, AdresOpDocumenten.Niets)
                    If res.Fout <> "" Then s.Meldingen.Add($"Leveringsadres {naam}: {res.Fout}") : Continue For
                    ' The address was not changed because documents already use it. This is
                    ' reported, not counted, and the list is left as it was.
                    If res.VraagDocumenten Then s.Meldingen.Add($"Leveringsadres {naam} niet bijgewerkt: het staat al op {res.AantalDocumenten} document(en).") : Continue For
                    ' A new address is added with its saved sequence number, so a later element in
                    ' the same record with that name updates it instead of adding a duplicate.
                    If match Is Nothing Then a.Volgnr = res.Volgnr : bestaande.Add(a)
                ElseIf match Is Nothing Then
                    bestaande.Add(a)
                End If

                If match Is Nothing Then s.Nieuw += 1 Else s.Bijgewerkt += 1
            Next
            Return s
        End Function

        ' =====================================================================
        '  Werkbonvelden: een niet-lege waarde uit de rij op de werkbon zetten
        ' =====================================================================

        Private Shared Sub WerkbonDatum(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            ' An unreadable date leaves the work order's date as it was.
            Dim d = ImportRegels.Datum(v)
            If d.HasValue Then bon.Datum = d.Value
        End Sub

        Private Shared Sub WerkbonRef(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.ReferentieKlant = v.Trim
        End Sub

        Private Shared Sub WerkbonOms(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            ' Kept untrimmed, unlike the reference and contact fields.
            bon.Opmerking1 = v
        End Sub

        Private Shared Sub WerkbonOpm(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.Opmerking2 = v
        End Sub

        Private Shared Sub WerkbonInternOpm(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.InterneOpmerking = v
        End Sub

        Private Shared Sub WerkbonOnsref(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.OnzeReferentie = v.Trim
        End Sub

        Private Shared Sub WerkbonContact(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.Contactpersoon = v.Trim
        End Sub

        Private Shared Sub WerkbonMail(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.Email = v.Trim
        End Sub

        Private Shared Sub WerkbonAfspraakvan(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            ' An unreadable time leaves the current appointment start.
            Dim u = ImportRegels.Uur(v)
            If u.HasValue Then bon.AfspraakVan = u
        End Sub

        Private Shared Sub WerkbonAfspraaktot(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            Dim u = ImportRegels.Uur(v)
            If u.HasValue Then bon.AfspraakTot = u
        End Sub

        ''' <summary>De status op naam of nummer; een onbekende status laat de werkbon ongemoeid.</summary>
        Private Shared Sub WerkbonStatus(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String, keuzes As WerkbonKeuzelijsten)
            ' Kies finds the status by name or number. No hit leaves the status unchanged.
            Dim s = Kies(keuzes.Statussen, v)
            If s.HasValue Then bon.Status = s.Value
        End Sub

        ''' <summary>Techniekers op naam of nummer, gescheiden door , of ;. Onbekende namen vallen weg.</summary>
        Private Shared Sub WerkbonTechnieker(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String, keuzes As WerkbonKeuzelijsten)
            Dim ids As New List(Of Integer)
            ' Splitting on both separators with TrimEntries and RemoveEmptyEntries drops blank
            ' parts, so "Jan;;  ,Piet" yields two names.
            For Each deel In v.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
                Dim nr As Integer
                ' The name is tried first, and a number only when no name matched. A name made
                ' only of digits therefore wins over the employee with that id.
                Dim w = keuzes.Werknemers.FirstOrDefault(Function(x) ImportRegels.Normaal(x.Naam) = ImportRegels.Normaal(deel))
                If w Is Nothing AndAlso Integer.TryParse(deel, NumberStyles.Integer, CultureInfo.InvariantCulture, nr) Then w = keuzes.Werknemers.FirstOrDefault(Function(x) x.Id = nr)
                ' Repeats are dropped, so "7;7" or a name and its own id add that employee once.
                If w IsNot Nothing AndAlso Not ids.Contains(w.Id) Then ids.Add(w.Id)
            Next
            ' The list replaces the current employees and is not merged with them. When nothing is
            ' recognised, the existing employees stay.
            If ids.Count > 0 Then bon.Werknemers = ids
        End Sub

        Private Shared Sub WerkbonInaanvraag(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            ' Text that is not yes or no keeps the current request flag.
            bon.InAanvraag = ImportRegels.JaNee(v).GetValueOrDefault(bon.InAanvraag)
        End Sub

        Private Shared Sub WerkbonGepland(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.Gepland = ImportRegels.JaNee(v).GetValueOrDefault(bon.Gepland)
        End Sub

        Private Shared Sub WerkbonExtra1(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            ' The three extra fields are stored trimmed, with no further checks.
            bon.ExtraVeld1 = v.Trim
        End Sub

        Private Shared Sub WerkbonExtra2(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.ExtraVeld2 = v.Trim
        End Sub

        Private Shared Sub WerkbonExtra3(p As ImportProfiel, ronde As Ronde, r As ImportRecord, groep As String, bon As Werkbon, v As String)
            bon.ExtraVeld3 = v.Trim
        End Sub

    End Class

End Namespace
