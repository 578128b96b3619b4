' Builds and sends the appointment emails for one work order: it loads the order, the customer's
' delivery address and contact numbers, and the technicians assigned to it. It fills two templates
' with the same set of placeholder fields, one in the customer's language and one always in
' language 1 for the technicians. The HTML is reduced to plain text so the user can edit it in the
' dialog, then turned back into HTML for sending. Each ticked recipient group gets its own
' message. The function returns a status text to show the user, and an empty string when there is
' nothing to report.
Imports Avalonia.Controls
Imports Avalonia.Media
Imports PrivoNix.Afdrukken
Imports PrivoNix.Documenten
Imports PrivoNix.Personeel
Imports PrivoNix.Relaties

''' <summary>De afspraak-mail van een werkbon.
''' Opent een dialoog waarin het concept al uitgewerkt staat — inhoud uit
''' het afspraakmail-sjabloon, adres en naam van de klant en de techniekers
''' ingevuld vanuit de werkbon — en laat de gebruiker goedkeuren, bewerken of
''' annuleren.
''' </summary>
Public Module Afspraakmail

    Private ReadOnly Be As System.Globalization.CultureInfo =
        System.Globalization.CultureInfo.GetCultureInfo("nl-BE")

    ''' <summary>De afspraak-mail van een werkbon op nummer.</summary>
    Public Async Function ToonAsync(vanaf As Control, d As Diensten, nummer As String) As Task(Of String)
        ' Problems are returned as a translated message, not thrown, so the caller can show the
        ' result of this function directly.
        Dim bon = Await d.Werkbonnen.HaalAsync(nummer)
        If bon Is Nothing Then Return VertaalFuncties.VtF($"Werkbon {nummer} bestaat niet (meer).")
        ' A date before 1901 counts as no date being set, and the function stops before any
        ' lookups are made.
        If bon.Datum.Year < 1901 Then Return VertaalFuncties.Vt("Geef de werkbon eerst een datum (en liefst een uur).")

        Dim adres As String = ""
        ' Any failure while loading the delivery addresses is swallowed, and the code falls back
        ' to the address fields on the work order itself.
        Try
            Dim adressen = Await d.Leveringsbonnen.AfleveradressenAsync(bon.RelatieId)
            adres = If(adressen.FirstOrDefault(Function(a) a.Volgnr = bon.LeveringsadresVolgnr)?.Tekst, "")
        Catch
        End Try
        ' A stored label is cut off, so "Adres van de klant: Street 1" becomes "Street 1"; kolon >
        ' 0 makes sure a ": " separator really exists.
        Dim kolon = adres.IndexOf(": ", StringComparison.Ordinal)
        If adres.StartsWith("Adres van de klant", StringComparison.OrdinalIgnoreCase) AndAlso kolon > 0 Then _
            adres = adres.Substring(kolon + 2)
        ' Empty parts are left out and the Trim drops the stray space, so an order with only a
        ' municipality yields just that name with no leading comma.
        If adres = "" Then adres = String.Join(", ",
            {bon.Straat, $"{bon.Postcode} {bon.Gemeente}".Trim()}.Where(Function(x) x <> ""))

        Dim r As RelatieFiche = Await d.Relaties.HaalAsync(bon.RelatieId)
        ' If the relation is missing, both entries are Nothing and get filtered out, leaving an
        ' empty phone field; the mobile number comes first.
        Dim telefoon = String.Join(" / ", {r?.Gsm, r?.Telefoon1}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
        Dim techniekers = Await d.Personeel.ZoekAsync("", WerknemerFilter.Techniekers)
        ' Every technician is loaded and then kept only when their Id is on the work order, so
        ' names follow the search order, not the order's list.
        Dim samen = techniekers.Where(Function(t) bon.Werknemers.Contains(t.Id)).ToList()

        ' Used only in the dialog title and always formatted as dd/MM, for example "05/03
        ' 09:00–11:00", whatever the customer's language.
        Dim wanneer = $"{bon.Datum:dd/MM}" &
                      If(bon.AfspraakVan Is Nothing, "",
                         $" {bon.AfspraakVan.Value:hh\:mm}" &
                         If(bon.AfspraakTot Is Nothing, "", $"–{bon.AfspraakTot.Value:hh\:mm}"))
        Dim samenTekst = String.Join(", ", samen.Select(Function(t) t.Naam))

        ' Clamped to 1–4 because Wanneer and CultuurVan index four-entry arrays; a missing
        ' relation or language falls back to 1.
        Dim taal = Math.Max(1, Math.Min(4, If(r?.Taal, 1)))

        Dim sjabloon = Await d.Versturen.SjabloonAsync(DocumentSoort.AfspraakMail, taal, 0)
        Dim sjabloonTech = Await d.Versturen.SjabloonAsync(DocumentSoort.AfspraakMailTechnieker, 1, 0)
        ' Only nr changes between calls: it picks the language of @WANNEER. @SAMEN stays empty
        ' with a single technician, so Vul can drop a template line that only mentions co-workers.
        Dim velden = Function(nr As Integer, voorTechnieker As Boolean) _
            New Dictionary(Of String, String) From {
                {"@ID", bon.Nummer},
                {"@NAME", bon.Naam},
                {"@CONTACTNAME", If(bon.Contactpersoon <> "", bon.Contactpersoon, bon.Naam)},
                {"@WANNEER", Afspraakmail.Wanneer(bon.Datum, bon.AfspraakVan, bon.AfspraakTot, nr)},
                {"@DATUM", bon.Datum.ToString("dd/MM/yyyy")},
                {"@VAN", If(bon.AfspraakVan.HasValue, bon.AfspraakVan.Value.ToString("hh\:mm"), "")},
                {"@TOT", If(bon.AfspraakTot.HasValue, bon.AfspraakTot.Value.ToString("hh\:mm"), "")},
                {"@ADRES", adres},
                {"@TECHNIEKERS", samenTekst},
                {"@SAMEN", If(samen.Count > 1, samenTekst, "")},
                {"@WAT", If(bon.Opmerking1, "").Trim()},
                {"@TELEFOON", telefoon},
                {"@RELATIONREF", If(bon.ReferentieKlant, "")}}

        Dim veldenKlant = velden(taal, False)
        Dim veldenTech = velden(1, True)

        ' Placeholders are filled after the HTML is converted, so the replaced values are never
        ' read as markup.
        Dim klanttekst = Vul(HtmlNaarTekst(sjabloon.Html), veldenKlant)
        Dim klantonderwerp = Vul(sjabloon.Onderwerp, veldenKlant)

        Dim techtekst = Vul(HtmlNaarTekst(sjabloonTech.Html), veldenTech)
        Dim techonderwerp = Vul(sjabloonTech.Onderwerp, veldenTech)

        ' Wie geen e-mailadres heeft, krijgt geen mail; dat staat in de dialoog.
        Dim techniekersMetMail = samen.Where(Function(t) t.Email <> "").
            Select(Function(t) t.Email).Distinct().ToList()
        ' These names appear in the technician checkbox label so the user sees who will not
        ' receive the mail.
        Dim techniekersZonderMail = samen.Where(Function(t) t.Email = "").
            Select(Function(t) t.Naam).ToList()

        ' Klant en techniekers zijn apart aanvinkbaar.
        Dim klantCheck As New CheckBox() With {
            .Content = VertaalFuncties.VtF($"Klant: {If(bon.Email <> "", bon.Email, VertaalFuncties.Vt("(geen e-mailadres op de werkbon)"))}"),
            .IsChecked = bon.Email <> "",
            .IsEnabled = bon.Email <> ""}
        Dim technCheck As New CheckBox() With {
            .Content = VertaalFuncties.VtF($"Technieker(s): {If(techniekersMetMail.Count > 0, String.Join("; ", techniekersMetMail), VertaalFuncties.Vt("(geen e-mailadres bij de werknemer)"))}") &
                       If(techniekersZonderMail.Count > 0 AndAlso techniekersMetMail.Count > 0,
                          VertaalFuncties.VtF($" · zonder e-mail: {String.Join(", ", techniekersZonderMail)}"), ""),
            .IsChecked = techniekersMetMail.Count > 0,
            .IsEnabled = techniekersMetMail.Count > 0}
        ' Creates an editable subject box and a wrapping, multi-line body box for one message; the
        ' Send step later reads the edited text from these boxes.
        Dim maak = Function(onderwerp As String, tekst As String) As (Onderwerp As TextBox, Tekst As TextBox)
                       Dim hoofd As New TextBox() With {.Text = onderwerp}
                       Dim lichaam As New TextBox() With {.Text = tekst, .AcceptsReturn = True, .TextWrapping = TextWrapping.Wrap}
                       lichaam.Height = 190
                       Return (hoofd, lichaam)
                   End Function

        Dim klantEnvelop = maak(klantonderwerp, klanttekst)
        Dim technEnvelop = maak(techonderwerp, techtekst)

        ' Controls are added top to bottom: explanation, then the customer block, then the
        ' technician block.
        Dim taakveld As New StackPanel() With {.Spacing = 6}
        Dim toelichting = Kaart.CreateTextBlock(
            VertaalFuncties.VtF($"Werkbon {bon.Nummer} zoals hij bewaard is. De mails vertrekken meteen via Outlook; wie niet kan, antwoordt op de mail."), {"Muted"})
        toelichting.TextWrapping = TextWrapping.Wrap
        taakveld.Children.Add(toelichting)
        taakveld.Children.Add(klantCheck)
        taakveld.Children.Add(klantEnvelop.Onderwerp)
        taakveld.Children.Add(klantEnvelop.Tekst)
        technCheck.Margin = New Avalonia.Thickness(0, 10, 0, 0)
        taakveld.Children.Add(technCheck)
        taakveld.Children.Add(technEnvelop.Onderwerp)
        taakveld.Children.Add(technEnvelop.Tekst)

        ' Wie niet aangekruist wordt, raakt men niet aan.
        AddHandler klantCheck.IsCheckedChanged,
            Sub(s, e)
                klantEnvelop.Onderwerp.IsEnabled = klantCheck.IsChecked.GetValueOrDefault()
                klantEnvelop.Tekst.IsEnabled = klantCheck.IsChecked.GetValueOrDefault()
            End Sub
        AddHandler technCheck.IsCheckedChanged,
            Sub(s, e)
                technEnvelop.Onderwerp.IsEnabled = technCheck.IsChecked.GetValueOrDefault()
                technEnvelop.Tekst.IsEnabled = technCheck.IsChecked.GetValueOrDefault()
            End Sub
        ' The IsCheckedChanged handlers only run on a change, so the starting state has to be
        ' applied here by hand.
        If Not klantCheck.IsChecked.GetValueOrDefault() Then klantEnvelop.Onderwerp.IsEnabled = False : klantEnvelop.Tekst.IsEnabled = False
        If Not technCheck.IsChecked.GetValueOrDefault() Then technEnvelop.Onderwerp.IsEnabled = False : technEnvelop.Tekst.IsEnabled = False

        ' A checkbox is disabled only when its side has no address, so both being disabled means
        ' no mail could be sent.
        If Not klantCheck.IsEnabled AndAlso Not technCheck.IsEnabled Then _
            Return VertaalFuncties.Vt("Niemand om te mailen: er staat geen e-mailadres op de werkbon en bij de techniekers.")

        Dim keus = Await Dialoog.ToonAsync(vanaf,
            VertaalFuncties.VtF($"Afspraak mailen · {wanneer}"),
            New ScrollViewer() With {.Content = taakveld, .MaxHeight = 620},
            640, New String() {"Annuleren", "Versturen"})
        ' Index 1 is "Versturen"; cancelling or closing the dialog any other way returns an empty
        ' string with nothing sent.
        If keus <> 1 Then Return ""

        ' Ieder vinkje is een eigen mail.
        Dim ontvangers As New List(Of (naam As String, bericht As MailBericht))
        ' Cc and Bcc come from each message's own template, and the edited plain text is turned
        ' back into HTML.
        If klantCheck.IsChecked.GetValueOrDefault() Then ontvangers.Add((VertaalFuncties.Vt("de klant"), New MailBericht() With {
            .Aan = bon.Email, .Cc = sjabloon.Cc, .Bcc = sjabloon.Bcc,
            .Onderwerp = klantEnvelop.Onderwerp.Text,
            .Html = Mailprogramma.NaarHtml(klantEnvelop.Tekst.Text)}))
        If technCheck.IsChecked.GetValueOrDefault() Then ontvangers.Add((VertaalFuncties.Vt(If(techniekersMetMail.Count = 1, "de technieker", "de techniekers")), New MailBericht() With {
            .Aan = String.Join("; ", techniekersMetMail), .Cc = sjabloonTech.Cc, .Bcc = sjabloonTech.Bcc,
            .Onderwerp = technEnvelop.Onderwerp.Text,
            .Html = Mailprogramma.NaarHtml(technEnvelop.Tekst.Text)}))
        ' Both boxes may have been unticked in the dialog, so this can still be empty after the
        ' user pressed Send.
        If ontvangers.Count = 0 Then Return ""

        ' Checked once, so every message in this run is either sent directly or opened for the
        ' user to send.
        Dim direct = Mailprogramma.KanDirectVersturen()
        Dim al As New List(Of String)
        For Each ontvanger In ontvangers
            Try
                If direct Then
                    Mailprogramma.Verstuur(ontvanger.bericht, ontvanger.bericht.ExtraBijlagen)
                Else
                    Mailprogramma.Open(ontvanger.bericht, ontvanger.bericht.ExtraBijlagen)
                End If
                al.Add($"{ontvanger.naam} ({ontvanger.bericht.Aan})")
            Catch ex As Exception
                Return VertaalFuncties.VtF($"Mail naar {ontvanger.naam} lukte niet: {ex.Message}") &
                       If(al.Count > 0, VertaalFuncties.VtF($" (wel verstuurd naar {String.Join(VertaalFuncties.Vt(" en "), al)})"), "")
            End Try
        Next
        Return $"{VertaalFuncties.Vt(If(direct, "Afspraak gemaild naar ", "Afspraakmail klaargezet voor "))}{String.Join(VertaalFuncties.Vt(" en "), al)}."
    End Function

    ''' <summary>
    ''' Expects taal to be 1–4, because it indexes the phrase arrays directly; with taal 2 and
    ''' 09:00–11:00 the result is the French day name followed by " entre 09:00 et 11:00".
    ''' </summary>
    Private Function Wanneer(datum As Date, van As TimeSpan?, tot As TimeSpan?, taal As Integer) As String
        Dim cultuur = System.Globalization.CultureInfo.GetCultureInfo(CultuurVan(taal))
        Dim dag = datum.ToString("dddd d MMMM yyyy", cultuur)
        If van Is Nothing Then Return dag
        Dim uurvan = van.Value.ToString("hh\:mm")
        If tot Is Nothing Then Return dag & {" om ", " à ", " at ", " um "}(taal - 1) & uurvan
        Dim uurtot = tot.Value.ToString("hh\:mm")
        Return dag & {$" tussen {uurvan} en {uurtot}", $" entre {uurvan} et {uurtot}",
                      $" between {uurvan} and {uurtot}", $" zwischen {uurvan} und {uurtot}"}(taal - 1)
    End Function

    Private Function CultuurVan(taal As Integer) As String
        ' The order nl, fr, en, de must match the phrase arrays in Wanneer.
        Return {"nl-BE", "fr-BE", "en-GB", "de-DE"}(Math.Max(1, Math.Min(4, taal)) - 1)
    End Function

    ''' <summary>
    ''' For example, "&lt;p&gt;Hallo&lt;/p&gt;&lt;p&gt;Dag&lt;/p&gt;" becomes "Hallo", a blank line
    ''' and "Dag": closing block tags become two newlines, the remaining tags are stripped, and the
    ''' trailing newlines are trimmed.
    ''' </summary>
    Private Function HtmlNaarTekst(html As String) As String
        If String.IsNullOrWhiteSpace(html) Then Return ""
        Dim t = System.Text.RegularExpressions.Regex.Replace(html, "<br\s*/?>", vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        t = System.Text.RegularExpressions.Regex.Replace(t, "</(p|div|li|h\d)>", vbLf & vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        t = System.Text.RegularExpressions.Regex.Replace(t, "<[^>]+>", "")
        ' Entities are decoded only after the tags are stripped, so an encoded "&lt;b&gt;" stays
        ' as visible text instead of being removed as a tag.
        t = System.Net.WebUtility.HtmlDecode(t).Replace(ChrW(160), " "c)
        ' Runs of three or more newlines shrink to one blank line, which stops nested blocks from
        ' stacking empty lines.
        t = System.Text.RegularExpressions.Regex.Replace(t, "\n{3,}", vbLf & vbLf)
        Return t.Trim().Replace(vbLf, Environment.NewLine)
    End Function

    Private Function Vul(tekst As String, velden As Dictionary(Of String, String)) As String
        Dim veldlijst As New List(Of String)
        For Each veld As String In velden.Keys.OrderByDescending(Function(k) k.Length) : veldlijst.Add(veld)
        Next

        Dim uitkomst As New List(Of String)
        For Each regel As String In (If(tekst, "").Replace(vbCrLf, vbLf).Split(vbLf(0)))
            ' Flags a line that contains a placeholder, in any case, whose value is empty.
            Dim bleefOpenstaand As Boolean = veldlijst.Any(
                Function(k) regel.Contains(k, StringComparison.OrdinalIgnoreCase) AndAlso velden(k) = "")
            Dim ingevuld = regel
            For Each veld As String In veldlijst
                ingevuld = ingevuld.Replace(veld, velden(veld), StringComparison.OrdinalIgnoreCase)
            Next
            ' A flagged line is dropped when nothing is left or it ends in a bare label, for
            ' example "Telefoon: @TELEFOON" with no number becomes "Telefoon:" and disappears.
            If bleefOpenstaand AndAlso (ingevuld.Trim() = "" OrElse ingevuld.TrimEnd().EndsWith(":")) Then
                Continue For
            End If
            ' Doubled spaces left behind by empty values are squeezed into one.
            ingevuld = System.Text.RegularExpressions.Regex.Replace(ingevuld, " {2,}", " ").TrimEnd()
            ' Consecutive blank lines, including those left by dropped lines, collapse into one.
            If ingevuld = "" AndAlso uitkomst.Count > 0 AndAlso uitkomst.Last() = "" Then Continue For
            uitkomst.Add(ingevuld)
        Next
        ' Lines are joined with the platform newline so the TextBox shows them as separate lines.
        Return String.Join(Environment.NewLine, uitkomst).Trim()
    End Function

End Module
