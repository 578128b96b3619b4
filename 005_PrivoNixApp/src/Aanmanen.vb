' Runs automatic payment reminders. Opdracht loads the settings and checks whether a run is due,
' then calls VoerUitAsync. VoerUitAsync first books certain bank payments, then selects customers
' through AanmaningRegels.Selectie. For each customer it builds a mail with MaakMailAsync,
' optionally attaches invoice PDFs from BijlagenAsync, sends it through Mailprogramma and marks
' the invoices as reminded. A shared Run object collects every outcome, which feeds the log file
' and a summary report mail. A trial run (proef) only records who would receive a mail, and a test
' address redirects every mail without marking anything.
Imports System.Text
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten

Public Module Aanmanen

    ''' <summary>
    ''' BijlagenAsync returns no PDFs at all when a customer has more than this many invoices; it
    ''' does not attach the first ten.
    ''' </summary>
    Public Const MaxBijlagen As Integer = 10
    ''' <summary>
    ''' Resolves to PrivoNix\aanmaningen.log under the user's application data folder; Schrijf
    ''' creates the folder if needed and appends to the file.
    ''' </summary>
    Public ReadOnly Property Logbestand As String =
        IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "PrivoNix", "aanmaningen.log")

    ''' <summary>
    ''' Language 2 is French, 3 English and 4 German; any other value falls back to Dutch. Reports
    ''' and log lines pass 1, so they always show the Dutch name.
    ''' </summary>
    Public Function NiveauNaam(niveau As Integer, taal As Integer) As String
        Dim nl = {"Betalingsherinnering", "Tweede aanmaning", "Derde aanmaning", "Ingebrekestelling",
            "Laatste ingebrekestelling"}
        Dim fr = {"Rappel de paiement", "Deuxième rappel", "Troisième rappel", "Mise en demeure",
            "Dernière mise en demeure"}
        Dim en = {"Payment reminder", "Second reminder", "Third reminder", "Formal notice",
            "Final notice"}
        Dim de = {"Zahlungserinnerung", "Zweite Mahnung", "Dritte Mahnung", "Inverzugsetzung",
            "Letzte Inverzugsetzung"}
        ' Clamps the level into the five names: level 3 gives index 2 ("Derde aanmaning"), while
        ' level 0 or below gives the first name and 7 gives the last.
        Dim index = Math.Max(0, Math.Min(4, niveau - 1))
        Select Case taal
            Case 4 : Return de(index)
            Case 3 : Return en(index)
            Case 2 : Return fr(index)
            Case Else : Return nl(index)
        End Select
    End Function

    ''' <summary>
    ''' Simple yearly interest, prorated by days late and rounded to cents. Example: 1000 open, 30
    ''' days late, 8% gives 30/365*8/100*1000 = 6.575…, which rounds to 6.58. A zero or negative
    ''' open amount, such as a credit note, yields 0 instead of negative interest.
    ''' </summary>
    Private Function Intrest(f As AanmaningFactuur, pct As Double) As Double
        If f.Open <= 0 Then Return 0
        Return Math.Round(f.DagenTeLaat / 365 * pct / 100 * f.Open, 2)
    End Function

    ''' <summary>
    ''' Uses the same language codes as NiveauNaam. The five headers must stay in the same order as
    ''' the five cells FactuurTabel writes for each row.
    ''' </summary>
    Private Function TabelWoorden(taal As Integer) As (Kop As String(), Intrest As String, CreditNota As String, Totaal As String)
        Select Case taal
            Case 2 : Return ({"Facture", "Date", "Échéance", "Jours de retard", "Montant"}, "Intérêts", " (note de crédit)", "Total à payer")
            Case 3 : Return ({"Invoice", "Date", "Due date", "Days overdue", "Amount"}, "Interest", " (credit note)", "Total to pay")
            Case 4 : Return ({"Rechnung", "Datum", "Fällig am", "Tage überfällig", "Betrag"}, "Zinsen", " (Gutschrift)", "Zu zahlender Gesamtbetrag")
            Case Else : Return ({"Factuur", "Datum", "Vervaldag", "Dagen te laat", "Bedrag"}, "Intrest", " (creditnota)", "Totaal te betalen")
        End Select
    End Function

    ''' <summary>
    ''' Builds the invoice table as HTML with inline styles only, so it survives being pasted into a
    ''' mail body. The interest column appears only when the percentage is positive.
    ''' </summary>
    Private Function FactuurTabel(k As AanmaningKlant, intrestPct As Double) As String
        Dim w = TabelWoorden(k.Taal)
        Dim h = w.Kop
        Dim b As New StringBuilder
        b.Append("<table style=""border-collapse:collapse;font-family:Calibri,Arial,sans-serif;font-size:11pt"">")
        b.Append("<tr>")
        For Each kop In h
            b.Append($"<th style=""text-align:left;padding:4px 12px 4px 0;border-bottom:1px solid #999"">{kop}</th>")
        Next
        If intrestPct > 0 Then b.Append($"<th style=""text-align:left;padding:4px 12px 4px 0;border-bottom:1px solid #999"">{w.Intrest}</th>")
        b.Append("</tr>")
        For Each f In k.Facturen
            b.Append("<tr>")
            ' The invoice number is HTML-encoded because it is free data; credit notes get a
            ' localized suffix after their number.
            b.Append($"<td style=""padding:3px 12px 3px 0"">{Net.WebUtility.HtmlEncode(f.Nummer)}{If(f.Soort = FactuurSoort.CreditNota, w.CreditNota, "")}</td>")
            b.Append($"<td style=""padding:3px 12px 3px 0"">{f.Datum:dd/MM/yyyy}</td>")
            b.Append($"<td style=""padding:3px 12px 3px 0"">{f.Vervaldag:dd/MM/yyyy}</td>")
            b.Append($"<td style=""padding:3px 12px 3px 0;text-align:right"">{f.DagenTeLaat}</td>")
            b.Append($"<td style=""padding:3px 12px 3px 0;text-align:right"">{Fmt.Prijs(f.Open)}</td>")
            If intrestPct > 0 Then
                b.Append($"<td style=""padding:3px 12px 3px 0;text-align:right"">{Fmt.Prijs(Intrest(f, intrestPct))}</td>")
            End If
            b.Append("</tr>")
        Next
        ' Same sum as in MaakMailAsync; both must change together or the table total and @TOTAL
        ' will disagree.
        Dim totaal = k.Totaal + If(intrestPct > 0, k.Facturen.Sum(Function(f) Intrest(f, intrestPct)), 0)
        ' The label spans 5 columns with interest or 4 without, so the amount always lands under
        ' the last column.
        b.Append($"<tr><td colspan=""{If(intrestPct > 0, 5, 4)}"" style=""padding:6px 12px 3px 0;font-weight:bold;border-top:1px solid #999"">{w.Totaal}</td>")
        b.Append($"<td style=""padding:6px 12px 3px 0;text-align:right;font-weight:bold;border-top:1px solid #999"">{Fmt.Prijs(totaal)}</td></tr>")
        b.Append("</table>")
        Return b.ToString()
    End Function

    Private Function Standaardtekst(taal As Integer, niveau As Integer) As String
        If taal = 2 Then
            ' French varies the tone by level: 1 or lower, 2, and 3 or higher. English and German
            ' use one text regardless of level.
            Dim kern As String = If(niveau <= 1,
                "<p>Sauf erreur de notre part, les factures ci-dessous restent impayées à ce jour." &
                " Nous vous prions de bien vouloir régler le montant dans les meilleurs délais.</p>",
                If(niveau = 2,
                "<p>Malgré notre rappel précédent, les factures ci-dessous restent impayées." &
                " Nous vous demandons de régler ce montant dans les 8 jours.</p>",
                "<p>Malgré nos rappels, les factures ci-dessous restent impayées." &
                " Sans paiement dans les 8 jours, nous serons contraints de prendre d'autres mesures.</p>"))
            Return "<p>Madame, Monsieur,</p>" & kern & "<p>@FACTUREN</p>" &
                   "<p>Si votre paiement a croisé ce message, veuillez ne pas en tenir compte.</p>" &
                   "<p>Bien cordialement,</p>"
        ElseIf taal = 3 Then
            Return "<p>Dear @CONTACTNAME,</p>" &
                   "<p>According to our records the invoices below are still unpaid. " &
                   "Please arrange payment as soon as possible.</p><p>@FACTUREN</p>" &
                   "<p>If you have already paid, please disregard this message.</p>" &
                   "<p>Kind regards,</p>"
        ElseIf taal = 4 Then
            Return "<p>Sehr geehrte Damen und Herren,</p>" &
                   "<p>laut unserer Buchhaltung sind die unten aufgeführten Rechnungen noch nicht bezahlt. " &
                   "Bitte überweisen Sie den offenen Betrag so bald wie möglich.</p><p>@FACTUREN</p>" &
                   "<p>Sollte sich Ihre Zahlung mit diesem Schreiben überschnitten haben, " &
                   "betrachten Sie es bitte als gegenstandslos.</p>" &
                   "<p>Mit freundlichen Grüßen</p>"
        Else
            ' Dutch follows the same three-way split by level as French.
            Dim kern As String = If(niveau <= 1,
                "<p>Bij nazicht van onze boekhouding stellen we vast dat onderstaande facturen nog niet betaald zijn. " &
                "Mogen we u vragen het openstaande bedrag zo snel mogelijk over te maken?</p>",
                If(niveau = 2,
                "<p>Ondanks onze vorige herinnering zijn onderstaande facturen nog niet betaald. " &
                "We vragen u het bedrag binnen 8 dagen te betalen.</p>",
                "<p>Ondanks onze herhaalde herinneringen zijn onderstaande facturen nog altijd niet betaald. " &
                "Zonder betaling binnen 8 dagen zijn we genoodzaakt verdere stappen te zetten.</p>"))
            Return "<p>Beste @CONTACTNAME,</p>" & kern & "<p>@FACTUREN</p>" &
                   "<p>Is uw betaling intussen onderweg, dan mag u dit bericht als onbestaande beschouwen.</p>" &
                   "<p>Met vriendelijke groeten,</p>"
        End If
    End Function

    ''' <summary>
    ''' Only non-zero counts are added. Example: 3 sent, 0 manual and 1 failed gives "…: 3
    ''' verstuurd, 1 mislukt".
    ''' </summary>
    Private Function RapportOnderwerp(r As Run) As String
        Return $"Aanmaningen {Date.Today:dd/MM/yyyy}: {r.Verstuurd.Count} verstuurd" &
               If(r.Manueel.Count > 0, $", {r.Manueel.Count} manueel op te volgen", "") &
               If(r.Mislukt.Count > 0, $", {r.Mislukt.Count} mislukt", "") &
               If(r.TestAdres <> "", " (test)", "")
    End Function

    ''' <summary>
    ''' Builds the Dutch summary mail. Bank bookings, postponed customers and test mode are noted
    ''' first, followed by the manual, failed and sent sections in that order.
    ''' </summary>
    Private Function RapportHtml(r As Run) As String
        Dim b As New StringBuilder
        b.Append("<div style=""font-family:Calibri,Arial,sans-serif;font-size:11pt"">")
        If r.BankGeboekt > 0 Then
            b.Append($"<p>Vooraf {r.BankGeboekt} betaling(en) uit de bankafschriften geboekt" &
                     $" ({Fmt.Prijs(r.BankBedrag)}): die klanten kregen geen aanmaning meer.</p>")
        End If
        If r.Later > 0 Then
            b.Append($"<p>Nog {r.Later} klant(en) klaar om aan te manen: die volgen bij de volgende" &
                     $" run (maximum per run).</p>")
        End If
        If r.TestAdres <> "" Then
            b.Append($"<p><b>Testmodus:</b> alle aanmaningen gingen naar {Net.WebUtility.HtmlEncode(r.TestAdres)};" &
                     " de facturen zijn niet als aangemaand gemarkeerd.</p>")
        End If
        ' Captures the shared builder. The list is materialized once so it can be counted, and an
        ' empty list adds no heading or table at all.
        Dim rijen =
            Sub(titel As String, lijst As IEnumerable(Of (AanmaningKlant, String)), kop As String)
                Dim rij = lijst.ToList
                If rij.Count = 0 Then Return
                b.Append($"<h3 style=""margin:14px 0 4px"">{titel} ({rij.Count})</h3>" &
                         $"<table style=""border-collapse:collapse"">")
                b.Append($"<tr><th style=""text-align:left;padding:3px 14px 3px 0;border-bottom:1px solid #999"">Klant</th>" &
                         $"<th style=""text-align:left;padding:3px 14px 3px 0;border-bottom:1px solid #999"">Aanmaning</th>" &
                         $"<th style=""text-align:right;padding:3px 14px 3px 0;border-bottom:1px solid #999"">Open</th>" &
                         $"<th style=""text-align:left;padding:3px 14px 3px 0;border-bottom:1px solid #999"">{kop}</th></tr>")
                For Each regel As (AanmaningKlant, String) In rij
                    Dim k = regel.Item1, uitkomst = regel.Item2
                    b.Append($"<tr><td style=""padding:2px 14px 2px 0"">{Net.WebUtility.HtmlEncode(k.Klant)}</td>" &
                             $"<td style=""padding:2px 14px 2px 0"">{Net.WebUtility.HtmlEncode(NiveauNaam(k.VolgendNiveau, 1))}</td>" &
                             $"<td style=""padding:2px 14px 2px 0;text-align:right"">{Fmt.Prijs(k.Totaal)}</td>" &
                             $"<td style=""padding:2px 14px 2px 0"">{Net.WebUtility.HtmlEncode(uitkomst)}</td></tr>")
                Next
                b.Append("</table>")
            End Sub
        rijen("Manueel op te volgen", r.Manueel, "Waarom")
        rijen("Niet gelukt", r.Mislukt, "Fout")
        rijen("Verstuurd", r.Verstuurd, "Naar")
        b.Append("<p style=""color:#777"">Automatisch verstuurd door PRIVONIX." &
                   " Instellingen: Verkoop › Facturen › Aanmaningen › Automatisch…</p></div>")
        Return b.ToString()
    End Function

    ''' <summary>
    ''' Starts with one summary line. Only trial runs add a line per would-be mail, since real runs
    ''' already logged each send or failure as it happened. Manual follow-ups are listed in both
    ''' modes.
    ''' </summary>
    Private Function Logregels(r As Run) As IEnumerable(Of String)
        Return (New String() {If(r.Proef, "PROEF: zou ", "Klaar: ") &
            $"{r.Verstuurd.Count} aanmaning(en) versturen" &
            If(r.Mislukt.Count > 0, $", {r.Mislukt.Count} mislukt", "") &
            If(r.Later > 0, $", {r.Later} bij een volgende run", "") &
            If(r.TestAdres <> "", $" (testadres {r.TestAdres})", "")}).
            Concat(If(r.Proef,
            r.Verstuurd.Select(Function(x) $"  zou → {x.Item1.Klant}: {NiveauNaam(x.Item1.VolgendNiveau, 1)}, {Fmt.Prijs(x.Item1.Totaal)}, {x.Item1.Facturen.Count} facturen → {x.Item2}"),
            Enumerable.Empty(Of String)())).
            Concat(r.Manueel.Select(Function(x) $"  manueel {x.Item1.Klant}: {x.Item2}"))
    End Function

    ''' <summary>
    ''' Every line gets a minute-precision timestamp. Any exception is swallowed, so a logging
    ''' problem never aborts a run.
    ''' </summary>
    Private Sub Schrijf(regels As IEnumerable(Of String))
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Logbestand))
            IO.File.AppendAllLines(Logbestand, regels.Select(Function(r) $"{Date.Now:yyyy-MM-dd HH:mm} {r}"))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing was due or every mail went out, and 1 on an exception or at least one
    ''' failed mail. Empty server or database arguments keep the loaded settings.
    ''' </summary>
    Public Function Opdracht(server As String, database As String, altijd As Boolean, proef As Boolean) As Integer
        Try
            Instellingen.Laad()
            If server <> "" Then Instellingen.Huidig.Server = server
            If database <> "" Then Instellingen.Huidig.Database = database
            Dim d As New Diensten(Instellingen.Huidig),
                start = Date.Now
            ' Waits synchronously, so an exception surfaces unwrapped and reaches the Catch below.
            Dim i = d.Aanmaningen.AutomatischAsync().GetAwaiter().GetResult
            ' A trial run proceeds even when automation is switched off.
            If Not i.Aan AndAlso Not proef Then Return 0
            ' With altijd set, the AanmaningRegels.Nodig schedule check is skipped.
            If Not altijd AndAlso Not AanmaningRegels.Nodig(i, start) Then Return 0
            Schrijf({$"{Instellingen.Huidig.Database}: automatische aanmaningen" & If(proef, " (proef)", "")})

            Dim r = VoerUitAsync(d, i, proef).GetAwaiter().GetResult

            ' Start is captured before the run. Only real runs record it as the execution time;
            ' trial runs record nothing.
            If Not proef Then d.Aanmaningen.AutomatischUitgevoerdAsync(start).GetAwaiter().GetResult
            Return If(r.Mislukt.Count = 0, 0, 1)
        Catch x As Exception
            Schrijf({"FOUT: " & x.Message})
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Outcome of one run. Each list pairs a customer with a string whose meaning depends on the
    ''' list. Later counts customers that were ready but held back by the per-run maximum.
    ''' </summary>
    Public Class Run
        Public Property Proef As Boolean
        Public Property TestAdres As String = ""
        Public Property Verstuurd As New List(Of (AanmaningKlant, String))
        Public Property Mislukt As New List(Of (AanmaningKlant, String))
        Public Property Manueel As New List(Of (AanmaningKlant, String))
        Public Property Later As Integer
        Public Property BankGeboekt As Integer
        Public Property BankBedrag As Double
    End Class

    ''' <summary>
    ''' The order is fixed: settings, bank bookings (real runs only), the fresh customer list, the
    ''' selection, then one send per customer. The voortgang callback receives the number handled so
    ''' far, the total, the customer name and the step text.
    ''' </summary>
    Public Async Function VoerUitAsync(d As Diensten, i As AanmaningAutomatisch, proef As Boolean,
                                       Optional voortgang As Action(Of Integer, Integer, String, String) = Nothing) As Task(Of Run)
        Dim aanmaningInstellingen As AanmaningInstellingen = Await d.Aanmaningen.InstellingenAsync
        Dim bank As (Geboekt As Integer, Bedrag As Double, Mislukt As List(Of String)) = (0, 0, New List(Of String))
        If Not proef Then
            voortgang?.Invoke(0, 1, "Bankafschriften", "zekere betalingen boeken")
            Try
                ' A failure here is only logged. The run continues with zero bookings.
                bank = Await Bankafschriften.BoekZekereAsync(d)
                If bank.Geboekt > 0 OrElse bank.Mislukt.Count > 0 Then Schrijf({$"Bank: {bank.Geboekt} betaling(en) geboekt ({Fmt.Prijs(bank.Bedrag)})" & If(bank.Mislukt.Count > 0, "; niet gelukt: " & String.Join("; ", bank.Mislukt), "")})
            Catch x As Exception
                Schrijf({"Bank: inlezen lukte niet: " & x.Message})
            End Try
        End If
        ' Fetched after the bank booking, which matches the report saying that customers paid by
        ' those bookings got no reminder.
        Dim klanten As List(Of AanmaningKlant) = Await d.Aanmaningen.LijstAsync
        Dim selectie = AanmaningRegels.Selectie(klanten, i)
        Dim testadres = i.TestAdres.Trim
        Dim uitvoering As New Run With {.Proef = proef, .TestAdres = testadres,
                                    .Manueel = selectie.Manueel, .Later = selectie.Later,
                                    .BankGeboekt = bank.Geboekt, .BankBedrag = bank.Bedrag}
        If Not proef Then Schrijf({$"{selectie.Selectie.Count} te versturen" & If(selectie.Later > 0, $", {selectie.Later} bij een volgende run", "") &
            If(testadres <> "", $" (testadres {testadres})", "")})
        For Each k In selectie.Selectie
            Dim aan = If(testadres <> "", testadres, k.Email)
            ' Trial mode records the intended recipient and skips building, sending and marking.
            If proef Then
                uitvoering.Verstuurd.Add((k, aan))
                Continue For
            End If
            ' Fixed before the awaits, so every step of this customer reports the same position.
            Dim vooruitgang = uitvoering.Verstuurd.Count + uitvoering.Mislukt.Count
            Dim stap As Action(Of String) = Sub(t) voortgang?.Invoke(vooruitgang, selectie.Selectie.Count, k.Klant, t)
            stap("mail opmaken")
            Try
                Dim mail = Await MaakMailAsync(d, aanmaningInstellingen, k)
                ' Redirects the mail to the test address. The subject shows the real customer and
                ' address, and Cc and Bcc are cleared so nobody else receives it.
                If testadres <> "" Then
                    mail.Onderwerp = $"[test, voor {k.Klant} <{k.Email}>] " & mail.Onderwerp
                    mail.Aan = testadres
                    mail.Cc = ""
                    mail.Bcc = ""
                End If
                ' Attachments are gathered only when the automation settings ask for them.
                Dim bijlagen = If(i.Bijlagen, Await BijlagenAsync(d, k, stap), New List(Of String))
                stap("versturen via Outlook")
                Mailprogramma.Verstuur(mail, bijlagen)
                ' Invoices are marked at the next level only outside test mode, so a test run can
                ' be repeated with the same result.
                If testadres = "" Then Await d.Aanmaningen.VerstuurdAsync(k.Facturen.Select(Function(f) (f.Nummer, f.Soort)), k.VolgendNiveau)
                uitvoering.Verstuurd.Add((k, aan))
                Schrijf({$"  → {k.Klant}: {NiveauNaam(k.VolgendNiveau, 1)}, {Fmt.Prijs(k.Totaal)}, {bijlagen.Count} bijlage(n) → {aan}"})
            Catch x As Exception
                ' Any exception from building, attachments, sending or marking lands here. The
                ' customer counts as failed and the loop continues with the next one.
                uitvoering.Mislukt.Add((k, x.Message))
                Schrijf({$"  NIET verstuurd {k.Klant}: {x.Message}"})
            End Try
        Next
        Schrijf(Logregels(uitvoering))
        ' Sent only for real runs with a report address and at least one customer in a list; a run
        ' with only postponed customers sends no report. A failure to send it is logged, not
        ' thrown.
        If Not proef AndAlso i.Rapport.Trim <> "" AndAlso uitvoering.Verstuurd.Count + uitvoering.Mislukt.Count + uitvoering.Manueel.Count > 0 Then
            Try
                Mailprogramma.Verstuur(New MailBericht With {
                    .Aan = i.Rapport.Trim, .Onderwerp = RapportOnderwerp(uitvoering),
                    .Html = RapportHtml(uitvoering)}, Array.Empty(Of String)())
            Catch x As Exception
                Schrijf({"Rapport niet verstuurd: " & x.Message})
            End Try
        End If
        Return uitvoering
    End Function

    ''' <summary>
    ''' The template is looked up by document kind and the customer's language. The interest
    ''' percentage comes from the settings array, indexed with the same 0–4 clamp as NiveauNaam.
    ''' </summary>
    Public Async Function MaakMailAsync(d As Diensten, instellingen As AanmaningInstellingen, k As AanmaningKlant) As Task(Of MailBericht)
        Dim sjabloon = Await d.Versturen.SjabloonAsync(DocumentSoort.Aanmaning, k.Taal, 0)
        Dim naam = NiveauNaam(k.VolgendNiveau, k.Taal)
        Dim intrestPct = instellingen.Intresten(Math.Max(0, Math.Min(4, k.VolgendNiveau - 1)))
        Dim tabel = FactuurTabel(k, intrestPct)
        Dim totaal = k.Totaal + If(intrestPct > 0, k.Facturen.Sum(Function(f) Intrest(f, intrestPct)), 0)

        ' A blank template body falls back to the built-in text for the customer's language and
        ' level.
        Dim html = If(sjabloon.Html.Trim <> "", sjabloon.Html, Standaardtekst(k.Taal, k.VolgendNiveau))
        ' Text values are HTML-encoded because they go into an HTML body. The table is already
        ' HTML, and the total and date are formatted values.
        Dim velden As New Dictionary(Of String, String) From {
            {"@NAME", Net.WebUtility.HtmlEncode(k.Klant)},
            {"@CONTACTNAME", Net.WebUtility.HtmlEncode(k.Contactpersoon)},
            {"@NIVEAU", Net.WebUtility.HtmlEncode(naam)},
            {"@FACTUREN", tabel},
            {"@TOTAL", Fmt.Prijs(totaal)},
            {"@DATUM", Date.Today.ToString("dd/MM/yyyy")}
        }
        For Each v In velden
            html = html.Replace(v.Key, v.Value)
        Next
        ' A custom template without @FACTUREN gets the table appended at the end, so the invoices
        ' always appear. The built-in text always contains the placeholder.
        If Not sjabloon.Html.Contains("@FACTUREN") AndAlso sjabloon.Html.Trim <> "" Then html &= tabel

        ' The subject is plain text, so names are inserted unencoded. Without a template subject
        ' it becomes "level – customer".
        Dim onderwerp = If(sjabloon.Onderwerp.Trim <> "",
            sjabloon.Onderwerp.Replace("@NIVEAU", naam).Replace("@NAME", k.Klant),
            $"{naam} – {k.Klant}")
        ' The level name doubles as the file name. Cc and Bcc come from the template; VoerUitAsync
        ' clears them again in test mode.
        Return New MailBericht With {.Aan = k.Email, .Cc = sjabloon.Cc, .Bcc = sjabloon.Bcc,
            .Onderwerp = onderwerp, .Html = html, .Bestandsnaam = naam, .Taal = k.Taal}
    End Function

    ''' <summary>
    ''' Returns the PDF paths of the invoices and credit notes, in invoice order. An invoice whose
    ''' PDF reports an error is skipped without notice, so the list can be shorter than the
    ''' invoices.
    ''' </summary>
    Public Async Function BijlagenAsync(d As Diensten, k As AanmaningKlant, Optional stap As Action(Of String) = Nothing) As Task(Of List(Of String))
        Dim pdf As New List(Of String)
        If k.Facturen.Count > MaxBijlagen Then Return pdf
        For Each f In k.Facturen
            ' The position comes from IndexOf, so a number shown as 3 of 5 is the first matching
            ' entry.
            stap?.Invoke(VertaalFuncties.VtF($"factuur {f.Nummer} als PDF ({k.Facturen.IndexOf(f) + 1} van {k.Facturen.Count})"))
            Dim r = Await d.Afdrukken.PdfAsync(If(f.Soort = FactuurSoort.CreditNota, DocumentSoort.CreditNota, DocumentSoort.Factuur), f.Nummer, Nothing)
            If r.Fout = "" Then pdf.Add(r.PdfPad)
        Next
        Return pdf
    End Function

End Module
