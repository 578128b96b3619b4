' Matches positive CODA bank movements, oldest first, to open invoices and fills one proposal per
' movement with a certainty level, an explanation and a split of the amount. StelVoor builds
' lookup tables once: structured reference, invoice number, and account number to relation. It
' then tries each matching route in turn and calls Verdeel to spread the amount over the chosen
' invoices. A running total per invoice number of amounts already proposed lowers what later
' movements see as still open, so the order of movements changes the outcome.
Imports System.Text.RegularExpressions
Imports PrivoNix.Documenten

Namespace Documenten

    ''' <summary>Stelt per CODA-verrichting een koppeling voor aan een of meer openstaande facturen (koppelingsassistent).
    ''' Volgorde van zekerheid: (1) gestructureerde mededeling; (2) factuursleutel in de mededeling; (3) rekeningnummer
    ''' van een reeds herkende klant; (4) klantnaam. Een verrichting wordt nooit automatisch geboekt.</summary>
    Public Module CodaKoppeling

        ''' <summary>
        ''' Half-cent tolerance for comparing Double amounts, so 100.004 against 100.00 counts as
        ''' equal.
        ''' </summary>
        Private Const Cent As Double = 0.005

        ''' <summary>Normaliseert een rekeningnummer/IBAN (geen spaties, hoofdletters) voor onderlinge vergelijking.</summary>
        Public Function Normaliseer(iban As String) As String
            ' Keeps only letters and digits and uppercases them, so "be12 3456" becomes
            ' "BE123456"; Nothing gives an empty string.
            Return New String((If(iban, "")).Where(AddressOf Char.IsLetterOrDigit).ToArray()).ToUpperInvariant()
        End Function

        ''' <summary>
        ''' Keys in gedaan mark movements already booked or ignored; those still get a proposal,
        ''' marked AlGedaan. Movements of zero or less get no proposal at all.
        ''' </summary>
        Public Function StelVoor(bewegingen As IEnumerable(Of CodaBeweging), open As IEnumerable(Of OpenFactuur), gedaan As ICollection(Of String)) As List(Of CodaVoorstel)
            Dim lijst = open.ToList()
            ' index op gestructureerde mededeling
            Dim opOgm = lijst.Where(Function(f) f.Ogm <> "").GroupBy(Function(f) f.Ogm).ToDictionary(Function(g) g.Key, Function(g) g.ToList())
            ' Invoice numbers compare case-insensitively; when a number appears twice, only the
            ' first invoice is kept.
            Dim opFactuurnr = lijst.GroupBy(Function(f) f.Nummer, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.First(), StringComparer.OrdinalIgnoreCase)
            ' bekende rekeningnummers van klanten met openstaande facturen
            Dim teBetalen As New Dictionary(Of String, Integer)
            For Each f In lijst
                For Each iban In f.Ibans
                    If iban <> "" AndAlso Not teBetalen.ContainsKey(iban) Then teBetalen(iban) = f.RelatieId
                Next
            Next
            Dim beschikbaar As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            ' Subtracts what earlier movements in this run already assigned to the invoice: open
            ' 500 with 200 proposed earlier leaves 300.
            Dim nogOpen = Function(f As OpenFactuur) f.Open - If(beschikbaar.ContainsKey(f.Nummer), beschikbaar(f.Nummer), 0.0)
            Dim lijstVoorstel As New List(Of CodaVoorstel)
            ' Date order lets earlier payments use up open balances before later ones.
            For Each b In bewegingen.Where(Function(x) x.Bedrag > 0).OrderBy(Function(x) x.Datum)
                Dim v As New CodaVoorstel() With {.Beweging = b}
                lijstVoorstel.Add(v)
                If gedaan.Contains(b.Sleutel) Then
                    v.Zekerheid = CodaZekerheid.AlGedaan : v.Uitleg = "Al geboekt of genegeerd."
                    Continue For
                End If
                Dim gevonden As List(Of OpenFactuur) = Nothing
                Dim bron As String = ""
                If b.Ogm <> "" AndAlso opOgm.TryGetValue(b.Ogm, gevonden) Then
                    bron = "gestructureerde mededeling"
                Else
                    ' TryGetValue may have overwritten gevonden, so it is reset before the
                    ' invoice-number route.
                    gevonden = Nothing
                    ' Takes tokens of optional letters followed by at least five digits and keeps
                    ' only exact invoice numbers; Distinct drops repeats of one invoice.
                    Dim nrs = Regex.Matches(b.Mededeling, "[A-Za-z]*\d{5,}").Cast(Of Match)().Select(Function(m) m.Value).Where(Function(n) opFactuurnr.ContainsKey(n)).Select(Function(n) opFactuurnr(n)).Distinct().ToList()
                    If nrs.Count > 0 Then
                        gevonden = nrs : bron = "factuurnummer in de mededeling"
                    End If
                End If
                If gevonden IsNot Nothing Then
                    v.RelatieId = gevonden(0).RelatieId : v.Klant = gevonden(0).Klant
                    Verdeel(v, gevonden, b.Bedrag, nogOpen)
                    Dim totaal = gevonden.Sum(nogOpen)
                    Dim volledig = Math.Abs(totaal - b.Bedrag) <= Cent
                    ' Only a structured-reference match can be Gegarandeerd, and only if the
                    ' payment does not exceed the open total by more than a cent.
                    v.Zekerheid = If(bron = "gestructureerde mededeling" AndAlso b.Bedrag <= totaal + Cent, CodaZekerheid.Gegarandeerd, CodaZekerheid.Voorstel)
                    ' Open 300 and paid 250 gives "deelbetaling, nog 50.00 open"; paid 320 gives
                    ' "20.00 meer betaald".
                    v.Uitleg = $"Gevonden via {bron}" & If(volledig, "; bedrag klopt.", If(b.Bedrag < totaal, $"; deelbetaling, nog {totaal - b.Bedrag:N2} open.", $"; {b.Bedrag - totaal:N2} meer betaald dan open: nakijken."))
                Else
                    ' (3) gekend bankrekeningnummer -> klant
                    Dim relatieId = 0
                    Dim viaRekening = teBetalen.TryGetValue(Normaliseer(b.TegenRekening), relatieId)
                    If Not viaRekening AndAlso b.TegenNaam <> "" Then
                        ' (4) klantnaam die sterk lijkt op de naam van een klant met openstaande facturen
                        Dim naam = b.TegenNaam.ToUpperInvariant()
                        ' Names match when either contains the other, ignoring case; a relation is
                        ' chosen only if exactly one matches.
                        Dim overeenkomende = lijst.Where(Function(f) f.Klant <> "" AndAlso (naam.Contains(f.Klant.ToUpperInvariant()) OrElse f.Klant.ToUpperInvariant().Contains(naam))).Select(Function(f) f.RelatieId).Distinct().ToList()
                        If overeenkomende.Count = 1 Then relatieId = overeenkomende(0)
                    End If
                    If relatieId <> 0 Then
                        Dim over = lijst.Where(Function(f) f.RelatieId = relatieId AndAlso nogOpen(f) > Cent).OrderBy(Function(f) f.Datum).ToList()
                        v.RelatieId = relatieId : v.Klant = lijst.First(Function(f) f.RelatieId = relatieId).Klant
                        ' Because over is ordered by date, factuur(0) is the oldest invoice with
                        ' exactly this amount.
                        Dim factuur = over.Where(Function(f) Math.Abs(nogOpen(f) - b.Bedrag) <= Cent).ToList()
                        Dim via = If(viaRekening, "rekeningnummer", "naam")
                        If factuur.Count >= 1 Then
                            Verdeel(v, {factuur(0)}, b.Bedrag, nogOpen)
                            v.Zekerheid = CodaZekerheid.Voorstel
                            v.Uitleg = $"Klant herkend via {via}; factuur met exact dit bedrag" & If(factuur.Count > 1, $" (de oudste van {factuur.Count}).", ".")
                        Else
                            ' The combined payment applies only when more than one invoice is open
                            ' and their remaining amounts together equal the payment.
                            If over.Count > 1 AndAlso Math.Abs(over.Sum(nogOpen) - b.Bedrag) <= Cent Then
                                Verdeel(v, over, b.Bedrag, nogOpen)
                                v.Zekerheid = CodaZekerheid.Voorstel
                                v.Uitleg = $"Klant herkend via {via}; betaalt alle {over.Count} open facturen samen."
                            Else
                                v.Uitleg = $"Klant herkend via {via}, maar geen open factuur voor dit bedrag ({over.Count} open). Kies zelf."
                            End If
                        End If
                    Else
                        v.Uitleg = "Geen factuur of klant gevonden. Kies zelf een factuur, of negeer (bv. geen klantenbetaling)."
                    End If
                End If
                ' Adds each assigned amount per invoice number so later movements see the reduced
                ' balance.
                For Each l In v.Facturen
                    beschikbaar(l.Item1) = (If(beschikbaar.ContainsKey(l.Item1), beschikbaar(l.Item1), 0.0) + l.Item3)
                Next
            Next
            Return lijstVoorstel
        End Function

        ''' <summary>
        ''' Fills invoices oldest first, each with the smaller of the remainder and its open amount;
        ''' the last always takes the whole remainder. For 700 over 500 and 300 open this gives 500
        ''' and 200, and for 900 it gives 500 and 400, so any overpayment lands on the last invoice.
        ''' </summary>
        Public Sub Verdeel(v As CodaVoorstel, facturen As IEnumerable(Of OpenFactuur), bedrag As Double, nogOpen As Func(Of OpenFactuur, Double))
            v.Facturen.Clear()
            Dim restant = bedrag
            Dim lijst = facturen.OrderBy(Function(f) f.Datum).ToList()
            For i = 0 To lijst.Count - 1
                Dim f = lijst(i)
                Dim toe = If(i = lijst.Count - 1, restant, Math.Min(restant, Math.Max(0, nogOpen(f))))
                ' Invoices with nothing left open are skipped unless they are the last one.
                If toe <= 0 AndAlso i < lijst.Count - 1 Then Continue For
                toe = Math.Round(toe, 2)
                v.Facturen.Add((f.Nummer, f.Soort, toe))
                restant = Math.Round(restant - toe, 2)
                If restant <= 0 Then Exit For
            Next
        End Sub

    End Module

End Namespace
