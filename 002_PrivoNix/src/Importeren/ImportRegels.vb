Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Importeren


''' <summary>Alle vormentaal en normalisatie voor het importeren van externe data.
''' Tenant-onafhankelijk en zonder I/O — de hele omzetting is testbaar.</summary>
Public NotInheritable Class ImportRegels

    Private Shared ReadOnly Nl As CultureInfo = CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>
    ''' Blocks instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    '--- Tekst normaliseren -------------------------------------------------

    ''' <summary>Een kopnaam tot een vergelijkingsvorm: kleine letters, geen accenten,
    ''' geen leestekens, een CamelCase uit elkaar gehaald en verbindende streepjes en
    ''' punten als spatie — "Vat." en "vat" worden zo hetzelfde.</summary>
    Public Shared Function Normaal(s As String) As String
        ' Word breaks are inserted before lowercasing, because the regex needs the case.
        ' "BTWNummer" becomes "BTW Nummer", and then "btw nummer".
        Dim t = Regex.Replace(If(s, ""), "(?<=[a-z])(?=[A-Z])|(?<=[A-Z])(?=[A-Z][a-z])", " ").
                      Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder()
        For Each c In t.ToLowerInvariant()
            If CharUnicodeInfo.GetUnicodeCategory(c) = UnicodeCategory.NonSpacingMark Then Continue For
            If Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            ElseIf sb.Length > 0 AndAlso sb(sb.Length - 1) <> " "c Then
                sb.Append(" "c)
            End If
        Next
        Return sb.ToString().Trim()
    End Function

    '--- Koppelingen raden --------------------------------------------------

    ''' <summary>Koppel de velden aan bestandskolommen op hun synoniemen: een eerste,
    ''' strenge ronde, en een tweede die de groep ("contactpersoon", "werf", "lijn")
    ''' terughaalt uit de vooraanduiding. De afstemming loopt per groep: een veld hoort
    ''' bij de kolommen van zijn eigen groep, en twee velden delen er nooit een. Een
    ''' groep krijgt een aangepaste paden-lijst uit <paramref name="subpaden"/> wanneer
    ''' het bestand zelf een eigen stamnaam draagt voor zijn kolommen.</summary>
    Public Shared Function Stel(velden As IEnumerable(Of ImportVeld),
                                paden As IList(Of String),
                                Optional subpaden As IDictionary(Of String, IList(Of String)) = Nothing) _
        As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each grp In velden.Select(Function(x) x.Groep).Distinct().ToList()
            Dim bronPaden As IList(Of String) = paden
            Dim eigenPaden As IList(Of String) = Nothing
            ' A group listed in the sub-paths with a Nothing list falls back to the shared paths.
            ' The ungrouped fields always use the shared paths.
            If grp <> "" AndAlso subpaden IsNot Nothing AndAlso subpaden.TryGetValue(grp, eigenPaden) AndAlso
               eigenPaden IsNot Nothing Then bronPaden = eigenPaden
            ' Taken columns are tracked per group only. Two fields of different groups can still
            ' claim the same column.
            Dim genomen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim groepVelden = velden.Where(Function(x) x.Groep = grp).ToList()
            ' Round 1 compares the whole path, with dots as spaces. Round 2 compares only the last
            ' segment. Exact full-path matches therefore claim their columns before looser
            ' last-part matches can take them.
            For ronde = 1 To 2
                For Each v In groepVelden
                    ' Fields matched in round 1 are skipped in round 2. Within a round, the
                    ' earlier field in the list wins a contested column.
                    If res.ContainsKey(v.Sleutel) Then Continue For
                    For Each pad In bronPaden
                        If genomen.Contains(pad) Then Continue For
                        Dim cand = If(ronde = 1, Normaal(pad.Replace("."c, " "c)), Normaal(LaatsteDeel(pad)))
                        Dim zonder = ZonderGroepwoord(cand, grp)
                        If v.Synoniemen.Contains(cand) OrElse
                           (zonder <> cand AndAlso v.Synoniemen.Contains(zonder)) OrElse
                           v.Synoniemen.Contains(cand.Replace(" ", "")) Then
                            res(v.Sleutel) = pad
                            genomen.Add(pad)
                            Exit For
                        End If
                    Next
                Next
            Next
        Next
        Return res
    End Function

    Private Shared Function LaatsteDeel(pad As String) As String
        Dim i = pad.LastIndexOf("."c)
        Return If(i < 0, pad, pad.Substring(i + 1))
    End Function

    ''' <summary>Haal het groepwoord ("contactpersoon", "werf", "lijn", …) vooraan uit een
    ''' kolomnaam: "Contactpersoon Voornaam" hoort bij het veld <c>voornaam</c> van de
    ''' groep <c>contact</c>.</summary>
    Private Shared Function ZonderGroepwoord(n As String, groep As String) As String
        Dim woorden As String()
        Select Case groep
            Case "contact"
                ' Each prefix ends in a space, so only a whole first word is stripped. A bare
                ' "werf" with nothing after it stays as it is.
                woorden = {"contactpersoon ", "contact ", "contacts ", "contactpersonen "}
            Case "adres"
                woorden = {"leveringsadres ", "werf ", "levering ", "delivery ", "adres "}
            Case "lijn"
                woorden = {"lijn ", "regel ", "line ", "item "}
            Case Else
                Return n
        End Select
        For Each w In woorden
            ' Ordinal comparison is enough because the input was already normalised to lowercase
            ' without accents.
            If n.StartsWith(w, StringComparison.Ordinal) Then Return n.Substring(w.Length)
        Next
        Return n
    End Function

    ''' <summary>Kies de lijst waarin een groep ("contactpersoon", "werf", "lijn")
    ''' staat — het laatste deel of de vooraanduiding van een lijnpad volstaat.
    ''' Leeg wanneer geen lijst aangeduid is.</summary>
    Public Shared Function StelLijst(groep As String, lijsten As IEnumerable(Of String)) As String
        Dim woorden As String()
        Select Case groep
            Case "contact"
                woorden = {"contactpersonen", "contactpersoon", "contacten", "contacts",
                           "contact", "personen", "people", "persons"}
            Case "adres"
                woorden = {"leveringsadressen", "leveringsadres", "adressen", "werven",
                           "werfadressen", "addresses", "delivery addresses", "sites",
                           "locaties"}
            Case "lijn"
                woorden = {"lijnen", "regels", "materialen", "materiaal", "artikels",
                           "artikelen", "lines", "items", "products", "producten"}
            Case Else
                Return ""
        End Select
        For Each p In lijsten
            If woorden.Contains(Normaal(LaatsteDeel(p))) OrElse
               woorden.Contains(Normaal(p.Replace("."c, " "c))) Then Return p
        Next
        Return ""
    End Function

    '--- Waarden bouwen -----------------------------------------------------

    ''' <summary>De waarde voor een doelveld: de bronkolom(men), samengevoegd,
    ''' aangevuld met de vaste tekst. Wat niet gevonden raakt laat de waarde vrij.</summary>
    Public Shared Function Waarde(r As ImportRecord, k As ImportKoppeling) As String
        If k Is Nothing Then Return ""
        Dim uitBron As String = ""
        If k.Bron.Trim() <> "" AndAlso r IsNot Nothing Then
            ' The separator is " + " with spaces, so a column name holding a bare "+" stays whole.
            ' Empty column values are dropped, which avoids double spaces.
            Dim delen = k.Bron.Split({" + "}, StringSplitOptions.RemoveEmptyEntries).
                            Select(Function(b) r.Waarde(b.Trim()).Trim()).Where(Function(s) s <> "")
            uitBron = String.Join(" ", delen).Trim()
        End If
        ' The fixed text is used only when every source column came out empty.
        Return If(uitBron <> "", uitBron, (If(k.Vast, "")).Trim())
    End Function

    '--- Waarden lezen & aftoetsen ------------------------------------------

    ''' <summary>Een getal uit een bestandswaarde: mee met de Belgische én de
    ''' Amerikaanse manier van punt, komma en duizendtalsteken.</summary>
    Public Shared Function Getal(s As String) As Decimal?
        ' The percent sign is only stripped, so "21%" reads as 21, not 0.21.
        Dim t = (If(s, "")).Replace("€", "").Replace("%", "").Replace(" ", "").Replace(ChrW(160), "").Trim()
        If t = "" Then Return Nothing
        ' A comma with no dot after it means Belgian notation: dot for thousands, comma for
        ' decimals, so "1.234,56" reads as 1234.56. A dot after the last comma means American.
        If t.Contains(","c) AndAlso t.LastIndexOf("."c) < t.LastIndexOf(","c) Then
            Dim d As Decimal
            Return If(Decimal.TryParse(t, NumberStyles.Number, Nl, d), d, New Decimal?)
        End If
        ' Without a comma, several dots can only be thousands separators, so "1.234.567" becomes
        ' 1234567. A single dot stays a decimal point, so "1.234" reads as 1.234, not 1234.
        If t.Count(Function(c) c = "."c) > 1 Then t = t.Replace(".", "")
        Dim v As Decimal
        Return If(Decimal.TryParse(t, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                  NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or NumberStyles.AllowDecimalPoint Or
                  NumberStyles.AllowThousands Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, v), v, New Decimal?)
    End Function

    ''' <summary>Een datum uit een bestandswaarde, naar de gangbare Belgische en Europese
    ''' schrijfwijzen — en naar "vandaag" of "vandaag + n dagen".</summary>
    Public Shared Function Datum(s As String) As Date?
        Dim t = (If(s, "")).Trim()
        If t = "" Then Return Nothing
        Dim v = Regex.Match(t.ToLowerInvariant(), "^(vandaag|today)\s*(([+-])\s*(\d+))?$")
        If v.Success Then
            Dim ver As Integer = If(v.Groups(4).Success, Integer.Parse(v.Groups(4).Value, CultureInfo.InvariantCulture), 0)
            ' "vandaag + 3" gives today plus three days, and "today - 2" goes two days back.
            Return Date.Today.AddDays(If(v.Groups(3).Value = "-", -ver, ver))
        End If
        Dim d As Date
        ' Slash, dash and dot formats read day first, then month.
        If Date.TryParseExact(t, {"yyyy-MM-dd", "d/M/yyyy", "d-M-yyyy", "d.M.yyyy",
                "d/M/yy", "yyyy/MM/dd", "yyyyMMdd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Dim ts As DateTimeOffset
        If t.Length > 10 AndAlso Char.IsDigit(t(0)) AndAlso t.Contains("T"c) AndAlso
           DateTimeOffset.TryParse(t, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, ts) Then Return ts.LocalDateTime.Date
        Dim dt As Date
        If Date.TryParseExact(t, {"yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "d/M/yyyy H:mm",
                "d/M/yyyy H:mm:ss", "d-M-yyyy H:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return dt.Date
        Return Nothing
    End Function

    ''' <summary>Een uur uit een bestandswaarde.</summary>
    Public Shared Function Uur(s As String) As TimeSpan?
        Dim t = (If(s, "")).Trim().ToLowerInvariant()
        If t = "" Then Return Nothing
        ' Accepts "14:30", "14u30", "14h30", "14.30" and "9u". Trailing ":ss" seconds are accepted
        ' but ignored.
        Dim vorm = Regex.Match(t, "^(\d{1,2})\s*[:hu.]\s*(\d{2})?(\s*(:\d{2}))?$")
        If Not vorm.Success Then vorm = Regex.Match(t, "^(\d{1,2})\s*(u|h)$")
        If vorm.Success Then
            Dim uu = Integer.Parse(vorm.Groups(1).Value, CultureInfo.InvariantCulture)
            Dim mm As Integer = If(vorm.Groups(2).Success AndAlso vorm.Groups(2).Value <> "" AndAlso
                                   Char.IsDigit(vorm.Groups(2).Value(0)),
                                   Integer.Parse(vorm.Groups(2).Value, CultureInfo.InvariantCulture), 0)
            ' Hour 24 is allowed and wraps through Mod, so "24:00" gives 0:00.
            If uu <= 24 AndAlso mm < 60 Then Return New TimeSpan(uu Mod 24, mm, 0)
            Return Nothing
        End If
        Dim ts As DateTimeOffset
        ' The check for "t" runs on the lowered text, but the parse uses the original casing.
        If t.Length > 10 AndAlso t.Contains("t"c) AndAlso
           DateTimeOffset.TryParse((If(s, "")).Trim(), CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, ts) Then
            Return New TimeSpan(ts.LocalDateTime.Hour, ts.LocalDateTime.Minute, 0)
        End If
        Dim dt As Date
        If Date.TryParseExact((If(s, "")).Trim(), {"yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss",
                "d/M/yyyy H:mm", "d/M/yyyy H:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then Return New TimeSpan(dt.Hour, dt.Minute, 0)
        Return Nothing
    End Function

    ''' <summary>Een ja-of-neevraag uit een bestandswaarde.</summary>
    Public Shared Function JaNee(s As String) As Boolean?
        Select Case (If(s, "")).Trim().ToLowerInvariant()
            ' "x" covers a ticked cell, and "-1" is the Visual Basic value of True. Anything
            ' unlisted, including empty, is Nothing.
            Case "ja", "j", "yes", "y", "x", "1", "true", "waar", "oui", "-1", "on", "aan" : Return True
            Case "nee", "n", "no", "0", "false", "onwaar", "non", "off", "uit" : Return False
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>De reden waarom een waarde niet tot zijn soort leest — of leeg wanneer
    ''' dat gaat. De voorvertoning gebruikt hem om een foute waarde aan te wijzen eer
    ''' ze ingelezen wordt.</summary>
    Public Shared Function WaardeFout(v As ImportVeld, w As String) As String
        ' Blank values and unknown kinds never count as an error here.
        If String.IsNullOrWhiteSpace(w) Then Return ""
        Select Case v.Soort
            Case "getal" : If Getal(w).HasValue Then Return ""
            Case "datum" : If Datum(w).HasValue Then Return ""
            Case "uur" : If Uur(w).HasValue Then Return ""
            Case "janee" : If JaNee(w).HasValue Then Return ""
            Case Else : Return ""
        End Select
        Return $"'{v.Label}': '{w}' is geen {If(v.Soort = "janee", "ja of nee", v.Soort)}."
    End Function

    '--- Relatiesoorten en talen lezen --------------------------------------

    ''' <summary>Een <c>isKlant</c>, <c>isLeverancier</c>, <c>isOnderAannemer</c>,
    ''' <c>isOverige</c>-stel uit een bestandswaarde: mee met taal, gemengd of
    ''' losstaand. Wat niets herkent, laat de soorten vrij.</summary>
    Public Shared Function RelatieSoort(s As String) _
        As (isKlant As Boolean, isLeverancier As Boolean,
            isOnderAannemer As Boolean, isOverige As Boolean)?
        Dim t = Normaal(s)
        If t = "" Then Return Nothing
        ' Matching is by substring on the normalised text. "klanten" counts as customer, and one
        ' value can set several kinds.
        Dim klant = {"klant", "customer", "client", "debiteur", "afnemer"}.Any(Function(w) t.Contains(w))
        Dim leverancier = {"leverancier", "supplier", "fournisseur", "crediteur",
                           "vendor"}.Any(Function(w) t.Contains(w))
        ' Hyphens become spaces in Normaal, so "sous-traitant" has to be listed as "sous
        ' traitant".
        Dim onderAannemer = {"onderaannemer", "subcontractor", "sous traitant",
                             "onderaanneming"}.Any(Function(w) t.Contains(w))
        ' "beide" sets customer and supplier, never subcontractor.
        Dim beide = {"beide", "both", "allebei", "les deux"}.Any(Function(w) t.Contains(w))
        Dim overige = {"andere", "other", "autre", "overige"}.Any(Function(w) t.Contains(w))
        If beide Then
            klant = True
            leverancier = True
        End If
        If Not klant AndAlso Not leverancier AndAlso Not onderAannemer AndAlso Not overige Then Return Nothing
        Return (klant, leverancier, onderAannemer, overige)
    End Function

    ''' <summary>De eigen Id van een taal uit een bestandswaarde: een Id, een taalnaam
    ''' (Nederlands, German, …) of een landcode. Wat niets herkent is 0.
    ''' <paramref name="talen"/> voorziet de eigen Id en de naam van een taal.</summary>
    Public Shared Function Taal(s As String, talen As IEnumerable(Of (Id As Integer, Naam As String))) As Integer
        Dim t = Normaal(s)
        If t = "" Then Return 0
        Dim nr As Integer
        ' A number counts only when it is an Id in the list, otherwise the result is 0. Normaal
        ' strips a minus sign, so "-2" is read as 2.
        If Integer.TryParse(t, nr) Then Return If(talen.Any(Function(x) x.Id = nr), nr, 0)
        Dim code = If(t.Length >= 2, t.Substring(0, 2), t)
        Dim taalNaam As String
        Select Case code
            ' "dutch" maps to Nederlands, while "duits" and other "du…" values map to Duits.
            Case "nl", "du", "ne" : taalNaam = If(t.StartsWith("du") AndAlso Not t.StartsWith("dutch"), "duits", "nederlands")
            Case "fr" : taalNaam = "frans"
            Case "en" : taalNaam = "engels"
            Case "de", "ge" : taalNaam = "duits"
            Case "vl" : taalNaam = "nederlands"
            Case Else : taalNaam = ""
        End Select
        ' An exact language name wins over the two-letter code guess. Id 0 marks "not found", so a
        ' language whose Id is 0 is never returned by name.
        Dim genoemd = talen.FirstOrDefault(Function(x) Normaal(x.Naam) = t)
        If genoemd.Id <> 0 Then Return genoemd.Id
        If taalNaam <> "" Then
            Dim bekend = talen.FirstOrDefault(Function(x) Normaal(x.Naam) = taalNaam)
            If bekend.Id <> 0 Then Return bekend.Id
        End If
        Return 0
    End Function

    '--- Het profiel aftoetsen ----------------------------------------------

    ''' <summary>Wat het profiel nog mist om ingelezen te kunnen worden — leeg wanneer
    ''' het in orde is. <paramref name="velden"/> kent de sleutelbaarheid.</summary>
    Public Shared Function Controle(p As ImportProfiel, velden As IList(Of ImportVeld)) As String
        Dim fouten As New List(Of String)()
        If String.IsNullOrWhiteSpace(p.Naam) Then fouten.Add("Geef het profiel een naam.")
        If p.Doel <> "relatie" AndAlso p.Doel <> "werkbon" AndAlso p.Doel <> "eigen" Then fouten.Add("Kies wat de rijen worden.")
        If p.Doel = "eigen" AndAlso String.IsNullOrWhiteSpace(p.EigenTabel) Then fouten.Add("Kies de eigen tabel.")
        ' An unknown mode is silently reset before the key check, so that check sees "beide".
        If Not ImportModus.Alle.Any(Function(m) m.Item1 = p.Modus) Then p.Modus = "beide"
        ' Mappings are dropped when they are null, point to an unknown field, or have neither
        ' source nor fixed text. The rest are rebuilt trimmed, and the key check below reads this
        ' cleaned list.
        p.Koppelingen = p.Koppelingen.Where(
            Function(k) k IsNot Nothing AndAlso
                        velden.Any(Function(v) v.Sleutel.Equals(k.Doel, StringComparison.OrdinalIgnoreCase)) AndAlso
                        ((If(k.Bron, "")).Trim() <> "" OrElse (If(k.Vast, "")).Trim() <> "")).
            Select(Function(k) New ImportKoppeling With {.Doel = k.Doel, .Bron = (If(k.Bron, "")).Trim(),
                                                     .Vast = (If(k.Vast, "")).Trim()}).ToList()
        If p.Sleutel <> "" Then
            Dim veld = velden.FirstOrDefault(Function(v) v.Sleutel.Equals(p.Sleutel, StringComparison.OrdinalIgnoreCase))
            If veld Is Nothing OrElse Not veld.KanSleutel Then
                fouten.Add("Dit veld kan geen sleutel zijn.")
            ElseIf (If(p.Koppeling(p.Sleutel)?.Bron, "")) = "" Then
                fouten.Add($"De sleutel '{veld.Label}' moet uit het bestand komen: kies er een bron voor.")
            End If
        ElseIf p.Modus <> "toevoegen" Then
            fouten.Add("Kies een sleutel om bestaande rijen te vinden, of kies 'Enkel nieuwe toevoegen'.")
        End If
        Select Case p.Doel
            Case "relatie"
                If p.Modus <> "bijwerken" AndAlso Not p.Gekoppeld("naam") Then fouten.Add("Kies een bron voor de naam: een nieuwe relatie heeft een naam nodig.")
            Case "werkbon"
                Dim opKlant = {"klantnummer", "klantbtw", "klantemail", "klantid", "klantnaam"}.Any(Function(x) p.Gekoppeld(x))
                ' Updating by "nummer" finds the existing row without the customer, so no customer
                ' lookup is required then.
                If Not opKlant AndAlso (p.Modus <> "bijwerken" OrElse p.Sleutel <> "nummer") Then fouten.Add("Kies hoe de klant gevonden wordt: klantnummer, btw-nummer, e-mail, TALTENIX-id of naam.")
                If p.Sleutel = "referentie" AndAlso Not opKlant Then
                    fouten.Add("Met 'Uw referentie' als sleutel moet ook de klant uit het bestand komen.")
                End If
        End Select
        ' Clamped to 1–1440, which is one minute up to one day (24 × 60).
        If p.ElkeMinuten < 1 Then p.ElkeMinuten = 1
        If p.ElkeMinuten > 1440 Then p.ElkeMinuten = 1440
        If String.IsNullOrWhiteSpace(p.Patroon) Then p.Patroon = "*.*"
        If p.Actief AndAlso String.IsNullOrWhiteSpace(p.Map) Then fouten.Add("Geef de map om vanzelf in te lezen, of zet 'Vanzelf inlezen' uit.")
        ' Distinct keeps a repeated message from showing twice.
        Return String.Join(" ", fouten.Distinct())
    End Function

End Class

End Namespace
